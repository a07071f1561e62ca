' Provides the data-access layer for the savings scheme module. Every public method builds its
' parameters, sends them with an upper-case action name to DBHelper.ExecuteSchemes
' (ExecuteSchemesDataSet for scheme details), and maps the returned rows into BizObjs models.
' Readers accept several column spellings, checking the alternatives in a fixed order, and
' substitute defaults for absent or null values. Most read methods return an empty list or a
' default object on failure after showing a message box. Write methods that read a Status column
' treat a missing column or the exact text SUCCESS as success. GetActiveSchemes is built on
' GetSchemeDefinitions, and the class keeps no fields, so no state carries between calls.
Imports System.Data
Imports System.Collections.Generic
Imports System.Windows
Imports GarsaVia
Imports BizObjs

''' <summary>
''' Contains only Shared methods and no fields, so every method stands alone and its result depends
''' only on its arguments and what the database returns for its action name.
''' </summary>
Public Class SchemeDataService

    ''' <summary>
    ''' Ensures the schemes module tables, sequences, and procedures are set up.
    ''' </summary>
    Public Shared Sub EnsureSchemeTablesAndProcedures()
        ' The action is sent with no parameters and its returned table is ignored, so setup counts
        ' as done whenever no exception is raised. The Sub returns nothing either way, so a caller
        ' cannot tell success from a reported failure by the result.
        Try
            ' Any failure is reported in a message box.
            DBHelper.ExecuteSchemes("INIT_TABLES", Nothing)
        Catch ex As Exception
            MsgBox("Error setting up scheme tables and procedures: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try
    End Sub

    ''' <summary>
    ''' Gets the current list of active schemes for collections dropdown.
    ''' </summary>
    Public Shared Function GetActiveSchemes() As List(Of SchemeSettingsModel)
        ' The list is created before the Try so the final Return always hands back a non-null
        ' list. It is empty when there are no definitions or when mapping fails on the first
        ' active one, and partly filled when mapping fails on a later one.
        Dim activeList As New List(Of SchemeSettingsModel)()
        Try
            ' Query the scheme definitions and translate them to the SchemeSettingsModel for the DropDowns
            Dim defs = GetSchemeDefinitions()
            ' When GetSchemeDefinitions returns an empty list this block is skipped and the same
            ' empty list is returned at the end, so the early and final returns give the same kind
            ' of result.
            If defs IsNot Nothing AndAlso defs.Count > 0 Then
                ' The activity filter trims and compares without regard to case, so " yes " passes
                ' while "NO" or an empty value does not. A definition whose bra_mode was null or
                ' absent already carries YES from GetSchemeDefinitions and therefore counts as
                ' active.
                For Each d In defs
                    ' Only add active schemes (bra_mode = "YES")
                    If String.Equals(If(d.BraMode, "").Trim(), "YES", StringComparison.OrdinalIgnoreCase) Then
                        ' Each active definition becomes a dropdown model. Non-positive numeric
                        ' settings fall back to fixed values: Duration 0 gives 11 months, EmiMin 0
                        ' gives 500, EmiMax -1 gives 100000 and EmiVar 0 gives 100, while positive
                        ' values pass through unchanged. Weight mode selects both WEIGHT BOOKING
                        ' and BOOKING DAY RATE; otherwise MONTHLY EMI and MATURITY RATE are used.
                        ' EmiVariationAllowed is the inverse of IsFixedEmi, and the bonus fields
                        ' are set to 1 and 0 here rather than read from the definition.
                        activeList.Add(New SchemeSettingsModel With {
                            .SchemeId = d.Slno,
                            .SchemeName = If(d.Scheme, "").Trim().ToUpper(),
                            .Prefix = If(d.Prefix, "").Trim().ToUpper(),
                            .SchemeType = If(d.IsWeightMode, "WEIGHT BOOKING", "MONTHLY EMI"),
                            .DurationMonths = If(d.Duration > 0, d.Duration, 11),
                            .MinEmiAmount = If(d.EmiMin > 0, d.EmiMin, 500),
                            .MaxEmiAmount = If(d.EmiMax > 0, d.EmiMax, 100000),
                            .EmiVar = If(d.EmiVar > 0, d.EmiVar, 100),
                            .FixEmi = If(Not String.IsNullOrEmpty(d.Fixemi), d.Fixemi, "YES"),
                            .MaxInsts = d.MaxInsts,
                            .MaxMntlyInsts = d.MaxMntlyInsts,
                            .EmiVariationAllowed = Not d.IsFixedEmi,
                            .BonusMonths = 1,
                            .BonusAmount = 0,
                            .FinePerDay = d.Fine,
                            .GracePeriodDays = d.Exdays,
                            .GoldRateBenefitType = If(d.IsWeightMode, "BOOKING DAY RATE", "MATURITY RATE"),
                            .BraMode = If(d.BraMode, "YES").Trim().ToUpper(),
                            .BraAct = If(d.BraAct, "NO").Trim().ToUpper(),
                            .BraScr = d.BraScr,
                            .BraFro = d.BraFro,
                            .IsActive = True
                        })
                    End If
                Next
                Return activeList
            End If
        Catch ex As Exception
            ' GetSchemeDefinitions reports its own failures and returns what it read. So this
            ' dialog only appears for errors raised while mapping definitions below. A failed
            ' query shows its own message and yields no schemes.
            MessageBox.Show("Error loading active schemes from scheme_set_name: " & ex.Message, "Scheme Data Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return activeList
    End Function

    ''' <summary>
    ''' Looks up a customer by mobile number via the LOOKUP_CUSTOMER procedure.
    ''' </summary>
    Public Shared Function LookupCustomerByMobile(mobile As String) As SchemeClientBasicModel
        ' A null, empty or whitespace-only mobile returns Nothing without any database call. This
        ' is the same value returned for no match or for a failure, so callers cannot tell these
        ' cases apart by the result alone.
        If String.IsNullOrWhiteSpace(mobile) Then Return Nothing

        Try
            ' When several customers share the mobile number, only the first row is used. Any
            ' failure shows an error message and then returns Nothing.
            Dim table = DBHelper.ExecuteSchemes("LOOKUP_CUSTOMER", New With {.mobile_number = mobile.Trim()})
            ' A null table or zero rows falls through to the final Return Nothing without a
            ' dialog. An unknown mobile and a failed lookup both give Nothing and differ only in
            ' whether a message was shown.
            If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                Dim row = table.Rows(0)
                ' client_id, egcode, customer_name and mobile_number are read without checks, so a
                ' missing column or a null client_id throws and ends in the error dialog.
                ' alternate_mobile through aadhaar_number must exist but may be null, becoming
                ' empty strings. Address fields accept either naming: address1 is preferred over
                ' address_line1, address2 over address_line2, location over city, and pin over
                ' pincode. For instance, a row with a null address1 and a filled address_line1
                ' yields the address_line1 text.
                Return New SchemeClientBasicModel With {
                    .ClientId = Convert.ToInt32(row("client_id")),
                    .EgCode = row("egcode").ToString(),
                    .CustomerName = row("customer_name").ToString(),
                    .MobileNumber = row("mobile_number").ToString(),
                    .AlternateMobile = If(IsDBNull(row("alternate_mobile")), "", row("alternate_mobile").ToString()),
                    .Email = If(IsDBNull(row("email")), "", row("email").ToString()),
                    .PanNumber = If(IsDBNull(row("pan_number")), "", row("pan_number").ToString()),
                    .AadhaarNumber = If(IsDBNull(row("aadhaar_number")), "", row("aadhaar_number").ToString()),
                    .AddressLine1 = If(table.Columns.Contains("address1") AndAlso Not IsDBNull(row("address1")), row("address1").ToString(),
                                        If(table.Columns.Contains("address_line1") AndAlso Not IsDBNull(row("address_line1")), row("address_line1").ToString(), "")),
                    .AddressLine2 = If(table.Columns.Contains("address2") AndAlso Not IsDBNull(row("address2")), row("address2").ToString(),
                                        If(table.Columns.Contains("address_line2") AndAlso Not IsDBNull(row("address_line2")), row("address_line2").ToString(), "")),
                    .Address3 = If(table.Columns.Contains("address3") AndAlso Not IsDBNull(row("address3")), row("address3").ToString(), ""),
                    .Post = If(table.Columns.Contains("post") AndAlso Not IsDBNull(row("post")), row("post").ToString(), ""),
                    .District = If(table.Columns.Contains("district") AndAlso Not IsDBNull(row("district")), row("district").ToString(), ""),
                    .City = If(table.Columns.Contains("location") AndAlso Not IsDBNull(row("location")), row("location").ToString(),
                                        If(table.Columns.Contains("city") AndAlso Not IsDBNull(row("city")), row("city").ToString(), "")),
                    .State = If(table.Columns.Contains("state") AndAlso Not IsDBNull(row("state")), row("state").ToString(), ""),
                    .Pincode = If(table.Columns.Contains("pin") AndAlso Not IsDBNull(row("pin")), row("pin").ToString(),
                                        If(table.Columns.Contains("pincode") AndAlso Not IsDBNull(row("pincode")), row("pincode").ToString(), ""))
                }
            End If
        Catch ex As Exception
            ' After the dialog, control continues to the final Return, so a failed lookup also
            ' yields Nothing.
            MsgBox("Error looking up customer by mobile: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Quick join: creates a new scheme client + cart record in one call.
    ''' </summary>
    Public Shared Function QuickJoinCustomer(custName As String,
                                             mobile As String,
                                             schemeName As String,
                                             emiAmount As Decimal,
                                             paymentMode As String,
                                             branchName As String,
                                             locationName As String,
                                             createdBy As String,
                                             Optional agentCode As String = "",
                                             Optional agentName As String = "",
                                             Optional nomineeName As String = "",
                                             Optional nomineeRel As String = "",
                                             Optional nomineeMob As String = "") As Tuple(Of Boolean, String, String, String, String)
        ' custName and mobile are trimmed, which throws for a null argument. That exception is
        ' caught below and returned as a failed tuple carrying its message; it is not shown in a
        ' dialog. The other values, including the optional agent and nominee fields that default
        ' to empty strings, are sent untrimmed as given.
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"customer_name", custName.Trim()},
                {"mobile_number", mobile.Trim()},
                {"scheme_name", schemeName},
                {"emi_amount", emiAmount},
                {"payment_mode", paymentMode},
                {"branch", branchName},
                {"location", locationName},
                {"created_by", createdBy},
                {"agent_code", agentCode},
                {"agent_name", agentName},
                {"nominee_name", nomineeName},
                {"nominee_relation", nomineeRel},
                {"nominee_mobile", nomineeMob}
            }

            Dim resultTable = DBHelper.ExecuteSchemes("QUICK_JOIN", parameters)
            If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
                Dim row = resultTable.Rows(0)
                ' A result without a Status column counts as success. The comparison below is
                ' exact and case-sensitive, so a Status of "Success" or "SUCCESS " is treated as
                ' failure, and its Message is returned.
                Dim status = If(resultTable.Columns.Contains("Status"), row("Status").ToString(), "SUCCESS")
                Dim msg = If(resultTable.Columns.Contains("Message"), row("Message").ToString(), "")

                If status = "SUCCESS" Then
                    ' Each identifier the result lacks becomes an empty string while the tuple
                    ' still reports success, so a caller that checks only the flag can receive an
                    ' empty scheme number, customer code or receipt number. The tuple order is
                    ' success, message, schno, egcode, receipt_no.
                    Dim schno = If(resultTable.Columns.Contains("schno"), row("schno").ToString(), "")
                    Dim egcode = If(resultTable.Columns.Contains("egcode"), row("egcode").ToString(), "")
                    Dim receipt_no = If(resultTable.Columns.Contains("receipt_no"), row("receipt_no").ToString(), "")
                    Return Tuple.Create(True, "Success", schno, egcode, receipt_no)
                End If
                ' On any status other than SUCCESS, the Message column (or an empty string when
                ' that column is absent) becomes the second item, and the three identifiers are
                ' empty.
                Return Tuple.Create(False, msg, "", "", "")
            End If
            ' A null or empty result table is reported here as a failure with a fixed message.
            ' SaveAgent and the save methods for definitions and branch codes treat the same case
            ' as success.
            Return Tuple.Create(False, "No response from stored procedure.", "", "", "")
        Catch ex As Exception
            Return Tuple.Create(False, ex.Message, "", "", "")
        End Try
    End Function

    ''' <summary>
    ''' Validates if a scheme account is eligible for new collection (agent-aware).
    ''' </summary>
    Public Shared Function ValidateSchemeForCollection(schno As String, expectedAgcode As String, isAgentMode As Boolean) As Tuple(Of Boolean, String, SchemeClientCartModel, SchemeClientBasicModel)
        ' Checks run in a fixed order and the first failing one decides the message: blank number,
        ' not found, closed or matured, all installments paid, then the agent rules. Every failure
        ' returns Nothing for both models, so callers must read the flag before using items 3 and
        ' 4. The type arguments are spelled out because inference from Nothing would produce a
        ' tuple of Object, which does not convert to the declared return type.
        If String.IsNullOrWhiteSpace(schno) Then
            Return Tuple.Create(Of Boolean, String, SchemeClientCartModel, SchemeClientBasicModel)(False, "Please enter or scan Scheme Account No.", Nothing, Nothing)
        End If

        Try
            ' Only the trimmed number is sent, but the messages below quote schno as typed,
            ' including any surrounding spaces.
            Dim cartTable = DBHelper.ExecuteSchemes("VALIDATE_CART", New With {.schno = schno.Trim()})
            If cartTable Is Nothing OrElse cartTable.Rows.Count = 0 Then
                Return Tuple.Create(Of Boolean, String, SchemeClientCartModel, SchemeClientBasicModel)(False, "Scheme Account [" & schno & "] not found!", Nothing, Nothing)
            End If

            Dim row = cartTable.Rows(0)
            ' A null status converts to an empty string and so passes the closed and matured
            ' checks. Only those two values, in any letter case, stop collection at this step.
            Dim status = row("status").ToString()

            ' Status checks
            If status.Equals("Closed", StringComparison.OrdinalIgnoreCase) OrElse status.Equals("Matured", StringComparison.OrdinalIgnoreCase) Then
                Return Tuple.Create(Of Boolean, String, SchemeClientCartModel, SchemeClientBasicModel)(False, "Scheme [" & schno & "] is " & status & ". No more EMI allowed.", Nothing, Nothing)
            End If

            ' Both counts must be non-null numbers or Convert throws, and the Catch turns that
            ' into a failed result carrying the conversion message. The check uses
            ' greater-or-equal: with a total of 11, paid 10 passes while paid 11 or 12 is
            ' rejected. A total of 0 rejects every account, even one with nothing paid.
            Dim paidInst = Convert.ToInt32(row("paid_installments"))
            Dim totalInst = Convert.ToInt32(row("total_installments"))
            If paidInst >= totalInst Then
                Return Tuple.Create(Of Boolean, String, SchemeClientCartModel, SchemeClientBasicModel)(False, "Scheme has already completed all " & totalInst & " installments.", Nothing, Nothing)
            End If

            ' Agent validation
            Dim cartAgcode = If(IsDBNull(row("agcode")), "", row("agcode").ToString())
            ' In agent mode, a cart with no agent code is rejected outright. When an expected code
            ' is given it must match without regard to case, so a cart agcode of "ag01" matches
            ' "AG01". An empty expectedAgcode accepts any attached agent. Outside agent mode
            ' neither rule applies, so carts with or without an agent both pass.
            If isAgentMode Then
                If String.IsNullOrEmpty(cartAgcode) Then
                    Return Tuple.Create(Of Boolean, String, SchemeClientCartModel, SchemeClientBasicModel)(False, "Scheme [" & schno & "] is a DIRECT customer scheme (No agent attached).", Nothing, Nothing)
                End If
                If Not String.IsNullOrEmpty(expectedAgcode) AndAlso Not cartAgcode.Equals(expectedAgcode, StringComparison.OrdinalIgnoreCase) Then
                    Return Tuple.Create(Of Boolean, String, SchemeClientCartModel, SchemeClientBasicModel)(False, "Scheme belongs to Agent [" & cartAgcode & "], not selected Agent [" & expectedAgcode & "].", Nothing, Nothing)
                End If
            End If

            ' Valid!
            Dim cartModel As New SchemeClientCartModel() With {
                .CartId = Convert.ToInt32(row("cart_id")),
                .SchNo = row("schno").ToString(),
                .ChitNo = If(IsDBNull(row("chitno")), "", row("chitno").ToString()),
                .EgCode = row("egcode").ToString(),
                .CustomerName = row("customer_name").ToString(),
                .MobileNumber = row("mobile_number").ToString(),
                .SchemeName = row("scheme_name").ToString(),
                .MonthlyEmi = Convert.ToDecimal(row("monthly_emi")),
                .TotalInstallments = totalInst,
                .PaidInstallments = paidInst,
                .TotalPaidAmount = Convert.ToDecimal(row("total_paid_amount")),
                .AgCode = cartAgcode,
                .AgentName = If(IsDBNull(row("agent_name")), "", row("agent_name").ToString()),
                .Status = status,
                .JoinDate = Convert.ToDateTime(row("join_date")),
                .MaturityDate = If(cartTable.Columns.Contains("maturity_date") AndAlso Not IsDBNull(row("maturity_date")), Convert.ToDateTime(row("maturity_date")), DateTime.MinValue)
            }

            ' The cart model above needs every column it reads to exist. cart_id, monthly_emi,
            ' total_paid_amount and join_date must also be non-null, while text read through
            ' ToString becomes empty when null, and maturity_date falls back to DateTime.MinValue.
            ' This customer model copies code, name and mobile from the cart model and reads the
            ' optional identity and address columns in the same preference order as
            ' LookupCustomerByMobile. ClientId, AlternateMobile, Email, Address3, Post and
            ' District are not set here.
            Dim basicModel As New SchemeClientBasicModel() With {
                .EgCode = cartModel.EgCode,
                .CustomerName = cartModel.CustomerName,
                .MobileNumber = cartModel.MobileNumber,
                .PanNumber = If(cartTable.Columns.Contains("pan_number") AndAlso Not IsDBNull(row("pan_number")), row("pan_number").ToString(), ""),
                .AadhaarNumber = If(cartTable.Columns.Contains("aadhaar_number") AndAlso Not IsDBNull(row("aadhaar_number")), row("aadhaar_number").ToString(), ""),
                .AddressLine1 = If(cartTable.Columns.Contains("address1") AndAlso Not IsDBNull(row("address1")), row("address1").ToString(),
                                    If(cartTable.Columns.Contains("address_line1") AndAlso Not IsDBNull(row("address_line1")), row("address_line1").ToString(), "")),
                .AddressLine2 = If(cartTable.Columns.Contains("address2") AndAlso Not IsDBNull(row("address2")), row("address2").ToString(),
                                    If(cartTable.Columns.Contains("address_line2") AndAlso Not IsDBNull(row("address_line2")), row("address_line2").ToString(), "")),
                .City = If(cartTable.Columns.Contains("location") AndAlso Not IsDBNull(row("location")), row("location").ToString(),
                                    If(cartTable.Columns.Contains("city") AndAlso Not IsDBNull(row("city")), row("city").ToString(), "")),
                .State = If(cartTable.Columns.Contains("state") AndAlso Not IsDBNull(row("state")), row("state").ToString(), ""),
                .Pincode = If(cartTable.Columns.Contains("pin") AndAlso Not IsDBNull(row("pin")), row("pin").ToString(),
                                    If(cartTable.Columns.Contains("pincode") AndAlso Not IsDBNull(row("pincode")), row("pincode").ToString(), ""))
            }

            ' A success always carries both models and the fixed message OK.
            Return Tuple.Create(Of Boolean, String, SchemeClientCartModel, SchemeClientBasicModel)(True, "OK", cartModel, basicModel)
        Catch ex As Exception
            Return Tuple.Create(Of Boolean, String, SchemeClientCartModel, SchemeClientBasicModel)(False, ex.Message, Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Saves a batch of collected scheme payments via stored procedure.
    ''' </summary>
    Public Shared Function SaveCollectionBatch(items As IEnumerable(Of SchemeCollectionItemModel),
                                               defaultPaymentMode As String,
                                               branch As String,
                                               location As String,
                                               collectedBy As String) As Tuple(Of Boolean, Integer, Decimal, String)
        ' A null or empty sequence is rejected before any database call, with a zero count and
        ' amount. The items sequence is enumerated here, again in the loop, and possibly again by
        ' Count and Sum below, so it must yield the same elements on each pass.
        If items Is Nothing OrElse Not items.Any() Then
            Return Tuple.Create(False, 0, 0.0D, "No items in collection batch.")
        End If

        Try
            ' Each item is projected into an anonymous object holding only the fields the batch
            ' action receives. An item with an empty payment mode takes defaultPaymentMode, and
            ' one with empty remarks takes the text Batch Collection, so a non-empty per-item
            ' value always wins over the batch default.
            Dim itemsList As New List(Of Object)
            For Each item In items
                itemsList.Add(New With {
                    .SchNo = item.SchNo,
                    .EgCode = item.EgCode,
                    .CustomerName = item.CustomerName,
                    .NextInstallmentNo = item.NextInstallmentNo,
                    .EmiAmount = item.EmiAmount,
                    .PaymentMode = If(String.IsNullOrEmpty(item.PaymentMode), defaultPaymentMode, item.PaymentMode),
                    .AgCode = item.AgCode,
                    .AgentName = item.AgentName,
                    .Remarks = If(String.IsNullOrEmpty(item.Remarks), "Batch Collection", item.Remarks)
                })
            Next

            ' The projected list travels as a single items entry next to the batch-wide values.
            ' The default payment mode is therefore present twice: already applied per item, and
            ' once for the batch.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"branch", branch},
                {"location", location},
                {"collected_by", collectedBy},
                {"default_payment_mode", defaultPaymentMode},
                {"items", itemsList}
            }

            Dim resultTable = DBHelper.ExecuteSchemes("SAVE_COLLECTION_BATCH", parameters)
            If resultTable IsNot Nothing AndAlso resultTable.Rows.Count > 0 Then
                Dim row = resultTable.Rows(0)
                ' A missing Status column counts as success. Any text other than exactly SUCCESS
                ' sends back the Message column with a zero count and amount, or the text "Error
                ' saving batch." when that column is absent.
                Dim status = If(resultTable.Columns.Contains("Status"), row("Status").ToString(), "SUCCESS")

                If status = "SUCCESS" Then
                    ' When the result omits saved_count or total_amount, the values are rebuilt
                    ' from the input. For example, three items of 500, 1000 and 500 with neither
                    ' column give a count of 3 and a total of 2000. These fallbacks describe what
                    ' was sent, not what the database reported.
                    Dim savedCount = If(resultTable.Columns.Contains("saved_count"), Convert.ToInt32(row("saved_count")), items.Count())
                    Dim totalAmount = If(resultTable.Columns.Contains("total_amount"), Convert.ToDecimal(row("total_amount")), items.Sum(Function(x) x.EmiAmount))
                    Return Tuple.Create(True, savedCount, totalAmount, "Batch saved successfully.")
                Else
                    Dim msg = If(resultTable.Columns.Contains("Message"), row("Message").ToString(), "Error saving batch.")
                    Return Tuple.Create(False, 0, 0.0D, msg)
                End If
            End If
            ' A null or empty result table is a failure here, the same as in QuickJoinCustomer.
            Return Tuple.Create(False, 0, 0.0D, "No response from stored procedure.")
        Catch ex As Exception
            Return Tuple.Create(False, 0, 0.0D, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Gets the list of agents for agent collection
    ''' </summary>
    Public Shared Function GetAgents(keyword As String) As List(Of SchemeAgentModel)
        ' The list is created before the Try and returned on every path, so callers always receive
        ' a list. A null keyword is sent as an empty string after trimming.
        Dim list As New List(Of SchemeAgentModel)()
        Try
            Dim dt = DBHelper.ExecuteSchemes("GET_AGENTS", New With {.keyword = If(keyword, "").Trim()})
            If dt IsNot Nothing Then
                ' A row that fails conversion, such as one with a null agent_id, ends the loop.
                ' The agents read before it are still returned after an error message.
                For Each row As DataRow In dt.Rows
                    ' agent_id must be a non-null number, and agcode, agent_name and mobile_number
                    ' must exist. The columns checked with IsDBNull must also exist but may be
                    ' null, giving empty text, a commission of 0, or the status Active.
                    Dim agent As New SchemeAgentModel With {
                        .AgentId = Convert.ToInt32(row("agent_id")),
                        .AgCode = row("agcode").ToString(),
                        .AgentName = row("agent_name").ToString(),
                        .MobileNumber = row("mobile_number").ToString(),
                        .AlternateMobile = If(IsDBNull(row("alternate_mobile")), "", row("alternate_mobile").ToString()),
                        .Email = If(IsDBNull(row("email")), "", row("email").ToString()),
                        .Address = If(IsDBNull(row("address")), "", row("address").ToString()),
                        .CommissionPct = If(IsDBNull(row("commission_pct")), 0.0D, Convert.ToDecimal(row("commission_pct"))),
                        .Status = If(IsDBNull(row("status")), "Active", row("status").ToString()),
                        .Branch = If(IsDBNull(row("branch")), "", row("branch").ToString())
                    }
                    ' The columns from here on are optional. Each property is set only when its
                    ' column is present and non-null; otherwise it keeps the value the new model
                    ' was constructed with. The pin column fills Pincode.
                    If dt.Columns.Contains("address1") AndAlso Not IsDBNull(row("address1")) Then agent.Address1 = row("address1").ToString()
                    If dt.Columns.Contains("address2") AndAlso Not IsDBNull(row("address2")) Then agent.Address2 = row("address2").ToString()
                    If dt.Columns.Contains("address3") AndAlso Not IsDBNull(row("address3")) Then agent.Address3 = row("address3").ToString()
                    If dt.Columns.Contains("pin") AndAlso Not IsDBNull(row("pin")) Then agent.Pincode = row("pin").ToString()
                    If dt.Columns.Contains("post") AndAlso Not IsDBNull(row("post")) Then agent.Post = row("post").ToString()
                    If dt.Columns.Contains("district") AndAlso Not IsDBNull(row("district")) Then agent.District = row("district").ToString()
                    If dt.Columns.Contains("state") AndAlso Not IsDBNull(row("state")) Then agent.State = row("state").ToString()
                    ' dTemp is shared by both dates. A value is assigned only when TryParse
                    ' succeeds, so unparsable text leaves Dob or Doj unset instead of failing the
                    ' row. Parsing goes through the value's text form, so it follows the current
                    ' culture's date format.
                    Dim dTemp As DateTime
                    If dt.Columns.Contains("dob") AndAlso Not IsDBNull(row("dob")) AndAlso DateTime.TryParse(row("dob").ToString(), dTemp) Then agent.Dob = dTemp
                    If dt.Columns.Contains("doj") AndAlso Not IsDBNull(row("doj")) AndAlso DateTime.TryParse(row("doj").ToString(), dTemp) Then agent.Doj = dTemp
                    If dt.Columns.Contains("photo_base64") AndAlso Not IsDBNull(row("photo_base64")) Then agent.PhotoBase64 = row("photo_base64").ToString()
                    If dt.Columns.Contains("photo_path") AndAlso Not IsDBNull(row("photo_path")) Then agent.PhotoPath = row("photo_path").ToString()
                    list.Add(agent)
                Next
            End If
        Catch ex As Exception
            ' Report the error
            MsgBox("Error loading agents: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Saves an Agent
    ''' </summary>
    Public Shared Function SaveAgent(agent As SchemeAgentModel, isNew As Boolean) As Tuple(Of Boolean, String)
        ' A null agent is rejected before any call. When isNew is True, the agent_id sent is 0
        ' whatever AgentId holds; otherwise the existing id is sent. The isNew flag itself is not
        ' sent, so new and existing agents differ in the request only by that id.
        If agent Is Nothing Then Return Tuple.Create(False, "Agent data is missing.")
        Try
            ' Every text field has null replaced by an empty string and is trimmed, with three
            ' exceptions. The photo fields are sent untrimmed, and status and branch take Active
            ' and an empty string when null. Dates go out as yyyy-MM-dd text, or as an empty
            ' string when unset, so the time of day is never sent.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"agent_id", If(isNew, 0, agent.AgentId)},
                {"agcode", If(agent.AgCode, "").Trim()},
                {"agent_name", If(agent.AgentName, "").Trim()},
                {"mobile_number", If(agent.MobileNumber, "").Trim()},
                {"alternate_mobile", If(agent.AlternateMobile, "").Trim()},
                {"email", If(agent.Email, "").Trim()},
                {"address", If(agent.Address, "").Trim()},
                {"address1", If(agent.Address1, "").Trim()},
                {"address2", If(agent.Address2, "").Trim()},
                {"address3", If(agent.Address3, "").Trim()},
                {"pin", If(agent.Pincode, "").Trim()},
                {"post", If(agent.Post, "").Trim()},
                {"district", If(agent.District, "").Trim()},
                {"state", If(agent.State, "").Trim()},
                {"dob", If(agent.Dob.HasValue, agent.Dob.Value.ToString("yyyy-MM-dd"), "")},
                {"doj", If(agent.Doj.HasValue, agent.Doj.Value.ToString("yyyy-MM-dd"), "")},
                {"photo_base64", If(agent.PhotoBase64, "")},
                {"photo_path", If(agent.PhotoPath, "")},
                {"commission_pct", agent.CommissionPct},
                {"status", If(agent.Status, "Active")},
                {"branch", If(agent.Branch, "")}
            }
            Dim dt = DBHelper.ExecuteSchemes("SAVE_AGENT", parameters)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row = dt.Rows(0)
                ' The outcome is true only for a missing Status column or the exact text SUCCESS.
                ' The Message column, or a default text when that column is absent, is returned
                ' either way.
                Dim status = If(dt.Columns.Contains("Status"), row("Status").ToString(), "SUCCESS")
                Dim msg = If(dt.Columns.Contains("Message"), row("Message").ToString(), "Agent saved successfully.")
                Return Tuple.Create(status = "SUCCESS", msg)
            End If
            ' A null or empty result table is treated as a successful save.
            Return Tuple.Create(True, "Agent saved successfully.")
        Catch ex As Exception
            Return Tuple.Create(False, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Gets the customers who purchased schemes from this agent
    ''' </summary>
    Public Shared Function GetAgentCustomers(agcode As String) As List(Of SchemeClientCartModel)
        ' A blank agent code returns the empty list without a database call, which is the same
        ' result as an agent with no customers.
        Dim list As New List(Of SchemeClientCartModel)()
        If String.IsNullOrWhiteSpace(agcode) Then Return list

        Try
            Dim dt = DBHelper.ExecuteSchemes("GET_AGENT_CUSTOMERS", New With {.agcode = agcode.Trim()})
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' cart_id, monthly_emi, total_installments, paid_installments,
                    ' total_paid_amount and join_date must be non-null, or Convert throws; that
                    ' ends the loop and shows the dialog, keeping the carts read so far. Gold
                    ' weight prefers gold_weight_accumulated, then gold_weight, then 0.
                    ' maturity_date falls back to DateTime.MinValue when absent or null.
                    Dim cart As New SchemeClientCartModel With {
                        .CartId = Convert.ToInt32(row("cart_id")),
                        .SchNo = row("schno").ToString(),
                        .ChitNo = If(IsDBNull(row("chitno")), "", row("chitno").ToString()),
                        .EgCode = row("egcode").ToString(),
                        .CustomerName = row("customer_name").ToString(),
                        .MobileNumber = row("mobile_number").ToString(),
                        .SchemeName = row("scheme_name").ToString(),
                        .MonthlyEmi = Convert.ToDecimal(row("monthly_emi")),
                        .TotalInstallments = Convert.ToInt32(row("total_installments")),
                        .PaidInstallments = Convert.ToInt32(row("paid_installments")),
                        .TotalPaidAmount = Convert.ToDecimal(row("total_paid_amount")),
                        .GoldWeightAccumulated = If(dt.Columns.Contains("gold_weight_accumulated") AndAlso Not IsDBNull(row("gold_weight_accumulated")), Convert.ToDecimal(row("gold_weight_accumulated")),
                                                     If(dt.Columns.Contains("gold_weight") AndAlso Not IsDBNull(row("gold_weight")), Convert.ToDecimal(row("gold_weight")), 0D)),
                        .AgCode = If(IsDBNull(row("agcode")), "", row("agcode").ToString()),
                        .AgentName = If(IsDBNull(row("agent_name")), "", row("agent_name").ToString()),
                        .Status = row("status").ToString(),
                        .JoinDate = Convert.ToDateTime(row("join_date")),
                        .MaturityDate = If(dt.Columns.Contains("maturity_date") AndAlso Not IsDBNull(row("maturity_date")), Convert.ToDateTime(row("maturity_date")), DateTime.MinValue)
                    }
                    list.Add(cart)
                Next
            End If
        Catch ex As Exception
            MsgBox("Error loading agent customers: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Searches customers (clients) for customer maintenance dashboard
    ''' </summary>
    Public Shared Function SearchCustomers(keyword As String) As List(Of SchemeClientBasicModel)
        ' Failures here show no dialog. The empty Catch returns whatever customers were mapped
        ' before the error, so an unreachable database and a search with no matches both give an
        ' empty list.
        Dim list As New List(Of SchemeClientBasicModel)()
        Try
            Dim dt = DBHelper.ExecuteSchemes("SEARCH_CUSTOMERS", New With {.keyword = If(keyword, "").Trim()})
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' Required and optional columns follow the same rules and the same fallback
                    ' order as LookupCustomerByMobile.
                    Dim cust As New SchemeClientBasicModel With {
                        .ClientId = Convert.ToInt32(row("client_id")),
                        .EgCode = row("egcode").ToString(),
                        .CustomerName = row("customer_name").ToString(),
                        .MobileNumber = row("mobile_number").ToString(),
                        .AlternateMobile = If(IsDBNull(row("alternate_mobile")), "", row("alternate_mobile").ToString()),
                        .Email = If(IsDBNull(row("email")), "", row("email").ToString()),
                        .PanNumber = If(IsDBNull(row("pan_number")), "", row("pan_number").ToString()),
                        .AadhaarNumber = If(IsDBNull(row("aadhaar_number")), "", row("aadhaar_number").ToString()),
                        .AddressLine1 = If(dt.Columns.Contains("address1") AndAlso Not IsDBNull(row("address1")), row("address1").ToString(),
                                           If(dt.Columns.Contains("address_line1") AndAlso Not IsDBNull(row("address_line1")), row("address_line1").ToString(), "")),
                        .AddressLine2 = If(dt.Columns.Contains("address2") AndAlso Not IsDBNull(row("address2")), row("address2").ToString(),
                                           If(dt.Columns.Contains("address_line2") AndAlso Not IsDBNull(row("address_line2")), row("address_line2").ToString(), "")),
                        .Address3 = If(dt.Columns.Contains("address3") AndAlso Not IsDBNull(row("address3")), row("address3").ToString(), ""),
                        .Post = If(dt.Columns.Contains("post") AndAlso Not IsDBNull(row("post")), row("post").ToString(), ""),
                        .District = If(dt.Columns.Contains("district") AndAlso Not IsDBNull(row("district")), row("district").ToString(), ""),
                        .City = If(dt.Columns.Contains("location") AndAlso Not IsDBNull(row("location")), row("location").ToString(),
                                   If(dt.Columns.Contains("city") AndAlso Not IsDBNull(row("city")), row("city").ToString(), "")),
                        .State = If(dt.Columns.Contains("state") AndAlso Not IsDBNull(row("state")), row("state").ToString(), ""),
                        .Pincode = If(dt.Columns.Contains("pin") AndAlso Not IsDBNull(row("pin")), row("pin").ToString(),
                                      If(dt.Columns.Contains("pincode") AndAlso Not IsDBNull(row("pincode")), row("pincode").ToString(), ""))
                    }
                    ' Unlike the address columns, dob is not checked with Contains, so its absence
                    ' throws on the first row and the silent Catch leaves an empty list. A null
                    ' dob gives an unset nullable date. The explicit New DateTime? is needed
                    ' because If with Nothing and a plain DateTime would infer DateTime and
                    ' produce DateTime.MinValue instead of Nothing.
                    cust.Dob = If(IsDBNull(row("dob")), Nothing, New DateTime?(Convert.ToDateTime(row("dob"))))
                    list.Add(cust)
                Next
            End If
        Catch ex As Exception
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Updates customer profile details
    ''' </summary>
    Public Shared Function UpdateCustomerProfile(customer As SchemeClientBasicModel) As Boolean
        ' A null customer or an empty EgCode returns False without a call. EgCode is the only
        ' value required before sending.
        If customer Is Nothing OrElse String.IsNullOrEmpty(customer.EgCode) Then Return False
        Try
            ' Values are sent as the model holds them, without trimming or null replacement. The
            ' address1 and address_line1 pairs, the address2 and address_line2 pairs, and pin and
            ' pincode are each sent from their own model property. The readers in this class set
            ' AddressLine1, AddressLine2 and Pincode, never Address1, Address2 or Pin.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"egcode", customer.EgCode},
                {"customer_name", customer.CustomerName},
                {"mobile_number", customer.MobileNumber},
                {"alternate_mobile", customer.AlternateMobile},
                {"email", customer.Email},
                {"pan_number", customer.PanNumber},
                {"aadhaar_number", customer.AadhaarNumber},
                {"address1", customer.Address1},
                {"address2", customer.Address2},
                {"address3", customer.Address3},
                {"post", customer.Post},
                {"district", customer.District},
                {"city", customer.City},
                {"state", customer.State},
                {"pin", customer.Pin},
                {"pincode", customer.Pincode},
                {"address_line1", customer.AddressLine1},
                {"address_line2", customer.AddressLine2},
                {"dob", If(customer.Dob.HasValue, customer.Dob.Value.ToString("yyyy-MM-dd"), "")}
            }
            Dim dt = DBHelper.ExecuteSchemes("UPDATE_CUSTOMER_PROFILE", parameters)
            ' Success means the action returned at least one row. A null or empty table counts as
            ' failure, and an exception also returns False without a message.
            Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches schemes in cart with the filters provided
    ''' </summary>
    Public Shared Function SearchSchemes(keyword As String, branch As String, schemeName As String, status As String) As List(Of SchemeClientCartModel)
        ' Only the keyword is trimmed. Branch, scheme name and status are sent as given, with null
        ' replaced by an empty string, so a filter value with stray spaces reaches the search
        ' unchanged.
        Dim list As New List(Of SchemeClientCartModel)()
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"keyword", If(keyword, "").Trim()},
                {"branch", If(branch, "")},
                {"scheme_name", If(schemeName, "")},
                {"status", If(status, "")}
            }
            Dim dt = DBHelper.ExecuteSchemes("SEARCH_SCHEMES", parameters)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' Besides the columns GetAgentCustomers requires, nominee_name,
                    ' nominee_relation, nominee_mobile, branch and location must exist here,
                    ' though each may be null and becomes empty text. A failing row ends the loop,
                    ' and the dialog is shown with the rows read before it kept.
                    Dim card As New SchemeClientCartModel With {
                        .CartId = Convert.ToInt32(row("cart_id")),
                        .SchNo = row("schno").ToString(),
                        .ChitNo = If(IsDBNull(row("chitno")), "", row("chitno").ToString()),
                        .EgCode = row("egcode").ToString(),
                        .CustomerName = row("customer_name").ToString(),
                        .MobileNumber = row("mobile_number").ToString(),
                        .SchemeName = row("scheme_name").ToString(),
                        .MonthlyEmi = Convert.ToDecimal(row("monthly_emi")),
                        .TotalInstallments = Convert.ToInt32(row("total_installments")),
                        .PaidInstallments = Convert.ToInt32(row("paid_installments")),
                        .TotalPaidAmount = Convert.ToDecimal(row("total_paid_amount")),
                        .GoldWeightAccumulated = If(dt.Columns.Contains("gold_weight_accumulated") AndAlso Not IsDBNull(row("gold_weight_accumulated")), Convert.ToDecimal(row("gold_weight_accumulated")),
                                                     If(dt.Columns.Contains("gold_weight") AndAlso Not IsDBNull(row("gold_weight")), Convert.ToDecimal(row("gold_weight")), 0D)),
                        .AgCode = If(IsDBNull(row("agcode")), "", row("agcode").ToString()),
                        .AgentName = If(IsDBNull(row("agent_name")), "", row("agent_name").ToString()),
                        .NomineeName = If(IsDBNull(row("nominee_name")), "", row("nominee_name").ToString()),
                        .NomineeRelation = If(IsDBNull(row("nominee_relation")), "", row("nominee_relation").ToString()),
                        .NomineeMobile = If(IsDBNull(row("nominee_mobile")), "", row("nominee_mobile").ToString()),
                        .Status = row("status").ToString(),
                        .Branch = If(IsDBNull(row("branch")), "", row("branch").ToString()),
                        .Location = If(IsDBNull(row("location")), "", row("location").ToString()),
                        .JoinDate = Convert.ToDateTime(row("join_date")),
                        .MaturityDate = If(dt.Columns.Contains("maturity_date") AndAlso Not IsDBNull(row("maturity_date")), Convert.ToDateTime(row("maturity_date")), DateTime.MinValue)
                    }
                    list.Add(card)
                Next
            End If
        Catch ex As Exception
            MsgBox("Error searching schemes: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Gets full scheme account details with client info and installment history
    ''' </summary>
    Public Shared Function GetSchemeDetails(schno As String) As Tuple(Of SchemeClientCartModel, SchemeClientBasicModel, List(Of SchemePaymentModel))
        ' The three results start as Nothing, Nothing and an empty list. Every return path
        ' therefore gives a non-null payments list, while card or customer stays Nothing when its
        ' table is missing, empty or fails to map.
        Dim card As SchemeClientCartModel = Nothing
        Dim customer As SchemeClientBasicModel = Nothing
        Dim payments As New List(Of SchemePaymentModel)()

        ' A blank account number returns the initial values immediately, without a database call.
        If String.IsNullOrWhiteSpace(schno) Then Return Tuple.Create(card, customer, payments)

        Try
            ' The DataSet form is used because this action's result is read as up to three tables,
            ' by position: cart, then client, then payments.
            Dim dsResult = DBHelper.ExecuteSchemesDataSet("GET_SCHEME_DETAILS", New With {.schno = schno.Trim()})

            If dsResult IsNot Nothing AndAlso dsResult.Tables.Count > 0 Then
                ' Table 0: cart
                Try
                    ' Each table is mapped in its own Try, so one bad table does not stop the
                    ' others. Failures in the cart and client sections are ignored silently and
                    ' leave their model as Nothing. Every cart column is checked for presence and
                    ' null, with defaults such as 11 installments, status Active, and today as the
                    ' join date. The account number falls back to the trimmed argument. A present
                    ' but unconvertible value still throws.
                    If dsResult.Tables(0).Rows.Count > 0 Then
                        Dim rowC = dsResult.Tables(0).Rows(0)
                        card = New SchemeClientCartModel With {
                            .CartId = If(rowC.Table.Columns.Contains("cart_id") AndAlso Not IsDBNull(rowC("cart_id")), Convert.ToInt32(rowC("cart_id")), 0),
                            .SchNo = If(rowC.Table.Columns.Contains("schno") AndAlso Not IsDBNull(rowC("schno")), rowC("schno").ToString(), schno.Trim()),
                            .ChitNo = If(rowC.Table.Columns.Contains("chitno") AndAlso Not IsDBNull(rowC("chitno")), rowC("chitno").ToString(), ""),
                            .EgCode = If(rowC.Table.Columns.Contains("egcode") AndAlso Not IsDBNull(rowC("egcode")), rowC("egcode").ToString(), ""),
                            .CustomerName = If(rowC.Table.Columns.Contains("customer_name") AndAlso Not IsDBNull(rowC("customer_name")), rowC("customer_name").ToString(), ""),
                            .MobileNumber = If(rowC.Table.Columns.Contains("mobile_number") AndAlso Not IsDBNull(rowC("mobile_number")), rowC("mobile_number").ToString(), ""),
                            .SchemeName = If(rowC.Table.Columns.Contains("scheme_name") AndAlso Not IsDBNull(rowC("scheme_name")), rowC("scheme_name").ToString(), ""),
                            .MonthlyEmi = If(rowC.Table.Columns.Contains("monthly_emi") AndAlso Not IsDBNull(rowC("monthly_emi")), Convert.ToDecimal(rowC("monthly_emi")), 0D),
                            .TotalInstallments = If(rowC.Table.Columns.Contains("total_installments") AndAlso Not IsDBNull(rowC("total_installments")), Convert.ToInt32(rowC("total_installments")), 11),
                            .PaidInstallments = If(rowC.Table.Columns.Contains("paid_installments") AndAlso Not IsDBNull(rowC("paid_installments")), Convert.ToInt32(rowC("paid_installments")), 0),
                            .TotalPaidAmount = If(rowC.Table.Columns.Contains("total_paid_amount") AndAlso Not IsDBNull(rowC("total_paid_amount")), Convert.ToDecimal(rowC("total_paid_amount")), 0D),
                            .GoldWeightAccumulated = If(rowC.Table.Columns.Contains("gold_weight_accumulated") AndAlso Not IsDBNull(rowC("gold_weight_accumulated")), Convert.ToDecimal(rowC("gold_weight_accumulated")),
                                                        If(rowC.Table.Columns.Contains("gold_weight") AndAlso Not IsDBNull(rowC("gold_weight")), Convert.ToDecimal(rowC("gold_weight")), 0D)),
                            .AgCode = If(rowC.Table.Columns.Contains("agcode") AndAlso Not IsDBNull(rowC("agcode")), rowC("agcode").ToString(), ""),
                            .AgentName = If(rowC.Table.Columns.Contains("agent_name") AndAlso Not IsDBNull(rowC("agent_name")), rowC("agent_name").ToString(), ""),
                            .NomineeName = If(rowC.Table.Columns.Contains("nominee_name") AndAlso Not IsDBNull(rowC("nominee_name")), rowC("nominee_name").ToString(), ""),
                            .NomineeRelation = If(rowC.Table.Columns.Contains("nominee_relation") AndAlso Not IsDBNull(rowC("nominee_relation")), rowC("nominee_relation").ToString(), ""),
                            .NomineeMobile = If(rowC.Table.Columns.Contains("nominee_mobile") AndAlso Not IsDBNull(rowC("nominee_mobile")), rowC("nominee_mobile").ToString(), ""),
                            .Status = If(rowC.Table.Columns.Contains("status") AndAlso Not IsDBNull(rowC("status")), rowC("status").ToString(), "Active"),
                            .Branch = If(rowC.Table.Columns.Contains("branch") AndAlso Not IsDBNull(rowC("branch")), rowC("branch").ToString(), ""),
                            .Location = If(rowC.Table.Columns.Contains("location") AndAlso Not IsDBNull(rowC("location")), rowC("location").ToString(), ""),
                            .CreatedBy = If(rowC.Table.Columns.Contains("created_by") AndAlso Not IsDBNull(rowC("created_by")), rowC("created_by").ToString(), ""),
                            .JoinDate = If(rowC.Table.Columns.Contains("join_date") AndAlso Not IsDBNull(rowC("join_date")), Convert.ToDateTime(rowC("join_date")), DateTime.Today),
                            .MaturityDate = If(rowC.Table.Columns.Contains("maturity_date") AndAlso Not IsDBNull(rowC("maturity_date")), Convert.ToDateTime(rowC("maturity_date")), DateTime.MinValue)
                        }
                    End If
                Catch
                End Try

                ' Table 1: client
                Try
                    ' The client table is read only when a second table exists and has rows. Its
                    ' mapping follows the preference order of LookupCustomerByMobile but checks
                    ' every column, so no single missing column fails it.
                    If dsResult.Tables.Count > 1 AndAlso dsResult.Tables(1).Rows.Count > 0 Then
                        Dim rowCl = dsResult.Tables(1).Rows(0)
                        customer = New SchemeClientBasicModel With {
                            .ClientId = If(rowCl.Table.Columns.Contains("client_id") AndAlso Not IsDBNull(rowCl("client_id")), Convert.ToInt32(rowCl("client_id")), 0),
                            .EgCode = If(rowCl.Table.Columns.Contains("egcode") AndAlso Not IsDBNull(rowCl("egcode")), rowCl("egcode").ToString(), ""),
                            .CustomerName = If(rowCl.Table.Columns.Contains("customer_name") AndAlso Not IsDBNull(rowCl("customer_name")), rowCl("customer_name").ToString(), ""),
                            .MobileNumber = If(rowCl.Table.Columns.Contains("mobile_number") AndAlso Not IsDBNull(rowCl("mobile_number")), rowCl("mobile_number").ToString(), ""),
                            .AlternateMobile = If(rowCl.Table.Columns.Contains("alternate_mobile") AndAlso Not IsDBNull(rowCl("alternate_mobile")), rowCl("alternate_mobile").ToString(), ""),
                            .Email = If(rowCl.Table.Columns.Contains("email") AndAlso Not IsDBNull(rowCl("email")), rowCl("email").ToString(), ""),
                            .PanNumber = If(rowCl.Table.Columns.Contains("pan_number") AndAlso Not IsDBNull(rowCl("pan_number")), rowCl("pan_number").ToString(), ""),
                            .AadhaarNumber = If(rowCl.Table.Columns.Contains("aadhaar_number") AndAlso Not IsDBNull(rowCl("aadhaar_number")), rowCl("aadhaar_number").ToString(), ""),
                            .AddressLine1 = If(rowCl.Table.Columns.Contains("address1") AndAlso Not IsDBNull(rowCl("address1")), rowCl("address1").ToString(),
                                               If(rowCl.Table.Columns.Contains("address_line1") AndAlso Not IsDBNull(rowCl("address_line1")), rowCl("address_line1").ToString(), "")),
                            .AddressLine2 = If(rowCl.Table.Columns.Contains("address2") AndAlso Not IsDBNull(rowCl("address2")), rowCl("address2").ToString(),
                                               If(rowCl.Table.Columns.Contains("address_line2") AndAlso Not IsDBNull(rowCl("address_line2")), rowCl("address_line2").ToString(), "")),
                            .Address3 = If(rowCl.Table.Columns.Contains("address3") AndAlso Not IsDBNull(rowCl("address3")), rowCl("address3").ToString(), ""),
                            .Post = If(rowCl.Table.Columns.Contains("post") AndAlso Not IsDBNull(rowCl("post")), rowCl("post").ToString(), ""),
                            .District = If(rowCl.Table.Columns.Contains("district") AndAlso Not IsDBNull(rowCl("district")), rowCl("district").ToString(), ""),
                            .City = If(rowCl.Table.Columns.Contains("location") AndAlso Not IsDBNull(rowCl("location")), rowCl("location").ToString(),
                                       If(rowCl.Table.Columns.Contains("city") AndAlso Not IsDBNull(rowCl("city")), rowCl("city").ToString(), "")),
                            .State = If(rowCl.Table.Columns.Contains("state") AndAlso Not IsDBNull(rowCl("state")), rowCl("state").ToString(), ""),
                            .Pincode = If(rowCl.Table.Columns.Contains("pin") AndAlso Not IsDBNull(rowCl("pin")), rowCl("pin").ToString(),
                                          If(rowCl.Table.Columns.Contains("pincode") AndAlso Not IsDBNull(rowCl("pincode")), rowCl("pincode").ToString(), ""))
                        }
                    End If
                Catch
                End Try

                ' Table 2: payments
                Try
                    ' Unlike the first two sections, a payment mapping error shows a dialog.
                    ' Payments added before the failing row stay in the list that is returned.
                    If dsResult.Tables.Count > 2 Then
                        For Each rowP As DataRow In dsResult.Tables(2).Rows
                            ' A row without installment_no takes its position in the list: the
                            ' third row read, after two were added, gets 3. Amount prefers
                            ' emi_amount, then amount. Weight tries gold_weight, weight, then
                            ' grwt, each falling back to 0. A missing payment mode reads as CASH
                            ' and a missing date as today.
                            Dim pay As New SchemePaymentModel With {
                                .PaymentId = If(rowP.Table.Columns.Contains("payment_id") AndAlso Not IsDBNull(rowP("payment_id")), Convert.ToInt32(rowP("payment_id")), 0),
                                .ReceiptNo = If(rowP.Table.Columns.Contains("receipt_no") AndAlso Not IsDBNull(rowP("receipt_no")), rowP("receipt_no").ToString(), ""),
                                .SchNo = If(rowP.Table.Columns.Contains("schno") AndAlso Not IsDBNull(rowP("schno")), rowP("schno").ToString(), schno.Trim()),
                                .EgCode = If(rowP.Table.Columns.Contains("egcode") AndAlso Not IsDBNull(rowP("egcode")), rowP("egcode").ToString(), ""),
                                .CustomerName = If(rowP.Table.Columns.Contains("customer_name") AndAlso Not IsDBNull(rowP("customer_name")), rowP("customer_name").ToString(), ""),
                                .InstallmentNo = If(rowP.Table.Columns.Contains("installment_no") AndAlso Not IsDBNull(rowP("installment_no")), Convert.ToInt32(rowP("installment_no")), payments.Count + 1),
                                .EmiAmount = If(rowP.Table.Columns.Contains("emi_amount") AndAlso Not IsDBNull(rowP("emi_amount")), Convert.ToDecimal(rowP("emi_amount")),
                                                 If(rowP.Table.Columns.Contains("amount") AndAlso Not IsDBNull(rowP("amount")), Convert.ToDecimal(rowP("amount")), 0D)),
                                .GoldWeight = If(rowP.Table.Columns.Contains("gold_weight") AndAlso Not IsDBNull(rowP("gold_weight")), Convert.ToDecimal(rowP("gold_weight")),
                                                 If(rowP.Table.Columns.Contains("weight") AndAlso Not IsDBNull(rowP("weight")), Convert.ToDecimal(rowP("weight")),
                                                    If(rowP.Table.Columns.Contains("grwt") AndAlso Not IsDBNull(rowP("grwt")), Convert.ToDecimal(rowP("grwt")), 0D))),
                                .PaymentMode = If(rowP.Table.Columns.Contains("payment_mode") AndAlso Not IsDBNull(rowP("payment_mode")), rowP("payment_mode").ToString(), "CASH"),
                                .PaymentDate = If(rowP.Table.Columns.Contains("payment_date") AndAlso Not IsDBNull(rowP("payment_date")), Convert.ToDateTime(rowP("payment_date")), DateTime.Today),
                                .AgCode = If(rowP.Table.Columns.Contains("agcode") AndAlso Not IsDBNull(rowP("agcode")), rowP("agcode").ToString(), ""),
                                .AgentName = If(rowP.Table.Columns.Contains("agent_name") AndAlso Not IsDBNull(rowP("agent_name")), rowP("agent_name").ToString(), ""),
                                .Remarks = If(rowP.Table.Columns.Contains("remarks") AndAlso Not IsDBNull(rowP("remarks")), rowP("remarks").ToString(), ""),
                                .Branch = If(rowP.Table.Columns.Contains("branch") AndAlso Not IsDBNull(rowP("branch")), rowP("branch").ToString(), ""),
                                .CollectedBy = If(rowP.Table.Columns.Contains("collected_by") AndAlso Not IsDBNull(rowP("collected_by")), rowP("collected_by").ToString(), "")
                            }
                            payments.Add(pay)
                        Next
                    End If
                Catch ex As Exception
                    MsgBox("Error reading scheme payments: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
                End Try
            End If
        Catch ex As Exception
            ' An exception from the DataSet call itself lands here. On this path nothing has been
            ' assigned yet, so the caller receives Nothing, Nothing and an empty list.
            MsgBox("Error loading scheme details: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try

        Return Tuple.Create(card, customer, payments)
    End Function

    ''' <summary>
    ''' Updates nominee details for a scheme
    ''' </summary>
    Public Shared Function UpdateNomineeDetails(schno As String, nomName As String, nomRel As String, nomMob As String) As Boolean
        ' No argument is validated or trimmed; null values go into the dictionary as they are.
        ' Success is at least one returned row, and any exception gives False without a message.
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"schno", schno},
                {"nominee_name", nomName},
                {"nominee_relation", nomRel},
                {"nominee_mobile", nomMob}
            }
            Dim dt = DBHelper.ExecuteSchemes("UPDATE_NOMINEE_DETAILS", parameters)
            Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets db Payment History report with filtering
    ''' </summary>
    Public Shared Function GetPaymentHistory(fromDate As Date, toDate As Date, branch As String, agcode As String, schno As String, paymentMode As String) As List(Of SchemePaymentModel)
        ' Both dates are reduced to yyyy-MM-dd text, so any time of day in fromDate or toDate is
        ' dropped before sending. Null filters become empty strings and are otherwise sent
        ' untrimmed.
        Dim logList As New List(Of SchemePaymentModel)()
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"from_date", fromDate.ToString("yyyy-MM-dd")},
                {"to_date", toDate.ToString("yyyy-MM-dd")},
                {"branch", If(branch, "")},
                {"agcode", If(agcode, "")},
                {"schno", If(schno, "")},
                {"payment_mode", If(paymentMode, "")}
            }
            Dim dt = DBHelper.ExecuteSchemes("GET_PAYMENT_HISTORY", parameters)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' payment_id, receipt_no, schno, egcode, customer_name, payment_date, agcode,
                    ' agent_name, remarks, branch, location and collected_by must exist, and
                    ' payment_id and payment_date must be non-null. Otherwise the loop stops, the
                    ' dialog shows, and earlier rows are kept. Unlike GetSchemeDetails, emi_amount
                    ' has no amount fallback here. A missing installment number becomes the row's
                    ' one-based position in the list.
                    Dim pay As New SchemePaymentModel With {
                        .PaymentId = Convert.ToInt32(row("payment_id")),
                        .ReceiptNo = row("receipt_no").ToString(),
                        .SchNo = row("schno").ToString(),
                        .EgCode = row("egcode").ToString(),
                        .CustomerName = row("customer_name").ToString(),
                        .InstallmentNo = If(row.Table.Columns.Contains("installment_no") AndAlso Not IsDBNull(row("installment_no")), Convert.ToInt32(row("installment_no")), logList.Count + 1),
                        .EmiAmount = If(row.Table.Columns.Contains("emi_amount") AndAlso Not IsDBNull(row("emi_amount")), Convert.ToDecimal(row("emi_amount")), 0D),
                        .GoldWeight = If(row.Table.Columns.Contains("gold_weight") AndAlso Not IsDBNull(row("gold_weight")), Convert.ToDecimal(row("gold_weight")),
                                        If(row.Table.Columns.Contains("weight") AndAlso Not IsDBNull(row("weight")), Convert.ToDecimal(row("weight")),
                                           If(row.Table.Columns.Contains("grwt") AndAlso Not IsDBNull(row("grwt")), Convert.ToDecimal(row("grwt")), 0D))),
                        .PaymentMode = If(row.Table.Columns.Contains("payment_mode") AndAlso Not IsDBNull(row("payment_mode")), row("payment_mode").ToString(), "CASH"),
                        .PaymentDate = Convert.ToDateTime(row("payment_date")),
                        .AgCode = If(IsDBNull(row("agcode")), "", row("agcode").ToString()),
                        .AgentName = If(IsDBNull(row("agent_name")), "", row("agent_name").ToString()),
                        .Remarks = If(IsDBNull(row("remarks")), "", row("remarks").ToString()),
                        .Branch = If(IsDBNull(row("branch")), "", row("branch").ToString()),
                        .Location = If(IsDBNull(row("location")), "", row("location").ToString()),
                        .CollectedBy = If(IsDBNull(row("collected_by")), "", row("collected_by").ToString())
                    }
                    logList.Add(pay)
                Next
            End If
        Catch ex As Exception
            MsgBox("Error loading payment history: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try
        Return logList
    End Function

    ''' <summary>
    ''' Gets Schemes Dashboard Metrics
    ''' </summary>
    Public Shared Function GetDashboardStats(branch As String) As SchemeDashboardStatsModel
        Dim stats As New SchemeDashboardStatsModel()
        Try
            ' A null branch is sent as an empty string.
            Dim dt = DBHelper.ExecuteSchemes("GET_DASHBOARD_STATS", New With {.branch = If(branch, "")})
            ' With no row the new stats object is returned untouched. On a failure an error
            ' message is shown before the untouched object is returned.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row = dt.Rows(0)
                ' Each metric is optional and defaults to zero when its column is absent or null.
                ' The total_active_accounts column feeds TotalActiveSchemes; the other properties
                ' follow their column names.
                stats.TotalActiveSchemes = If(dt.Columns.Contains("total_active_accounts") AndAlso Not IsDBNull(row("total_active_accounts")), Convert.ToInt32(row("total_active_accounts")), 0)
                stats.MaturedSchemesCount = If(dt.Columns.Contains("matured_schemes_count") AndAlso Not IsDBNull(row("matured_schemes_count")), Convert.ToInt32(row("matured_schemes_count")), 0)
                stats.TotalCustomers = If(dt.Columns.Contains("total_customers") AndAlso Not IsDBNull(row("total_customers")), Convert.ToInt32(row("total_customers")), 0)
                stats.TotalAgents = If(dt.Columns.Contains("total_agents") AndAlso Not IsDBNull(row("total_agents")), Convert.ToInt32(row("total_agents")), 0)
                stats.TodayCollection = If(dt.Columns.Contains("today_collection") AndAlso Not IsDBNull(row("today_collection")), Convert.ToDecimal(row("today_collection")), 0.0D)
                stats.MonthCollection = If(dt.Columns.Contains("month_collection") AndAlso Not IsDBNull(row("month_collection")), Convert.ToDecimal(row("month_collection")), 0.0D)
                stats.TotalCollection = If(dt.Columns.Contains("total_collection") AndAlso Not IsDBNull(row("total_collection")), Convert.ToDecimal(row("total_collection")), 0.0D)
                stats.TodayPendingEmis = If(dt.Columns.Contains("today_pending_emis") AndAlso Not IsDBNull(row("today_pending_emis")), Convert.ToInt32(row("today_pending_emis")), 0)
            End If
        Catch ex As Exception
            MsgBox("Error loading dashboard stats: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try
        Return stats
    End Function

#Region "Scheme Definitions (scheme_set_name)"

    ''' <summary>
    ''' Gets list of all schemes from scheme_set_name table
    ''' </summary>
    Public Shared Function GetSchemeDefinitions() As List(Of SchemeDefinitionModel)
        ' The list is returned on every path, so GetActiveSchemes can rely on receiving a list
        ' rather than Nothing.
        Dim list As New List(Of SchemeDefinitionModel)()
        Try
            Dim dt = DBHelper.ExecuteSchemes("GET_SCHEME_DEFINITIONS", Nothing)
            If dt IsNot Nothing Then
                ' A row that fails to convert ends the loop. The definitions read before it are
                ' returned after an error message is shown.
                For Each row As DataRow In dt.Rows
                    ' Every column is checked for presence and null before conversion, so a
                    ' missing column gives its default: emidate 10, exdays 5, duration 11, emi_min
                    ' 500, emi_var 100, emi_max 100000, fine 0. A present but non-numeric value
                    ' still throws. bra_mode defaults to YES, which makes such a definition active
                    ' in GetActiveSchemes. fixemi is preferred over Fix_emi, and Max_Insts over
                    ' max_insts; SaveSchemeDefinition writes the fixed flag under both spellings.
                    Dim scheme As New SchemeDefinitionModel With {
                        .Slno = If(dt.Columns.Contains("slno") AndAlso Not IsDBNull(row("slno")), Convert.ToInt32(row("slno")), 0),
                        .Scheme = If(dt.Columns.Contains("scheme") AndAlso Not IsDBNull(row("scheme")), row("scheme").ToString(), ""),
                        .Agent = If(dt.Columns.Contains("agent") AndAlso Not IsDBNull(row("agent")), row("agent").ToString(), "NO"),
                        .Prefix = If(dt.Columns.Contains("prefix") AndAlso Not IsDBNull(row("prefix")), row("prefix").ToString(), ""),
                        .Emidate = If(dt.Columns.Contains("emidate") AndAlso Not IsDBNull(row("emidate")), Convert.ToInt32(row("emidate")), 10),
                        .Exdays = If(dt.Columns.Contains("exdays") AndAlso Not IsDBNull(row("exdays")), Convert.ToInt32(row("exdays")), 5),
                        .Duration = If(dt.Columns.Contains("duration") AndAlso Not IsDBNull(row("duration")), Convert.ToInt32(row("duration")), 11),
                        .EmiMin = If(dt.Columns.Contains("emi_min") AndAlso Not IsDBNull(row("emi_min")), Convert.ToDecimal(row("emi_min")), 500),
                        .EmiVar = If(dt.Columns.Contains("emi_var") AndAlso Not IsDBNull(row("emi_var")), Convert.ToDecimal(row("emi_var")), 100),
                        .EmiMax = If(dt.Columns.Contains("emi_max") AndAlso Not IsDBNull(row("emi_max")), Convert.ToDecimal(row("emi_max")), 100000),
                        .Fine = If(dt.Columns.Contains("fine") AndAlso Not IsDBNull(row("fine")), Convert.ToDecimal(row("fine")), 0D),
                        .FineMode = If(dt.Columns.Contains("fine_mode") AndAlso Not IsDBNull(row("fine_mode")), row("fine_mode").ToString(), "PER"),
                        .BraMode = If(dt.Columns.Contains("bra_mode") AndAlso Not IsDBNull(row("bra_mode")), row("bra_mode").ToString(), "YES"),
                        .BraAct = If(dt.Columns.Contains("bra_act") AndAlso Not IsDBNull(row("bra_act")), row("bra_act").ToString(), "NO"),
                        .CntAct = If(dt.Columns.Contains("cnt_act") AndAlso Not IsDBNull(row("cnt_act")), row("cnt_act").ToString(), "NO"),
                        .Fixemi = If(dt.Columns.Contains("fixemi") AndAlso Not IsDBNull(row("fixemi")), row("fixemi").ToString(),
                                    If(dt.Columns.Contains("Fix_emi") AndAlso Not IsDBNull(row("Fix_emi")), row("Fix_emi").ToString(), "YES")),
                        .MaxInsts = If(dt.Columns.Contains("Max_Insts") AndAlso Not IsDBNull(row("Max_Insts")), Convert.ToInt32(row("Max_Insts")),
                                       If(dt.Columns.Contains("max_insts") AndAlso Not IsDBNull(row("max_insts")), Convert.ToInt32(row("max_insts")), 0)),
                        .MaxMntlyInsts = If(dt.Columns.Contains("max_mntly_insts") AndAlso Not IsDBNull(row("max_mntly_insts")), Convert.ToInt32(row("max_mntly_insts")), 0),
                        .Womode = If(dt.Columns.Contains("womode") AndAlso Not IsDBNull(row("womode")), row("womode").ToString(), "NO"),
                        .BraScr = If(dt.Columns.Contains("bra_scr") AndAlso Not IsDBNull(row("bra_scr")), Convert.ToInt32(row("bra_scr")), 0),
                        .BraFro = If(dt.Columns.Contains("bra_fro") AndAlso Not IsDBNull(row("bra_fro")), Convert.ToInt32(row("bra_fro")), 0),
                        .State = If(dt.Columns.Contains("state") AndAlso Not IsDBNull(row("state")), row("state").ToString(), "KERALA")
                    }
                    list.Add(scheme)
                Next
            End If
        Catch ex As Exception
            MsgBox("Error loading scheme definitions: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Saves (Insert or Update) a Scheme Definition
    ''' </summary>
    Public Shared Function SaveSchemeDefinition(model As SchemeDefinitionModel) As Tuple(Of Boolean, String)
        ' A null model or a blank name is rejected before any call. The name is later trimmed and
        ' upper-cased, so " gold plan " and "GOLD PLAN" are sent identically.
        If model Is Nothing OrElse String.IsNullOrWhiteSpace(model.Scheme) Then
            Return Tuple.Create(False, "Scheme Name is required.")
        End If

        Try
            ' Boolean model properties become YES or NO text, and the fixed-EMI flag goes out
            ' under both the fixemi and Fix_emi keys with the same value. Prefix, fine mode and
            ' state are trimmed and upper-cased, with defaults of empty, PER and KERALA. bra_act
            ' is sent as held, with only a null replaced by NO. Slno is the only identity sent and
            ' is passed as given.
            Dim parameters As New Dictionary(Of String, Object) From {
                {"slno", model.Slno},
                {"scheme", model.Scheme.Trim().ToUpper()},
                {"agent", If(model.IsAgentAllowed, "YES", "NO")},
                {"prefix", If(model.Prefix, "").Trim().ToUpper()},
                {"emidate", model.Emidate},
                {"exdays", model.Exdays},
                {"duration", model.Duration},
                {"emi_min", model.EmiMin},
                {"emi_var", model.EmiVar},
                {"emi_max", model.EmiMax},
                {"fine", model.Fine},
                {"fine_mode", If(model.FineMode, "PER").Trim().ToUpper()},
                {"bra_mode", If(model.IsBranchActive, "YES", "NO")},
                {"bra_act", If(model.BraAct, "NO")},
                {"cnt_act", If(model.IsCounterActive, "YES", "NO")},
                {"fixemi", If(model.IsFixedEmi, "YES", "NO")},
                {"Fix_emi", If(model.IsFixedEmi, "YES", "NO")},
                {"Max_Insts", model.MaxInsts},
                {"max_mntly_insts", model.MaxMntlyInsts},
                {"womode", If(model.IsWeightMode, "YES", "NO")},
                {"bra_scr", model.BraScr},
                {"bra_fro", model.BraFro},
                {"state", If(model.State, "KERALA").Trim().ToUpper()}
            }

            Dim dt = DBHelper.ExecuteSchemes("SAVE_SCHEME_DEFINITION", parameters)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row = dt.Rows(0)
                ' Only a missing Status column or the exact text SUCCESS counts as success. A null
                ' or empty result also counts as a successful save.
                Dim status = If(dt.Columns.Contains("Status"), row("Status").ToString(), "SUCCESS")
                Dim msg = If(dt.Columns.Contains("Message"), row("Message").ToString(), "Saved successfully")
                Return Tuple.Create(status = "SUCCESS", msg)
            End If
            Return Tuple.Create(True, "Saved successfully")
        Catch ex As Exception
            Return Tuple.Create(False, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a Scheme Definition
    ''' </summary>
    Public Shared Function DeleteSchemeDefinition(slno As Integer, schemeName As String) As Tuple(Of Boolean, String)
        ' The action's returned table is ignored, so success here means only that no exception
        ' occurred, even when nothing matched slno. A null name is sent as an empty string after
        ' trimming.
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"slno", slno},
                {"scheme", If(schemeName, "").Trim()}
            }
            DBHelper.ExecuteSchemes("DELETE_SCHEME_DEFINITION", parameters)
            Return Tuple.Create(True, "Deleted successfully")
        Catch ex As Exception
            Return Tuple.Create(False, ex.Message)
        End Try
    End Function

#End Region

#Region "Branch Scheme Codes (branch_scheme_code)"

    ''' <summary>
    ''' Gets list of auto-increment ranges for branch scheme account creations.
    ''' </summary>
    Public Shared Function GetBranchSchemeCodes() As List(Of BranchSchemeCodeModel)
        ' All columns are optional, with zero or empty defaults. The number fields are read as
        ' Long, so range bounds beyond the Integer range are kept intact.
        Dim list As New List(Of BranchSchemeCodeModel)()
        Try
            Dim dt = DBHelper.ExecuteSchemes("GET_BRANCH_SCHEME_CODES", Nothing)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    Dim code As New BranchSchemeCodeModel With {
                        .Slno = If(dt.Columns.Contains("slno") AndAlso Not IsDBNull(row("slno")), Convert.ToInt32(row("slno")), 0),
                        .Branch = If(dt.Columns.Contains("branch") AndAlso Not IsDBNull(row("branch")), row("branch").ToString(), ""),
                        .Prefix = If(dt.Columns.Contains("prefix") AndAlso Not IsDBNull(row("prefix")), row("prefix").ToString(), ""),
                        .Stno = If(dt.Columns.Contains("stno") AndAlso Not IsDBNull(row("stno")), Convert.ToInt64(row("stno")), 0L),
                        .Edno = If(dt.Columns.Contains("edno") AndAlso Not IsDBNull(row("edno")), Convert.ToInt64(row("edno")), 0L),
                        .CurrentNo = If(dt.Columns.Contains("current_no") AndAlso Not IsDBNull(row("current_no")), Convert.ToInt64(row("current_no")), 0L),
                        .RemainingCount = If(dt.Columns.Contains("remaining_count") AndAlso Not IsDBNull(row("remaining_count")), Convert.ToInt64(row("remaining_count")), 0L)
                    }
                    list.Add(code)
                Next
            End If
        Catch ex As Exception
            MsgBox("Error loading branch scheme codes: " & ex.Message, MsgBoxStyle.Critical, "Scheme Data Error")
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Saves (Insert or Update) a Branch Scheme Code range.
    ''' </summary>
    Public Shared Function SaveBranchSchemeCode(model As BranchSchemeCodeModel) As Tuple(Of Boolean, String)
        ' A null model or a blank branch is rejected before any call. The branch is trimmed and
        ' upper-cased, and so is the prefix, with null treated as empty. The start, end and
        ' current numbers are sent as held.
        If model Is Nothing OrElse String.IsNullOrWhiteSpace(model.Branch) Then
            Return Tuple.Create(False, "Branch name is required.")
        End If

        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"slno", model.Slno},
                {"branch", model.Branch.Trim().ToUpper()},
                {"prefix", If(model.Prefix, "").Trim().ToUpper()},
                {"stno", model.Stno},
                {"edno", model.Edno},
                {"current_no", model.CurrentNo}
            }

            Dim dt = DBHelper.ExecuteSchemes("SAVE_BRANCH_SCHEME_CODE", parameters)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row = dt.Rows(0)
                Dim status = If(dt.Columns.Contains("Status"), row("Status").ToString(), "SUCCESS")
                Dim msg = If(dt.Columns.Contains("Message"), row("Message").ToString(), "Saved successfully")
                ' Same outcome rule as SaveSchemeDefinition: a missing Status or the exact text
                ' SUCCESS is success, and a null or empty result also counts as success.
                Return Tuple.Create(status = "SUCCESS", msg)
            End If
            Return Tuple.Create(True, "Saved successfully")
        Catch ex As Exception
            Return Tuple.Create(False, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Deletes a Branch Scheme Code range.
    ''' </summary>
    Public Shared Function DeleteBranchSchemeCode(slno As Integer, branch As String) As Tuple(Of Boolean, String)
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"slno", slno},
                {"branch", If(branch, "").Trim()}
            }
            ' As with DeleteSchemeDefinition, the returned table is ignored, and success only
            ' means no exception occurred.
            DBHelper.ExecuteSchemes("DELETE_BRANCH_SCHEME_CODE", parameters)
            Return Tuple.Create(True, "Deleted successfully")
        Catch ex As Exception
            Return Tuple.Create(False, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reallocates an exhausted branch scheme code slab
    ''' using stored procedure REALLOCATE_BRANCH_SCHEME_CODE.
    ''' </summary>
    Public Shared Function ReallocateBranchSchemeCode(slno As Integer, branch As String) As Tuple(Of Boolean, String, BranchSchemeCodeModel)
        ' Returns success, a message and the refreshed range. slno and the trimmed branch, with
        ' null becoming empty, are the only inputs sent.
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"slno", slno},
                {"branch", If(branch, "").Trim()}
            }
            Dim dt = DBHelper.ExecuteSchemes("REALLOCATE_BRANCH_SCHEME_CODE", parameters)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row = dt.Rows(0)
                Dim status = If(dt.Columns.Contains("Status"), row("Status").ToString(), "SUCCESS")
                Dim msg = If(dt.Columns.Contains("Message"), row("Message").ToString(), "")
                If status = "SUCCESS" Then
                    ' Present columns are converted without a null check, so a null slno or stno
                    ' in a successful result throws and comes back as a failed result with the
                    ' conversion message. Absent columns fall back: slno and branch to the
                    ' arguments (branch untrimmed), numbers to 0, and remaining_count to 1000 when
                    ' that column is missing entirely. The Message column is not used on success;
                    ' a fixed text is returned instead.
                    Dim updated As New BranchSchemeCodeModel With {
                        .Slno = If(dt.Columns.Contains("slno"), Convert.ToInt32(row("slno")), slno),
                        .Branch = If(dt.Columns.Contains("branch"), row("branch").ToString(), branch),
                        .Prefix = If(dt.Columns.Contains("prefix"), row("prefix").ToString(), ""),
                        .Stno = If(dt.Columns.Contains("stno"), Convert.ToInt64(row("stno")), 0L),
                        .Edno = If(dt.Columns.Contains("edno"), Convert.ToInt64(row("edno")), 0L),
                        .CurrentNo = If(dt.Columns.Contains("current_no"), Convert.ToInt64(row("current_no")), 0L),
                        .RemainingCount = If(dt.Columns.Contains("remaining_count"), Convert.ToInt64(row("remaining_count")), 1000L)
                    }
                    Return Tuple.Create(True, "Branch scheme code reallocated successfully.", updated)
                Else
                    ' CType gives Nothing the model type, so the tuple matches the declared return
                    ' type instead of becoming a tuple of Object.
                    Return Tuple.Create(False, msg, CType(Nothing, BranchSchemeCodeModel))
                End If
            End If
            Return Tuple.Create(False, "No response from database.", CType(Nothing, BranchSchemeCodeModel))
        Catch ex As Exception
            Return Tuple.Create(False, ex.Message, CType(Nothing, BranchSchemeCodeModel))
        End Try
    End Function

    ''' <summary>
    ''' Generates the next unique branch scheme account code (schno or chitno) for a branch.
    ''' </summary>
    Public Shared Function GetNextBranchSchemeCode(branch As String, Optional schemeName As String = "") As Tuple(Of Boolean, String, String, Long)
        ' Returns success, the action's message, the full code and the assigned number. A null
        ' branch or scheme name is sent as an empty string after trimming, so calling without
        ' schemeName sends an empty scheme name.
        Try
            Dim parameters As New Dictionary(Of String, Object) From {
                {"branch", If(branch, "").Trim()},
                {"scheme_name", If(schemeName, "").Trim()}
            }
            Dim dt = DBHelper.ExecuteSchemes("GET_NEXT_BRANCH_CODE", parameters)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim row = dt.Rows(0)
                Dim status = If(dt.Columns.Contains("Status"), row("Status").ToString(), "SUCCESS")
                Dim msg = If(dt.Columns.Contains("Message"), row("Message").ToString(), "")
                If status = "SUCCESS" Then
                    ' A success result without full_scheme_code or assigned_no still reports True,
                    ' with an empty code or 0, so a caller that checks only the flag can receive
                    ' an empty code. assigned_no is converted without a null check, so a null
                    ' there throws and returns a failed result.
                    Dim fullCode = If(dt.Columns.Contains("full_scheme_code"), row("full_scheme_code").ToString(), "")
                    Dim assignedNo = If(dt.Columns.Contains("assigned_no"), Convert.ToInt64(row("assigned_no")), 0L)
                    Return Tuple.Create(True, msg, fullCode, assignedNo)
                Else
                    Return Tuple.Create(False, msg, "", 0L)
                End If
            End If
            ' A null or empty table is a failure here, unlike the save methods above, which treat
            ' it as success.
            Return Tuple.Create(False, "No response from server.", "", 0L)
        Catch ex As Exception
            Return Tuple.Create(False, ex.Message, "", 0L)
        End Try
    End Function

#End Region

End Class
