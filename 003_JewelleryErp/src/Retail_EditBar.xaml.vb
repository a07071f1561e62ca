' Edits the gross and stone weight of one retail sales row and shows the recalculated net weight,
' stone charge and making charge beside the originals and their differences. The constructor
' copies the row's values, Window_Loaded fills the fields, and each text change reruns
' UpdateCalculations, which writes the New properties. Save runs ValidateAndSave and closes with
' DialogResult True only when it passes. A heavier gross weight also needs a barcode that a retail
' lookup finds with the row's metal and item. Enter moves through the inputs toward save.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarsaVia

Public Class Retail_EditBar
    ''' <summary>
    ''' Source row, used after construction only to compare its Metal and ItemName with a looked-up
    ''' barcode.
    ''' </summary>
    Private ReadOnly _row As Retail_SalesViewModel
    Private ReadOnly _oriGrwt As Decimal
    Private ReadOnly _oriStwt As Decimal
    Private ReadOnly _oriSchg As Decimal
    Private ReadOnly _oriNtwt As Decimal
    Private ReadOnly _oriMchg As Decimal
    Private ReadOnly _rate As Decimal
    Private ReadOnly _mcPer As Decimal
    Private ReadOnly _gramRs As Decimal
    Private ReadOnly _unitPrice As Decimal

    ''' <summary>
    ''' Results of the latest recalculation, holding the accepted values once the dialog returns
    ''' True.
    ''' </summary>
    Public Property NewGrwt As Decimal
    Public Property NewStwt As Decimal
    Public Property NewSchg As Decimal
    Public Property NewNtwt As Decimal
    Public Property NewMchg As Decimal

    ''' <summary>
    ''' Copies every value the calculations use before InitializeComponent, so they are set before
    ''' any TextChanged handler can run.
    ''' </summary>
    Public Sub New(row As Retail_SalesViewModel)
        _row = row
        _oriGrwt = row.Grwt
        _oriStwt = row.Stwt
        _oriSchg = row.Schg
        _oriNtwt = row.Ntwt
        _oriMchg = row.Mchg
        _rate = row.Rate
        _mcPer = row.McPer
        _gramRs = row.GramRs
        _unitPrice = row.UnitPrice

        InitializeComponent()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        lblExistGrwt.Text = _oriGrwt.ToString("F3")
        lblExistStwt.Text = _oriStwt.ToString("F3")
        lblExistSchg.Text = _oriSchg.ToString("F2")
        lblExistNtwt.Text = _oriNtwt.ToString("F3")
        lblExistMchg.Text = _oriMchg.ToString("F2")

        txtNewGrwt.Text = _oriGrwt.ToString("F3")
        txtNewStwt.Text = _oriStwt.ToString("F3")

        ' With no original stone weight, the stone box stays at 0.000 and disabled, so the stone
        ' charge stays 0.
        If _oriStwt <= 0 Then txtNewStwt.IsEnabled = False

        ' Runs once directly so the new-value and difference labels are filled even if no
        ' TextChanged has fired.
        UpdateCalculations()
        txtNewGrwt.Focus()
        txtNewGrwt.SelectAll()
    End Sub

    Private Sub UpdateCalculations()
        ' Returns early if any control it touches is not yet assigned, so a TextChanged that
        ' arrives while the window is still being built does not fail.
        If txtNewGrwt Is Nothing OrElse txtNewStwt Is Nothing OrElse lblNewNtwt Is Nothing OrElse
               lblNewSchg Is Nothing OrElse lblNewMchg Is Nothing OrElse lblDiffGrwt Is Nothing OrElse
               lblDiffStwt Is Nothing OrElse lblDiffSchg Is Nothing OrElse lblDiffNtwt Is Nothing OrElse
               lblDiffMchg Is Nothing OrElse lblBarcodeHeader Is Nothing OrElse txtBarcode Is Nothing Then
            Return
        End If

        Dim parsedGrwt As Decimal = 0
        Dim parsedStwt As Decimal = 0
        ' A blank or unparsable entry leaves the value at 0, so an empty gross box gives a net
        ' weight of 0 or less, which save rejects.
        Decimal.TryParse(txtNewGrwt.Text, parsedGrwt)
        Decimal.TryParse(txtNewStwt.Text, parsedStwt)

        NewGrwt = parsedGrwt
        NewStwt = parsedStwt
        NewNtwt = NewGrwt - NewStwt

        lblNewNtwt.Text = NewNtwt.ToString("F3")

        ' Proportional SChg
        If _oriStwt > 0 Then
            ' Scales the original charge per unit of stone weight; for example, 500 for 2.000
            ' stone becomes 375.00 when the new stone weight is 1.500.
            NewSchg = Math.Round((_oriSchg / _oriStwt) * NewStwt, 2)
        Else
            NewSchg = 0
        End If

        lblNewSchg.Text = NewSchg.ToString("F2")

        ' MChg based on NewNtwt taking max of 3 calculations
        Dim oldValue As Decimal = NewNtwt * _rate
        Dim method1 As Decimal = _unitPrice
        Dim method2 As Decimal = (oldValue * _mcPer) / 100
        Dim method3 As Decimal = NewNtwt * _gramRs
        NewMchg = Math.Max(method1, Math.Max(method2, method3))

        lblNewMchg.Text = NewMchg.ToString("F2")

        ' Differences
        Dim diffGrwt As Decimal = NewGrwt - _oriGrwt
        Dim diffStwt As Decimal = NewStwt - _oriStwt
        Dim diffSchg As Decimal = NewSchg - _oriSchg
        Dim diffNtwt As Decimal = NewNtwt - _oriNtwt
        Dim diffMchg As Decimal = NewMchg - _oriMchg

        ' Only positive differences get a sign added: 0.5 shows "+0.500", -0.5 shows "-0.500", and
        ' zero shows "0.000".
        lblDiffGrwt.Text = FormatDiff(diffGrwt, "F3")
        lblDiffStwt.Text = FormatDiff(diffStwt, "F3")
        lblDiffSchg.Text = FormatDiff(diffSchg, "F2")
        lblDiffNtwt.Text = FormatDiff(diffNtwt, "F3")
        lblDiffMchg.Text = FormatDiff(diffMchg, "F2")

        ' A barcode is asked for only when gross weight rises; otherwise the box is hidden and its
        ' text and error are cleared, so no stale barcode is checked at save.
        If NewGrwt > _oriGrwt Then
            lblBarcodeHeader.Visibility = Visibility.Visible
            txtBarcode.Visibility = Visibility.Visible
            txtBarcode.IsEnabled = True
        Else
            lblBarcodeHeader.Visibility = Visibility.Collapsed
            txtBarcode.Visibility = Visibility.Collapsed
            txtBarcode.Text = ""
            lblBarcodeError.Text = ""
            txtBarcode.IsEnabled = False
        End If
    End Sub

    Private Function FormatDiff(value As Decimal, format As String) As String
        If value > 0 Then Return "+" & value.ToString(format)
        Return value.ToString(format)
    End Function

    Private Sub txtNewGrwt_TextChanged(sender As Object, e As TextChangedEventArgs)
        UpdateCalculations()
    End Sub

    Private Sub txtNewStwt_TextChanged(sender As Object, e As TextChangedEventArgs)
        UpdateCalculations()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs)
        If ValidateAndSave() Then
            DialogResult = True
            Close()
        End If
    End Sub

    Private Function ValidateAndSave() As Boolean
        ' Every check reports through this label, so clearing it first drops a message from an
        ' earlier attempt.
        lblBarcodeError.Text = ""

        ' Checks use the New values from the last recalculation rather than parsing the boxes
        ' again.
        If NewGrwt < 0 Then
            lblBarcodeError.Text = "Grwt cannot be negative."
            Return False
        End If

        If NewStwt < 0 Then
            lblBarcodeError.Text = "Stwt cannot be negative."
            Return False
        End If

        If NewNtwt <= 0 Then
            lblBarcodeError.Text = "Ntwt must be greater than 0."
            Return False
        End If

        If NewGrwt > _oriGrwt Then
            Dim barcode = txtBarcode.Text.Trim()
            If String.IsNullOrEmpty(barcode) Then
                lblBarcodeError.Text = "Barcode is required for joining weight."
                txtBarcode.Focus()
                Return False
            ElseIf barcode <> "0" Then
                Try
                    ' Only the first returned row is checked, and its Metal and Item must equal
                    ' the current row's, ignoring case.
                    Dim dt = DBHelper.ExecuteRetail("LOOKUP_TEMP_BARCODE", New With {.Barcode = barcode})
                    If dt.Rows.Count = 0 Then
                        lblBarcodeError.Text = "Barcode not found in stock."
                        txtBarcode.Focus()
                        Return False
                    End If
                    Dim row = dt.Rows(0)
                    Dim mat As String = Convert.ToString(row("Metal"))
                    Dim itm As String = Convert.ToString(row("Item"))
                    If mat.ToUpper() <> _row.Metal.ToUpper() OrElse itm.ToUpper() <> _row.ItemName.ToUpper() Then
                        lblBarcodeError.Text = "Barcode item does not match current row."
                        txtBarcode.Focus()
                        Return False
                    End If
                Catch ex As Exception
                    lblBarcodeError.Text = "Error validating barcode: " & ex.Message
                    Return False
                End Try
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Enter goes to the stone box when there was original stone weight, otherwise to the barcode
    ''' when one is needed, otherwise straight to save; Handled stops the key going any further.
    ''' </summary>
    Private Sub txtNewGrwt_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            If _oriStwt > 0 Then
                txtNewStwt.Focus()
                txtNewStwt.SelectAll()
            ElseIf NewGrwt > _oriGrwt Then
                txtBarcode.Focus()
            Else
                btnSave_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same barcode-or-save choice as the gross box.
    ''' </summary>
    Private Sub txtNewStwt_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            If NewGrwt > _oriGrwt Then
                txtBarcode.Focus()
            Else
                btnSave_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enter here saves; a missing, unknown or mismatched barcode returns focus to this box.
    ''' </summary>
    Private Sub txtBarcode_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            e.Handled = True
            btnSave_Click(Nothing, Nothing)
        End If
    End Sub
End Class
