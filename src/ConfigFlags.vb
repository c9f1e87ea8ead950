''' <summary>
''' Configuration flags. pbi set keeps strings as they are in CaseNormalizer.NormalizeCase;
''' clear, they are upper-cased.
''' </summary>
Friend NotInheritable Class ConfigFlags
    Friend Shared pbi As Boolean
End Class
