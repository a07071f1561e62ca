Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports JewelleryErp
Imports MySql.Data.MySqlClient

''' <summary>
''' Investment schemes: agents, clients (ClientsViewModel), scheme definitions, branch scheme codes
''' and application forms (SchemeSettingsViewModel), the collection trial at the point of sale with its
''' thermal slip, the payment window's trial number, and the passbook. Steps whose view-model method
''' ends in a message box or reads Application.Current go through the call beneath it with the
''' payload the view model builds.
''' </summary>
<Collection("Database")>
Public Class SchemesTests

    Private Const Company As String = "erp_test_schemes"
    Private Const Branch As String = "CALICUT"

    Public Sub New()
        DatabaseFixture.Prepare(Company)
        Sql("DELETE FROM scheme_payments; DELETE FROM scheme_cart; DELETE FROM scheme_clients; DELETE FROM scheme_agents;
             DELETE FROM branch_scheme_code; DELETE FROM scheme_set_name; DELETE FROM SCHEME_TRIAL_ITEMS; DELETE FROM SCHEME_TRIAL;
             DELETE FROM tbl_Branches;
             INSERT INTO tbl_Branches (BranchId, BranchCode, BranchName, District, State) VALUES (1, '14', 'CALICUT', 'KOZHIKODE', 'KERALA');")
        ' The branch list is cached for the whole run; this company's branch must be the current one (id 1).
        BranchHelper.GetAllBranches(True)
    End Sub

    <Fact>
    Public Sub Agents_RegisteredListedAndTheirClients()
        ' AgentsViewModel keeps the agent's photo as a WPF image, so the page's save and loads go
        ' through the service with the model SaveAgentAsync builds.
        Dim saved = SchemeDataService.SaveAgent(Agent("141001", "SURESH KUMAR", "9847011111"), True)
        Assert.True(saved.Item1, saved.Item2)
        Dim refused = SchemeDataService.SaveAgent(Agent("141001", "LATHA", "9847022222"), True)
        Assert.Equal((False, "Agent code 141001 is already used by another agent."), (refused.Item1, refused.Item2))
        Dim agents = SchemeDataService.GetAgents("")
        Assert.Equal({("141001", "SURESH KUMAR", "CALICUT", 2D, #1990-05-01#)},
                     agents.Select(Function(a) (a.AgCode, a.AgentName, a.Branch, a.CommissionPct, a.Dob.Value)))

        ' The counter hands its joins to the branch's agent (GET_AGENTS with the branch name); the
        ' agent's page lists them with what they paid.
        Scheme("GOLD SAVINGS", "GS")
        BranchCode(Branch, "14", 100000, 100999)
        SaveTrial(7001, NewJoin("ANJALI MENON", "9847000001", "GOLD SAVINGS", 1000D))
        ConfirmTrial(7001)
        Assert.Equal({("14GS100000", "ANJALI MENON", 1000D)},
                     SchemeDataService.GetAgentCustomers("141001").Select(Function(c) (c.SchNo, c.CustomerName, c.TotalPaidAmount)))

        ' The page: an agent of a branch no longer listed is saved again with its own branch.
        Dim moved = Agent("141002", "LATHA", "9847022222")
        moved.Branch = "KANNUR"
        Assert.True(SchemeDataService.SaveAgent(moved, True).Item1)
        Dim vm = AgentsPage()
        Pump.Run(Sub()
                     vm.SelectedAgent = vm.AgentsList.Single(Function(a) a.AgCode = "141002")
                     vm.SaveAgentAsync()
                 End Sub)
        Assert.Equal("KANNUR", SchemeDataService.GetAgents("").Single(Function(a) a.AgCode = "141002").Branch)
        ' Loading an agent with a pincode fills its saved post office before the lookup that keeps
        ' it starts (the lookup answers through WPF's dispatcher); no lookup starts before that.
        Dim posted = Agent("141003", "RAVI", "9847033333")
        posted.Pincode = "673001" : posted.Post = "CHALAPPURAM"
        Assert.True(SchemeDataService.SaveAgent(posted, True).Item1)
        Assert.True(UntilWpf(Sub() vm.SelectedAgent = SchemeDataService.GetAgents("").Single(Function(a) a.AgCode = "141003")))
        Assert.Equal(("673001", "CHALAPPURAM"), (vm.EditPincode, vm.EditPost))
    End Sub

    <Fact>
    Public Sub Clients_ProfileSavedAndTheirSchemes()
        Dim vm As ClientsViewModel = Nothing
        Pump.Run(Sub() vm = New ClientsViewModel())
        Assert.Equal("EG0001", vm.EditEgCode)
        Pump.Run(Sub()
                     vm.EditCustomerName = "anjali menon" : vm.EditMobileNumber = "9847000001"
                     vm.EditAddress1 = "RAINBOW HOUSE" : vm.EditCity = "KOZHIKODE" : vm.EditPanNumber = "abcde1234f"
                     vm.SaveClientCommand.Execute(Nothing)
                 End Sub)
        Assert.True(vm.IsSuccessStatus, vm.StatusMessage)
        Assert.Equal(("EG0001", "ANJALI MENON", "ABCDE1234F", "RAINBOW HOUSE"),
                     (vm.SelectedClient.EgCode, vm.SelectedClient.CustomerName, vm.SelectedClient.PanNumber, vm.SelectedClient.Address1))

        ' The client picked at the counter joins under its own code; its page lists the account.
        Scheme("GOLD SAVINGS", "GS")
        BranchCode(Branch, "14", 100000, 100999)
        SaveTrial(7001, NewJoin("ANJALI MENON", "9847000001", "GOLD SAVINGS", 1000D, "EG0001"))
        ConfirmTrial(7001)
        Pump.Run(Sub() vm.RefreshCommand.Execute(Nothing))
        Assert.Equal(1, vm.TotalClientsCount)
        Assert.Equal({"14GS100000"}, vm.ClientSchemesList.Select(Function(s) s.SchNo))
        Assert.Equal((1, 1000D), (vm.SelectedClientActiveSchemes, vm.SelectedClientTotalPaid))

        ' A profile the data service does not save (no client code) is not reported as saved.
        Pump.Run(Sub()
                     vm.EditEgCode = "" : vm.SaveClientCommand.Execute(Nothing)
                 End Sub)
        Assert.False(vm.IsSuccessStatus, vm.StatusMessage)
    End Sub

    <Fact>
    Public Sub SchemeTrial_JoinThenTwoInstalments_OnThePassbook()
        Scheme("GOLD SAVINGS", "GS", emiDay:=10)
        BranchCode(Branch, "14", 100000, 100999)

        ' Trial 7001: a new join paying its first instalment, with its thermal slip.
        Dim join = NewJoin("ANJALI MENON", "9847000001", "GOLD SAVINGS", 1000D)
        SaveTrial(7001, join)
        Assert.Equal({("ANJALI MENON", "1", 1000D)}, Retail_SchemeTrialFileManager.LoadFromTemp(7001).Select(Function(r) (r.Name, r.InstNo, r.Emi)))
        Dim slipFile = ThermalSlip(7001, join)
        Dim slip = PdfText(slipFile)
        File.Delete(slipFile)
        Assert.Contains("TRIAL NO : #7001", slip)
        Assert.Contains("ANJALI MENON", slip)
        Assert.Contains("Total Items: 1", slip)
        ConfirmTrial(7001)
        Assert.Empty(Retail_SchemeTrialFileManager.LoadFromTemp(7001))

        ' Trial 7002: the card is scanned and two instalments are paid on one row ("2-3").
        Dim card = GarsaVia.DBHelper.ExecuteScheme("LOOKUP_CART", New With {.search = "14100000"}).Rows(0)
        Assert.Equal(("14GS100000", 1, 1000D), (card("schno").ToString(), CInt(card("paid_installments")), CDec(card("monthly_emi"))))
        SaveTrial(7002, Existing(card, 2))
        ConfirmTrial(7002)

        Dim details = SchemeDataService.GetSchemeDetails("14GS100000")
        Assert.Equal((3, 3000D), (details.Item1.PaidInstallments, details.Item1.TotalPaidAmount))
        Assert.Equal({(1, 1000D), (2, 1000D), (3, 1000D)}, details.Item3.Select(Function(p) (p.InstallmentNo, p.EmiAmount)))

        ' The passbook (PrintPassbookCommand prints through this, without the viewer).
        Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PrintTemp")
        Dim before = If(Directory.Exists(folder), Directory.GetFiles(folder, "Passbook_14GS100000_*.pdf"), {})
        Scheme_Passbook_Tmpl.PrintPassbook(details.Item1, details.Item2, details.Item3, False)
        Dim passbook = Directory.GetFiles(folder, "Passbook_14GS100000_*.pdf").Except(before).Single()
        Dim text = PdfText(passbook)
        File.Delete(passbook)
        Assert.Contains("GOLD SAVINGS", text)
        Assert.Contains("14100000", text)
        Assert.Contains("ANJALI MENON", text)
        Dim rows = Regex.Matches(text, "^([123])\n(1000)\n", RegexOptions.Multiline).Select(Function(m) m.Groups(1).Value)
        Assert.Equal({"1", "2", "3"}, rows)
        Assert.Contains("Total :" & vbLf & "3000", text)
    End Sub

    <Fact>
    Public Sub SchemeTrial_RefusalsAndDiscard()
        Scheme("GOLD SAVINGS", "GS", duration:=3)
        BranchCode(Branch, "14", 100000, 100999)
        SaveTrial(7001, NewJoin("ANJALI MENON", "9847000001", "GOLD SAVINGS", 1000D))
        ConfirmTrial(7001)
        ' A confirmed trial is not saved over.
        Assert.False(Retail_SchemeTrialFileManager.SaveToTemp(7001, "S01", "RAVI", Branch, "TEST", {NewJoin("X", "9847000009", "GOLD SAVINGS", 1000D)}))
        ' More instalments than the account has left are refused whole.
        Dim card = GarsaVia.DBHelper.ExecuteScheme("LOOKUP_CART", New With {.search = "14GS100000"}).Rows(0)
        SaveTrial(7002, Existing(card, 3))
        Dim refused = Assert.ThrowsAny(Of Exception)(Sub() ConfirmTrial(7002))
        Assert.Contains("has only 2 installment(s) left", refused.Message)
        Assert.Equal(1, SchemeDataService.GetSchemeDetails("14GS100000").Item3.Count)
        ' A trial that is cancelled goes.
        Retail_SchemeTrialFileManager.DeleteTempFile(7002)
        Assert.Empty(Retail_SchemeTrialFileManager.LoadFromTemp(7002))
    End Sub

    <Fact>
    Public Sub PaymentWindow_TakesTheNextTrialNumber()
        SaveTrial(7001, NewJoin("ANJALI MENON", "9847000001", "GOLD SAVINGS", 1000D))
        ' SchemePaymentWindow hosts the trial screen over a view model of its own, with no sale behind it.
        Dim window As New Retail_SchemeViewModel()
        Assert.Equal(7002, window.TrialId)
        ' An open trial is loaded back into the screen's rows.
        window.TrialItems.Clear()
        For Each r In Retail_SchemeTrialFileManager.LoadFromTemp(7001) : window.TrialItems.Add(r) : Next
        window.UpdateSummary()
        Assert.Equal((1, 1000D), (window.NewJoinNos, window.SubTotalAmount))
    End Sub

    <Fact>
    Public Sub SchemeDefinitions_SavedAndDeletedOnlyWhenNoClientHoldsOne()
        Dim vm = Settings()
        Pump.Run(Sub()
                     vm.NewSchemeCommand.Execute(Nothing)
                     vm.EditSchemeName = "gold savings" : vm.EditPrefix = "gs" : vm.EditDuration = 11 : vm.EditMinEmi = 1000D
                     vm.EditIsFixedEmi = False : vm.EditMaxMntlyInsts = 3
                     vm.SaveSchemeCommand.Execute(Nothing)
                 End Sub)
        Assert.Equal("Scheme 'GOLD SAVINGS' saved successfully.", vm.StatusMessage)
        Pump.Run(Sub()
                     vm.NewSchemeCommand.Execute(Nothing)
                     vm.EditSchemeName = "SWARNA" : vm.EditPrefix = "GS"
                     vm.SaveSchemeCommand.Execute(Nothing)
                 End Sub)
        Assert.Contains("Prefix GS is already used", vm.StatusMessage)
        Pump.Run(Sub()
                     vm.EditPrefix = "SW"
                     vm.SaveSchemeCommand.Execute(Nothing)
                 End Sub)
        Assert.Equal({"GOLD SAVINGS", "SWARNA"}, vm.SchemeDefinitionsList.Select(Function(s) s.Scheme))
        Dim gold = vm.SchemeDefinitionsList(0)
        Assert.Equal(("GS", 1000D, False, 3), (gold.Prefix, gold.EmiMin, gold.IsFixedEmi, gold.MaxMntlyInsts))

        ' DeleteSchemeCommand asks first, then deletes through the service with the selected row.
        BranchCode(Branch, "14", 100000, 100999)
        SaveTrial(7001, NewJoin("ANJALI MENON", "9847000001", "GOLD SAVINGS", 1000D))
        ConfirmTrial(7001)
        Dim held = SchemeDataService.DeleteSchemeDefinition(gold.Slno, gold.Scheme)
        Assert.False(held.Item1)
        Assert.Contains("1 client account(s) hold it", held.Item2)
        Dim swarna = vm.SchemeDefinitionsList(1)
        Assert.True(SchemeDataService.DeleteSchemeDefinition(swarna.Slno, swarna.Scheme).Item1)
        Pump.Run(Sub() vm.RefreshCommand.Execute(Nothing))
        Assert.Equal({"GOLD SAVINGS"}, vm.SchemeDefinitionsList.Select(Function(s) s.Scheme))
    End Sub

    <Fact>
    Public Sub BranchCodes_SavedRefusedWhenInUseReallocatedAndDeleted()
        Dim vm = Settings()
        Pump.Run(Sub()
                     vm.NewBranchCodeCommand.Execute(Nothing)
                     vm.EditBranchName = "calicut" : vm.EditBranchPrefix = "14" : vm.EditStno = 100000 : vm.EditEdno = 100999 : vm.EditCurrentNo = 0
                     vm.SaveBranchCodeCommand.Execute(Nothing)
                 End Sub)
        Assert.Equal("Branch allocation for 'CALICUT' (Prefix: 14) saved successfully.", vm.StatusMessage)
        Assert.Equal(("CALICUT", 100000L, 1000L), (vm.SelectedBranchCode.Branch, vm.SelectedBranchCode.CurrentNo, vm.SelectedBranchCode.RemainingCount))

        ' A code already allocated to a branch is refused for another.
        Pump.Run(Sub()
                     vm.NewBranchCodeCommand.Execute(Nothing)
                     vm.EditBranchName = "COCHIN" : vm.EditBranchPrefix = "14"
                     vm.SaveBranchCodeCommand.Execute(Nothing)
                 End Sub)
        Assert.Equal("Save failed: Branch Scheme Code 14 is already allocated to branch CALICUT.", vm.StatusMessage)
        Assert.Equal(1, vm.TotalBranchesConfigured)

        ' Re-allocate and delete ask first, then go through the service with the selected row.
        Dim calicut = vm.SelectedBranchCode
        Dim moved = SchemeDataService.ReallocateBranchSchemeCode(calicut.Slno, calicut.Branch)
        Assert.True(moved.Item1)
        Assert.Equal((101000L, 101999L, 101000L), (moved.Item3.Stno, moved.Item3.Edno, moved.Item3.CurrentNo))
        ' The next account of the branch is numbered from the new block.
        Scheme("GOLD SAVINGS", "GS")
        SaveTrial(7001, NewJoin("ANJALI MENON", "9847000001", "GOLD SAVINGS", 1000D))
        ConfirmTrial(7001)
        Assert.Single(SchemeDataService.SearchSchemes("14GS101000", "", "", ""))
        Assert.True(SchemeDataService.DeleteBranchSchemeCode(calicut.Slno, calicut.Branch).Item1)
        Pump.Run(Sub() vm.RefreshCommand.Execute(Nothing))
        Assert.Empty(vm.BranchCodesList)
    End Sub

    <Fact>
    Public Sub ApplicationForms_PrintedFromTheNextNumber()
        Scheme("GOLD SAVINGS", "GS")
        Dim vm = Settings(2)
        Assert.True(vm.IsApplicationPrintOnlyMode)
        Assert.Equal(("14", "GOLD SAVINGS", 1L), (vm.PrintBranchPrefix, vm.SelectedPrintScheme.Scheme, vm.PrintStartNo))
        vm.PrintCount = 3
        Assert.Equal("*14GS1*", vm.SampleBarcodePreview)

        ' PrintApplicationFormsCommand prints through this, then stores the printed range on the scheme.
        Dim pdf = Path.Combine(Path.GetTempPath(), $"SchemeAppForms_test_{Environment.ProcessId}.pdf")
        Assert.Equal(pdf, Scheme_Passbook_Tmpl.PrintApplicationForms("GOLD SAVINGS", "GS", vm.PrintBranchPrefix, vm.PrintStartNo, vm.PrintEndNo, False, pdf, "SAMPLE JEWELLERS"))
        Dim text = PdfText(pdf)
        File.Delete(pdf)
        Assert.Equal({"141", "142", "143"}, Regex.Matches(text, "^14\d+$", RegexOptions.Multiline).Select(Function(m) m.Value))
        Assert.Contains("SAMPLE JEWELLERS", text)
        Dim printed = vm.SelectedPrintScheme
        printed.BraScr = 1 : printed.BraFro = 3
        Assert.True(SchemeDataService.SaveSchemeDefinition(printed).Item1)

        ' The next batch starts after the last printed form.
        Dim again = Settings(2)
        Assert.Equal((3L, 4L), (again.PrintPreviousEndNo, again.PrintStartNo))
    End Sub

    ' ---------------------------------------------------------------------------------------------

    Private Shared Function Settings(Optional tab As Integer = 0) As SchemeSettingsViewModel
        Dim vm As SchemeSettingsViewModel = Nothing
        Pump.Run(Sub() vm = New SchemeSettingsViewModel(tab))
        Return vm
    End Function

    ''' <summary>
    ''' The agents page as its constructor leaves it (the constructor stops at the photo's WPF image
    ''' field): branches loaded, then the agents with the first selected.
    ''' </summary>
    Private Shared Function AgentsPage() As AgentsViewModel
        Dim vm = Uninitialized(Of AgentsViewModel)()
        SetField(vm, "_allAgents", New List(Of SchemeAgentModel)())
        SetField(vm, "_agentsList", New ObservableCollection(Of SchemeAgentModel)())
        SetField(vm, "_assignedClientsList", New ObservableCollection(Of SchemeClientCartModel)())
        SetField(vm, "_branchesList", New ObservableCollection(Of BranchItem)())
        SetField(vm, "_postOfficesList", New ObservableCollection(Of String)())
        SetField(vm, "_editPhotoBase64", "") : SetField(vm, "_editPhotoPath", "")
        CallPrivate(vm, "LoadBranches")
        Pump.Run(AddressOf vm.LoadAgentsAsync)
        Return vm
    End Function

    ''' <summary>The agent SaveAgentAsync builds from the form of a new agent of the current branch.</summary>
    Private Shared Function Agent(code As String, name As String, mobile As String) As SchemeAgentModel
        Return New SchemeAgentModel With {.AgentId = 0, .AgCode = code, .AgentName = name, .Branch = Branch, .MobileNumber = mobile,
            .Address1 = "", .Address2 = "", .Address3 = "", .Pincode = "", .Post = "", .District = "KOZHIKODE", .State = "KERALA",
            .AlternateMobile = "", .Email = "", .Dob = #1990-05-01#, .Doj = Date.Today, .PhotoBase64 = "", .PhotoPath = "",
            .CommissionPct = 2D, .Status = "Active"}
    End Function

    Private Shared Sub Scheme(name As String, prefix As String, Optional duration As Integer = 11, Optional emiDay As Integer = 10)
        Dim saved = SchemeDataService.SaveSchemeDefinition(New SchemeDefinitionModel With {
            .Scheme = name, .Prefix = prefix, .Duration = duration, .Emidate = emiDay, .EmiMin = 1000D, .EmiVar = 100D,
            .EmiMax = 100000D, .IsFixedEmi = True, .IsBranchActive = True, .FineMode = "PER", .BraAct = "NO", .State = "KERALA"})
        Assert.True(saved.Item1, saved.Item2)
    End Sub

    Private Shared Sub BranchCode(name As String, code As String, stno As Long, edno As Long)
        Dim saved = SchemeDataService.SaveBranchSchemeCode(New BranchSchemeCodeModel With {.Branch = name, .Prefix = code, .Stno = stno, .Edno = edno, .CurrentNo = stno})
        Assert.True(saved.Item1, saved.Item2)
    End Sub

    ''' <summary>A new-join row as Retail_SchemeViewModel.ExecuteAddNewJoin queues it for a scanned form.</summary>
    Private Shared Function NewJoin(name As String, mobile As String, scheme As String, emi As Decimal, Optional egCode As String = "") As SchemeTrialRowModel
        Return New SchemeTrialRowModel With {.Sl = 1, .Name = name, .Schno = "14GS100050", .Chitno = "14GS100050", .EgCode = egCode,
            .InstNo = "1", .Emi = emi, .IsNewJoin = True, .Mobile = mobile, .SchemeName = scheme, .PaymentMode = "CASH", .Sman = "S01 - RAVI"}
    End Function

    ''' <summary>An existing-card row as ExecuteAddExistingToTrial queues it after the LOOKUP_CART scan.</summary>
    Private Shared Function Existing(card As DataRow, count As Integer) As SchemeTrialRowModel
        Dim paid = CInt(card("paid_installments"))
        Return New SchemeTrialRowModel With {.Sl = 1, .Name = card("customer_name").ToString(), .Schno = card("schno").ToString(),
            .Chitno = card("chitno").ToString(), .InstNo = If(count <= 1, (paid + 1).ToString(), $"{paid + 1}-{paid + count}"),
            .Emi = CDec(card("monthly_emi")) * count, .IsNewJoin = False, .Mobile = card("mobile_number").ToString(),
            .SchemeName = card("scheme_name").ToString(), .PaymentMode = "CASH", .Sman = "S01 - RAVI"}
    End Function

    ''' <summary>ExecuteSaveTrial's save of the queued rows.</summary>
    Private Shared Sub SaveTrial(tid As Integer, ParamArray rows As SchemeTrialRowModel())
        Assert.True(Retail_SchemeTrialFileManager.SaveToTemp(tid, "S01", "RAVI", BranchHelper.GetCurrentBranchName(), "TEST", rows))
    End Sub

    ''' <summary>ExecuteSaveTrial's slip (its viewer needs WPF, so only the PDF is made); the newest slip of the trial.</summary>
    Private Shared Function ThermalSlip(tid As Integer, ParamArray rows As SchemeTrialRowModel()) As String
        SchemeTrialThermalPrintHelper.PrintTrialSlip(tid, Branch, "S01", "RAVI", "TEST", rows.ToList())
        Dim folder = Path.Combine(Path.GetTempPath(), "JewelleryErp_ThermalReceipts")
        Return New DirectoryInfo(folder).GetFiles($"SchemeTrial_{tid}_*.pdf").OrderBy(Function(f) f.LastWriteTimeUtc).Last().FullName
    End Function

    ''' <summary>
    ''' What Retail_MasterViewModel.ConfirmSchemeTrialItems sends for a saved trial when the sale is
    ''' confirmed (the method itself reads Application.Current): the joins, then the collections, with the
    ''' branch's agent, then the trial is closed.
    ''' </summary>
    Private Shared Sub ConfirmTrial(tid As Integer)
        Dim branchName = BranchHelper.GetCurrentBranchName()
        Dim agent = SchemeDataService.GetAgents(branchName).FirstOrDefault()
        Dim rows = Retail_SchemeTrialFileManager.LoadFromTemp(tid)
        For Each row In rows.Where(Function(x) x.IsNewJoin)
            Dim sman = row.Sman.Split(New String() {" - "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim()
            GarsaVia.DBHelper.ExecuteScheme("QUICK_JOIN", New With {
                .customer_name = row.Name, .mobile_number = row.Mobile, .egcode = row.EgCode, .scheme_name = row.SchemeName,
                .installment_no = row.InstNo, .emi_amount = row.Emi, .payment_mode = row.PaymentMode, .payment_details = row.PaymentDetails,
                .transaction_id = "", .branch = branchName, .location = branchName, .created_by = "TEST", .sman = sman, .sman_code = sman,
                .agent_code = If(agent?.AgCode, sman), .agent_name = If(agent?.AgentName, "S01 - RAVI")})
        Next
        For Each row In rows.Where(Function(x) Not x.IsNewJoin)
            Dim sman = row.Sman.Split(New String() {" - "}, StringSplitOptions.RemoveEmptyEntries)(0).Trim()
            GarsaVia.DBHelper.ExecuteScheme("COLLECT_EMI", New With {
                .schno = row.Schno, .chitno = row.Chitno, .customer_name = row.Name, .installment_no = row.InstNo, .emi_amount = row.Emi,
                .payment_mode = row.PaymentMode, .payment_details = row.PaymentDetails, .transaction_id = "", .sman = sman, .sman_code = sman,
                .agent_code = If(agent?.AgCode, sman), .agent_name = If(agent?.AgentName, "S01 - RAVI"), .branch = branchName,
                .location = branchName, .collected_by = "TEST"})
        Next
        Retail_SchemeTrialFileManager.ConfirmTemp(tid)
    End Sub

    ''' <summary>The text a PDF shows, one drawn string a line.</summary>
    Private Shared Function PdfText(file As String) As String
        Dim reader As New iTextSharp.text.pdf.PdfReader(file)
        Dim text As New System.Text.StringBuilder()
        For page = 1 To reader.NumberOfPages
            Dim content = System.Text.Encoding.Latin1.GetString(reader.GetPageContent(page))
            For Each m As Match In Regex.Matches(content, "\(((?:\\.|[^\\)])*)\)\s*Tj")
                text.Append(m.Groups(1).Value.Replace("\(", "(").Replace("\)", ")").Replace("\\", "\")).Append(vbLf)
            Next
        Next
        reader.Close()
        Return text.ToString()
    End Function

    Private Shared Sub Sql(text As String)
        Using cn = GarsaVia.DBHelper.CreateConnection(Company)
            Call New MySqlScript(cn, text).Execute()
        End Using
    End Sub

    ''' <summary>
    ''' Runs a view-model step on the test thread and pumps the continuations of the Async Subs it starts
    ''' (an Async Sub reports its start and end to the current context) until all have ended.
    ''' </summary>
    Private NotInheritable Class Pump
        Inherits SynchronizationContext

        Private ReadOnly _work As New BlockingCollection(Of Action)
        Private _running As Integer

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            _work.Add(Sub() d(state))
        End Sub

        Public Overrides Sub OperationStarted()
            Interlocked.Increment(_running)
        End Sub

        Public Overrides Sub OperationCompleted()
            If Interlocked.Decrement(_running) = 0 Then _work.Add(Nothing)
        End Sub

        Public Shared Sub Run(viewModelStep As Action)
            Dim previous = Current
            Dim pump As New Pump()
            SetSynchronizationContext(pump)
            Try
                pump.OperationStarted()
                viewModelStep()
                pump.OperationCompleted()
                Do
                    Dim work As Action = Nothing
                    If Not pump._work.TryTake(work, TimeSpan.FromSeconds(60)) Then Throw New TimeoutException("The view model's work did not end.")
                    If work IsNot Nothing Then
                        work()
                    ElseIf Volatile.Read(pump._running) = 0 Then
                        Exit Do
                    End If
                Loop
            Finally
                SetSynchronizationContext(previous)
            End Try
        End Sub
    End Class
End Class
