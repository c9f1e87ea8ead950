''' <summary>
''' Reports the program's identity: build number, product name and title come from the assembly's
''' version and attributes, while build date and company name are each the result of the script
''' dispatcher's cgf call on the resource stream, cast to Date or String.
''' </summary>
Friend Module AppInfo
    ''' <summary>
    ''' The build part of the program's assembly version.
    ''' </summary>
    Friend Function GetBuildNumber() As Integer
        Return GetType(AppInfo).Assembly.GetName().Version.Build
    End Function

    Friend Function GetBuildDate() As Date
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "", Nothing), Date)
    End Function

    Friend Function GetProductName() As String
        Return New ApplicationServices.AssemblyInfo(GetType(AppInfo).Assembly).ProductName
    End Function

    Friend Function GetCompanyName() As String
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "", Nothing), String)
    End Function

    Friend Function GetTitle() As String
        Return New ApplicationServices.AssemblyInfo(GetType(AppInfo).Assembly).Title
    End Function
End Module
