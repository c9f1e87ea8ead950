Imports Microsoft.VisualBasic.Devices

''' <summary>
''' This machine's memory and system facts, through one shared Computer object.
''' </summary>
Friend NotInheritable Class SystemInformation
    Private Shared ReadOnly _computer As New Computer()

    Friend Shared Function GetComputer() As Computer
        Return _computer
    End Function
End Class
