''' <summary>
''' One service line of a sales entry (edited in the sales service modal): the same line as the
''' purchase entry's ServiceRowViewModel, with Clear for the modal's last row.
''' </summary>
Public Class SalesServiceRowViewModel
    Inherits ServiceRowViewModel

    Public Sub New(parentViewModel As SalesEntryViewModel)
        MyBase.New(parentViewModel)
    End Sub

    ''' <summary>
    ''' Empties the row in place (used when the last row is "removed", so one row stays).
    ''' </summary>
    Public Sub Clear()
        Service = ""
        BillNo = ""
        Value = 0D
        GstPer = 0D
        Rdof = 0D
    End Sub
End Class
