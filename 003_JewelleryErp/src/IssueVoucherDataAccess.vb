Partial Public Class IssueEntryViewModel
    Inherits ViewModelBase

    Private ReadOnly _dataAccess As New IssueVoucherDataAccess()

    ''' <summary>
    ''' The item rows to save, as SaveEntry last validated and defaulted them.
    ''' </summary>
    Private Property ItemRows As New List(Of IssueRowViewModel)

    ''' <summary>
    ''' Checks what a save needs before anything is posted: a party, a purpose and at least one item
    ''' row. The first problem found is shown unless silent is set.
    ''' </summary>
    Private Function ValidateIssueData(silent As Boolean) As Boolean
        Dim problem As String = ""
        If SelectedSupplier Is Nothing Then
            problem = "Issue To (Party) is required."
        ElseIf SelectedPurpose Is Nothing Then
            problem = "Purpose is required."
        ElseIf ItemRows.Count = 0 Then
            problem = "At least one active item row with unit or weight is required."
        End If
        If problem <> "" AndAlso Not silent Then MessageBoxHelper.MsgBox(problem, MsgBoxStyle.Exclamation, "Validation Error")
        Return problem = ""
    End Function

    ''' <summary>
    ''' Runs a save; an exception it lets out clears the saving state and is shown.
    ''' </summary>
    Private Sub ExecuteSaveSafe(saveAction As Action)
        Try
            saveAction()
        Catch ex As Exception
            IsSaving = False
            MessageBoxHelper.MsgBox("Error saving Issue Voucher: " & ex.Message, MsgBoxStyle.Critical, "Database Error")
        End Try
    End Sub

    ''' <summary>
    ''' Saves an issue voucher from the view model's ItemRows through the same sp_Issue post as
    ''' SaveIssue.
    ''' </summary>
    Private Class IssueVoucherDataAccess

        ''' <summary>
        ''' ok is True when the procedure returns a positive IssueId or SalesId; sData is then the
        ''' document number, otherwise the reason. Database errors are thrown to the caller.
        ''' </summary>
        Public Function SaveIssueVoucher(vm As IssueEntryViewModel) As (ok As Boolean, sData As String)
            Dim posted = vm.PostIssueVoucher(vm.ItemRows.ToList(), True)
            If posted.id <= 0 Then Return (False, "Transaction could not be completed.")
            vm.BillInvoiceNo = posted.docNo
            Return (True, posted.docNo)
        End Function

    End Class

End Class
