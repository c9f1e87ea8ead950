Friend Module AppInfo
    Friend Function GetBuildNumber() As Integer
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "", Nothing), Integer)
    End Function

    Friend Function GetBuildDate() As Date
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "", Nothing), Date)
    End Function

    Friend Function GetProductName() As String
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "", Nothing), String)
    End Function

    Friend Function GetCompanyName() As String
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "", Nothing), String)
    End Function

    Friend Function GetTitle() As String
        Return DirectCast(ScriptHost.GetDispatcher().cgf(ScriptHost.GetResourceStream(), "", Nothing), String)
    End Function
End Module
