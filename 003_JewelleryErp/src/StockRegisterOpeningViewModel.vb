' Loads one financial year's opening stock balances, one row per register, into a bindable list
' and writes the edited rows back. The constructor creates the save command and loads the data
' before the window receives the view model. _finYear is set once and is used by the title, the
' load call and every save call. The load runs "sp_GetStockRegisterSummary" and fills OpeningItems
' from its first table. Saving calls "sp_StockOp_Save" once per item, then raises RequestClose.
Imports System.Collections.ObjectModel
Imports System.Windows.Input

Public Class StockRegisterModel
    Public Property RegisterId As Integer
    Public Property RegisterCode As String
    Public Property RegisterName As String
    Public Property Metal As String
    Public Property IsBarcodeRegister As Boolean
    Public Property IsActive As Boolean
    Public Property Remarks As String
End Class

''' <summary>
''' One editable grid row. Its values are loaded from the "Op"-prefixed columns and sent back as the
''' matching "p_" parameters. It has no change notification, so grid edits go straight into these
''' properties and are read at save time.
''' </summary>
Public Class StockRegisterOpeningItem
    Public Property RegisterID As Integer
    Public Property Reg As String
    Public Property RegName As String
    Public Property Category As String
    Public Property Dmode As String
    Public Property Grwt As Decimal
    Public Property Stwt As Decimal
    Public Property Dwt As Decimal
    Public Property Adwt As Decimal
    Public Property Ntwt24 As Decimal
    Public Property Ntwt22 As Decimal
    Public Property Ntwt18 As Decimal
    Public Property Amt As Decimal
End Class

Partial Public Class StockRegisterOpeningViewModel
    Inherits ViewModelBase

    Private _finYear As Integer
    Private _openingItems As New ObservableCollection(Of StockRegisterOpeningItem)

    Public Event RequestClose As EventHandler

    Public Sub New(finYear As Integer)
        _finYear = finYear
        SaveCommand = New RelayCommand(AddressOf SaveData, Nothing)
        ' Loading runs synchronously inside the constructor. A failure only shows a message box,
        ' so the window can open with an empty or partly filled list.
        LoadData()
    End Sub

    Public ReadOnly Property TitleText As String
        Get
            Return $"Edit Opening Balances - Financial Year {_finYear}"
        End Get
    End Property

    Public Property OpeningItems As ObservableCollection(Of StockRegisterOpeningItem)
        Get
            Return _openingItems
        End Get
        Set(value As ObservableCollection(Of StockRegisterOpeningItem))
            SetProperty(_openingItems, value, "OpeningItems")
        End Set
    End Property

    Public Property SaveCommand As ICommand

    Private Sub LoadData()
        Try
            ' Clearing the existing instance, rather than assigning a new one, keeps any binding
            ' to the same collection object.
            OpeningItems.Clear()

            Dim prm As New Dictionary(Of String, Object)
            prm.Add("p_FinYear", _finYear)
            Dim ds As DataSet = Utilities.Getdata("sp_GetStockRegisterSummary", prm, "S")
            ' A null DataSet or one with no tables becomes an empty table, so the loop adds
            ' nothing and raises no error.
            Dim dt As DataTable = If(ds IsNot Nothing AndAlso ds.Tables.Count > 0, ds.Tables(0), New DataTable)

            ' Convert.ToInt32 or Convert.ToDecimal on a DBNull value throws. That sends control to
            ' the Catch block with only the earlier rows added.
            For Each row As DataRow In dt.Rows
                OpeningItems.Add(New StockRegisterOpeningItem With {
                    .RegisterID = Convert.ToInt32(row("RegisterID")),
                    .Reg = row("Reg").ToString(),
                    .RegName = row("RegName").ToString(),
                    .Category = row("Category").ToString(),
                    .Dmode = row("Dmode").ToString(),
                    .Grwt = Convert.ToDecimal(row("OpGrwt")),
                    .Stwt = Convert.ToDecimal(row("OpStwt")),
                    .Dwt = Convert.ToDecimal(row("OpDwt")),
                    .Adwt = Convert.ToDecimal(row("OpAdwt")),
                    .Ntwt24 = Convert.ToDecimal(row("OpNtwt24")),
                    .Ntwt22 = Convert.ToDecimal(row("OpNtwt22")),
                    .Ntwt18 = Convert.ToDecimal(row("OpNtwt18")),
                    .Amt = Convert.ToDecimal(row("OpAmt"))
                })
            Next

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error loading opening balances: " & ex.Message, MsgBoxStyle.Critical, "System Error")
        End Try
    End Sub

    Private Sub SaveData()
        Try
            ' An exception ends the loop at the failing row and shows the error. RequestClose is
            ' then not raised, so the window stays open.
            For Each item In OpeningItems
                ' A fresh dictionary is built for each row because Add throws on a key that is
                ' already present.
                Dim prm As New Dictionary(Of String, Object)
                prm.Add("p_FinYear", _finYear)
                prm.Add("p_RegisterID", item.RegisterID)
                prm.Add("p_Grwt", item.Grwt)
                prm.Add("p_Stwt", item.Stwt)
                prm.Add("p_Dwt", item.Dwt)
                prm.Add("p_Adwt", item.Adwt)
                prm.Add("p_Ntwt24", item.Ntwt24)
                prm.Add("p_Ntwt22", item.Ntwt22)
                prm.Add("p_Ntwt18", item.Ntwt18)
                prm.Add("p_Amt", item.Amt)

                Utilities.Getdata("sp_StockOp_Save", prm, "I")
            Next

            MessageBoxHelper.MsgBox("Opening balances saved successfully!", MsgBoxStyle.Information, "Success")
            ' This is reached only when every row was sent without an exception. The window's
            ' handler turns it into DialogResult True.
            RaiseEvent RequestClose(Me, EventArgs.Empty)

        Catch ex As Exception
            MessageBoxHelper.MsgBox("Error saving opening balances: " & ex.Message, MsgBoxStyle.Critical, "System Error")
        End Try
    End Sub
End Class
