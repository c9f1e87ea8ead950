''' <summary>
''' Allocates a slot array and a header array of the given lengths once, then returns those same
''' array instances, so writes made by any caller are seen by all.
''' </summary>
Friend NotInheritable Class HandleTables
    Private _slots As SlotInfo()
    Private _headers As HeaderInfo()

    Friend Sub New(slotCount As Integer, headerCount As Integer)
        _slots = New SlotInfo(slotCount - 1) {}
        _headers = New HeaderInfo(headerCount - 1) {}
    End Sub

    Public Function GetPrimaryTable() As SlotInfo()
        Return _slots
    End Function

    Public Function GetSecondaryTable() As HeaderInfo()
        Return _headers
    End Function
End Class
