''' <summary>
''' Configuration flags. KeepCase set keeps strings as they are in CaseNormalizer.NormalizeCase;
''' clear, they are upper-cased.
''' </summary>
Friend NotInheritable Class ConfigFlags
    Friend Shared KeepCase As Boolean
End Class
