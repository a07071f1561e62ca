' Code-behind for a WPF dialog that edits the Azure Document Intelligence endpoint, API key and
' model name kept through RegistryHelper. The constructor loads the stored values into the
' controls. Save writes them back and closes with a True result, and Cancel closes with False.
' Test checks the typed endpoint and key against the service without saving them.
Imports System.Windows
Imports System.Windows.Controls

Public Class AzureSettingsDialog
    Inherits Window

    Public Sub New()
        InitializeComponent()
        LoadSettings()
    End Sub

    Private Sub LoadSettings()
        TxtEndpoint.Text = RegistryHelper.GetAzureDocIntelligenceEndpoint()
        TxtApiKey.Text = RegistryHelper.GetAzureDocIntelligenceKey()
        Dim model = RegistryHelper.GetAzureDocIntelligenceModel()
        ' An unset model falls back to "prebuilt-invoice". If no combo item has matching content,
        ' the combo's existing selection is left unchanged.
        If String.IsNullOrWhiteSpace(model) Then model = "prebuilt-invoice"
        For Each itm In CmbModel.Items
            If TypeOf itm Is ComboBoxItem AndAlso DirectCast(DirectCast(itm, ComboBoxItem).Content, Object).ToString() = model Then
                CmbModel.SelectedItem = itm
                Exit For
            End If
        Next
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As RoutedEventArgs)
        Dim endpoint = TxtEndpoint.Text.Trim()
        Dim apiKey = TxtApiKey.Text.Trim()
        ' The selected item is assumed to be a ComboBoxItem whose content text is the model name.
        ' With no selection, the same default model is saved.
        Dim model = If(CmbModel.SelectedItem IsNot Nothing,
                       DirectCast(DirectCast(CmbModel.SelectedItem, ComboBoxItem).Content, Object).ToString(),
                       "prebuilt-invoice")

        RegistryHelper.SetAzureDocIntelligenceEndpoint(endpoint)
        RegistryHelper.SetAzureDocIntelligenceKey(apiKey)
        RegistryHelper.SetAzureDocIntelligenceModel(model)

        ' Setting DialogResult makes ShowDialog return True to the caller, which can then reread
        ' the settings.
        DialogResult = True
        Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    Private Async Sub BtnTest_Click(sender As Object, e As RoutedEventArgs)
        TxtStatus.Text = "Connecting to Azure Document Intelligence..."
        TxtStatus.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(30, 41, 59))
        ' The button is disabled while the request is awaited, so repeated clicks cannot start
        ' overlapping tests. Finally re-enables it whether the test succeeds, fails or throws.
        BtnTest.IsEnabled = False

        Try
            Dim endpoint = TxtEndpoint.Text.Trim()
            Dim apiKey = TxtApiKey.Text.Trim()

            Dim result = Await AzureDocumentIntelligenceService.TestConnectionAsync(endpoint, apiKey)

            ' Item1 is the success flag and Item2 the message shown after the tick or cross mark.
            If result.Item1 Then
                TxtStatus.Text = "✔ " & result.Item2
                TxtStatus.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(22, 101, 52))
            Else
                TxtStatus.Text = "✖ " & result.Item2
                TxtStatus.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(185, 28, 28))
            End If
        Catch ex As Exception
            TxtStatus.Text = "✖ " & ex.Message
            TxtStatus.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(185, 28, 28))
        Finally
            BtnTest.IsEnabled = True
        End Try
    End Sub
End Class
