''' <summary>
''' The algorithm a HashSelfTest hasher computes.
''' </summary>
Friend Enum HashKind
    Sha256
End Enum
