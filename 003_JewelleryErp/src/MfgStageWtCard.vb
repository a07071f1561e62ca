''' <summary>
''' One stage of a job as a card of the production page's gold weight form: three columns of its
''' issued, returned and lost weights, and one component row of what it added to the metal.
''' </summary>
Public Class MfgStageWtCard
    Inherits List(Of List(Of String))

    Public Property ComponentRows As New List(Of List(Of String))

    Public Sub New(s As MfgProcessStageModel)
        Add(New List(Of String) From {s.ProcessName, $"Issued {s.IssueGrossWt:N3} g"})
        Add(New List(Of String) From {$"Returned {s.ReceiveGrossWt:N3} g", $"Scrap {s.ScrapDustWt:N3} g"})
        Add(New List(Of String) From {$"Loss {s.NetLossWt:N3} g", $"Variance {s.UnexplainedVarianceWt:N3} g"})
        ComponentRows.Add(New List(Of String) From {$"Alloy {s.AlloyAdded:N3} g", $"Accessories {s.AccessoriesAdded:N3} g", $"Stones {s.StoneWtAdded:N3} g"})
    End Sub
End Class
