Friend Module CaseNormalizer
#Region "String Helper Functions"
  ''' <summary>
  ''' Returns the supplied string in upper case unless the configuration
  ''' flag says to keep it as it is.
  ''' </summary>
  ''' <param name="value">
  ''' The string to adjust.
  ''' </param>
  ''' <returns>
  ''' The adjusted string.
  ''' </returns>
  Friend Function NormalizeCase(value As String) As String
    ' If() evaluates only one branch, so when KeepCase is True even a null value is returned unchanged.
    Return If(ConfigFlags.KeepCase, value, value.ToUpperInvariant)
  End Function
#End Region
End Module
