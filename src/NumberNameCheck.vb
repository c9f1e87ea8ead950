' Module constructor that asserts once that the NumberName values Zero, One and Two produce the
' expected table strings.
Option Strict On

Partial Module NumberNameCheck

    Sub New()
        Trace.Assert(NumberNameCheck.NumberName.Zero.ToString = StringTable.GetString(36933234))
        Trace.Assert(NumberNameCheck.NumberName.One.ToString = StringTable.GetString(36933229))
        Trace.Assert(NumberNameCheck.NumberName.Two.ToString = StringTable.GetString(36933223))
    End Sub
End Module
