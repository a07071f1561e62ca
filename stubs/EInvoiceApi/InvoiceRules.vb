' Part of the e-invoice / e-way bill API stand-in (see Program.vb): the checks the API makes on a
' request before it gives an IRN or an e-way bill number. Amounts may differ from what they add up to
' by the rounding the API tolerates (1.00 a line, 1.00 per line on totals).
Imports System.Globalization
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public Module InvoiceRules

    Private ReadOnly DocNoShape As New Regex("^[A-Za-z1-9][A-Za-z0-9/-]{0,15}$")
    Private ReadOnly HsnShape As New Regex("^([0-9]{4}|[0-9]{6}|[0-9]{8})$")
    Private ReadOnly PinShape As New Regex("^[1-9][0-9]{5}$")
    Private ReadOnly VehicleShape As New Regex("^([A-Z]{2}[0-9]{1,2}[A-Z]{0,3}[0-9]{4}|TR[A-Z0-9]{6,13})$")
    Private ReadOnly GstRates As Decimal() = {0D, 0.1D, 0.25D, 1D, 1.5D, 3D, 5D, 6D, 7.5D, 12D, 18D, 28D}
    Private ReadOnly SupplyTypes As String() = {"B2B", "SEZWP", "SEZWOP", "EXPWP", "EXPWOP", "DEXP"}

    ''' <summary>
    ''' The date of a dd/MM/yyyy text; Date.MinValue when it is not one.
    ''' </summary>
    Public Function ParseDate(text As String) As Date
        Dim d As Date
        If Date.TryParseExact(text, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' A number given as a JSON number or numeric text; 0 when absent.
    ''' </summary>
    Public Function Amount(el As JsonElement, name As String) As Decimal
        Dim v As Decimal
        TryAmount(el, name, v)
        Return v
    End Function

    Private Function TryAmount(el As JsonElement, name As String, ByRef value As Decimal) As Boolean
        value = 0D
        Dim p As JsonElement
        If el.ValueKind <> JsonValueKind.Object OrElse Not el.TryGetProperty(name, p) Then Return False
        If p.ValueKind = JsonValueKind.Number Then Return p.TryGetDecimal(value)
        If p.ValueKind = JsonValueKind.String Then Return Decimal.TryParse(p.GetString(), NumberStyles.Number, CultureInfo.InvariantCulture, value)
        Return False
    End Function

    Private Function Child(el As JsonElement, name As String, ByRef value As JsonElement) As Boolean
        Return el.ValueKind = JsonValueKind.Object AndAlso el.TryGetProperty(name, value) AndAlso value.ValueKind = JsonValueKind.Object
    End Function

    Private Function StateCode(text As String) As Integer
        Dim code As Integer
        If Integer.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, code) AndAlso StandInHost.IsStateCode(code) Then Return code
        Return 0
    End Function

    ' ---------------------------------------------------------------------------------------------
    '  E-invoice (schema 1.03)
    ' ---------------------------------------------------------------------------------------------
    Public Function CheckInvoice(inv As JsonElement, headerGstin As String) As List(Of (Code As String, Message As String))
        Dim problems As New List(Of (Code As String, Message As String))
        Dim add = Sub(code As String, message As String) problems.Add((code, message))

        If StandInHost.Text(inv, "Version") = "" Then add("Version", "Version is required.")

        Dim tran, doc, seller, buyer, val As JsonElement
        If Not Child(inv, "TranDtls", tran) Then add("TranDtls", "TranDtls is required.")
        If Not Child(inv, "DocDtls", doc) Then add("DocDtls", "DocDtls is required.")
        If Not Child(inv, "SellerDtls", seller) Then add("SellerDtls", "SellerDtls is required.")
        If Not Child(inv, "BuyerDtls", buyer) Then add("BuyerDtls", "BuyerDtls is required.")
        If Not Child(inv, "ValDtls", val) Then add("ValDtls", "ValDtls is required.")
        Dim itemsEl As JsonElement
        If Not inv.TryGetProperty("ItemList", itemsEl) OrElse itemsEl.ValueKind <> JsonValueKind.Array OrElse itemsEl.GetArrayLength() = 0 Then
            add("ItemList", "ItemList must hold at least one item.")
        End If
        If problems.Count > 0 Then Return problems

        ' Transaction and document
        If StandInHost.Text(tran, "TaxSch").ToUpperInvariant() <> "GST" Then add("TaxSch", "TranDtls.TaxSch must be GST.")
        Dim supTyp = StandInHost.Text(tran, "SupTyp").ToUpperInvariant()
        If Not SupplyTypes.Contains(supTyp) Then add("SupTyp", $"TranDtls.SupTyp '{supTyp}' is not one of {String.Join(", ", SupplyTypes)}.")
        Dim igstOnIntra = StandInHost.Text(tran, "IgstOnIntra").ToUpperInvariant() = "Y"

        If Not {"INV", "CRN", "DBN"}.Contains(StandInHost.Text(doc, "Typ").ToUpperInvariant()) Then add("DocTyp", "DocDtls.Typ must be INV, CRN or DBN.")
        Dim docNo = StandInHost.Text(doc, "No")
        If Not DocNoShape.IsMatch(docNo) Then add("DocNo", $"DocDtls.No '{docNo}' must be 1 to 16 letters, digits, / or -, not starting with 0, / or -.")
        Dim docDate = ParseDate(StandInHost.Text(doc, "Dt"))
        If docDate = Date.MinValue Then
            add("DocDt", $"DocDtls.Dt '{StandInHost.Text(doc, "Dt")}' must be a date as dd/mm/yyyy.")
        ElseIf docDate > Date.Today Then
            add("DocDt", "DocDtls.Dt cannot be a future date.")
        End If

        ' Parties
        Dim sellerGstin = StandInHost.Text(seller, "Gstin").ToUpperInvariant()
        Dim problem = StandInHost.GstinProblem(sellerGstin)
        If problem <> "" Then
            add("SellerGstin", "SellerDtls: " & problem)
        ElseIf sellerGstin <> headerGstin Then
            add("SellerGstin", $"SellerDtls.Gstin {sellerGstin} is not the GSTIN of the request ({headerGstin}).")
        End If
        CheckParty("SellerDtls", seller, sellerGstin, add)

        Dim buyerGstin = StandInHost.Text(buyer, "Gstin").ToUpperInvariant()
        If buyerGstin = "URP" Then
            If Not supTyp.StartsWith("EXP") Then add("BuyerGstin", "BuyerDtls.Gstin URP (unregistered) is allowed for exports only.")
        Else
            problem = StandInHost.GstinProblem(buyerGstin)
            If problem <> "" Then
                add("BuyerGstin", "BuyerDtls: " & problem)
            ElseIf buyerGstin = sellerGstin Then
                add("BuyerGstin", "BuyerDtls.Gstin cannot be the seller's GSTIN.")
            End If
        End If
        CheckParty("BuyerDtls", buyer, buyerGstin, add)
        Dim pos = StateCode(StandInHost.Text(buyer, "Pos"))
        If pos = 0 Then add("Pos", $"BuyerDtls.Pos '{StandInHost.Text(buyer, "Pos")}' is not a state code.")
        Dim intraState = pos <> 0 AndAlso pos = StateCode(StandInHost.Text(seller, "Stcd")) AndAlso Not supTyp.StartsWith("SEZ") AndAlso Not supTyp.StartsWith("EXP")

        ' Items
        Dim sumAss, sumCgst, sumSgst, sumIgst, sumItemVal As Decimal
        Dim slNos As New HashSet(Of String)
        Dim n As Integer = 0
        For Each it In itemsEl.EnumerateArray()
            n += 1
            Dim slNo = StandInHost.Text(it, "SlNo")
            Dim tag = $"Item {If(slNo = "", n.ToString(), slNo)}"
            If slNo = "" OrElse Not slNos.Add(slNo) Then add("SlNo", $"{tag}: SlNo is missing or repeated.")
            Dim isServc = StandInHost.Text(it, "IsServc").ToUpperInvariant()
            If isServc <> "Y" AndAlso isServc <> "N" Then add("IsServc", $"{tag}: IsServc must be Y or N.")
            Dim hsn = StandInHost.Text(it, "HsnCd")
            ' Only the shape of the code is checked here. The e-invoice system also looks the code
            ' up in its HSN master and refuses one it does not list.
            If Not HsnShape.IsMatch(hsn) Then
                add("HsnCd", $"{tag}: HsnCd '{hsn}' must be 4, 6 or 8 digits.")
            ElseIf isServc = "N" AndAlso hsn.StartsWith("99") Then
                add("HsnCd", $"{tag}: HsnCd {hsn} is a service code but IsServc is N.")
            End If

            Dim qty, unitPrice, totAmt, assAmt, gstRt, cgst, sgst, igst, totItemVal As Decimal
            If Not TryAmount(it, "TotAmt", totAmt) Then add("TotAmt", $"{tag}: TotAmt is required.")
            If Not TryAmount(it, "AssAmt", assAmt) Then add("AssAmt", $"{tag}: AssAmt is required.")
            If Not TryAmount(it, "GstRt", gstRt) Then add("GstRt", $"{tag}: GstRt is required.")
            If Not TryAmount(it, "TotItemVal", totItemVal) Then add("TotItemVal", $"{tag}: TotItemVal is required.")
            TryAmount(it, "Qty", qty)
            TryAmount(it, "UnitPrice", unitPrice)
            TryAmount(it, "CgstAmt", cgst)
            TryAmount(it, "SgstAmt", sgst)
            TryAmount(it, "IgstAmt", igst)
            Dim discount = Amount(it, "Discount")
            Dim extras = Amount(it, "CesAmt") + Amount(it, "CesNonAdvlAmt") + Amount(it, "StateCesAmt") +
                         Amount(it, "StateCesNonAdvlAmt") + Amount(it, "OthChrg")

            If qty < 0 OrElse unitPrice < 0 OrElse totAmt < 0 OrElse assAmt < 0 Then add("Amount", $"{tag}: Qty, UnitPrice, TotAmt and AssAmt cannot be negative.")
            If Math.Abs(totAmt - Math.Round(qty * unitPrice, 2)) > 1D Then add("TotAmt", $"{tag}: TotAmt {totAmt} is not Qty x UnitPrice ({qty * unitPrice:0.00}).")
            If Math.Abs(assAmt - (totAmt - discount)) > 1D Then add("AssAmt", $"{tag}: AssAmt {assAmt} is not TotAmt - Discount ({totAmt - discount:0.00}).")
            If Not GstRates.Contains(gstRt) Then add("GstRt", $"{tag}: GstRt {gstRt} is not a GST rate.")
            If intraState AndAlso Not igstOnIntra Then
                If igst <> 0 Then add("IgstAmt", $"{tag}: IGST cannot be charged on an intra-state supply.")
                If Math.Abs(cgst - assAmt * gstRt / 200D) > 1D OrElse Math.Abs(sgst - assAmt * gstRt / 200D) > 1D Then
                    add("CgstAmt", $"{tag}: CGST and SGST must each be {assAmt * gstRt / 200D:0.00} (AssAmt x GstRt / 2).")
                End If
            Else
                If cgst <> 0 OrElse sgst <> 0 Then add("CgstAmt", $"{tag}: CGST / SGST cannot be charged on an inter-state supply.")
                If Math.Abs(igst - assAmt * gstRt / 100D) > 1D Then add("IgstAmt", $"{tag}: IGST must be {assAmt * gstRt / 100D:0.00} (AssAmt x GstRt).")
            End If
            If Math.Abs(totItemVal - (assAmt + cgst + sgst + igst + extras)) > 1D Then
                add("TotItemVal", $"{tag}: TotItemVal {totItemVal} is not AssAmt + taxes + other charges ({assAmt + cgst + sgst + igst + extras:0.00}).")
            End If
            sumAss += assAmt : sumCgst += cgst : sumSgst += sgst : sumIgst += igst : sumItemVal += totItemVal
        Next

        ' Totals
        Dim tolerance = Math.Max(1D, n)
        Dim assVal, totInvVal As Decimal
        If Not TryAmount(val, "AssVal", assVal) Then add("AssVal", "ValDtls.AssVal is required.")
        If Not TryAmount(val, "TotInvVal", totInvVal) Then add("TotInvVal", "ValDtls.TotInvVal is required.")
        Dim cgstVal = Amount(val, "CgstVal"), sgstVal = Amount(val, "SgstVal"), igstVal = Amount(val, "IgstVal")
        Dim rndOff = Amount(val, "RndOffAmt")
        If Math.Abs(assVal - sumAss) > tolerance Then add("AssVal", $"ValDtls.AssVal {assVal} is not the sum of the items' AssAmt ({sumAss:0.00}).")
        If Math.Abs(cgstVal - sumCgst) > tolerance Then add("CgstVal", $"ValDtls.CgstVal {cgstVal} is not the sum of the items' CgstAmt ({sumCgst:0.00}).")
        If Math.Abs(sgstVal - sumSgst) > tolerance Then add("SgstVal", $"ValDtls.SgstVal {sgstVal} is not the sum of the items' SgstAmt ({sumSgst:0.00}).")
        If Math.Abs(igstVal - sumIgst) > tolerance Then add("IgstVal", $"ValDtls.IgstVal {igstVal} is not the sum of the items' IgstAmt ({sumIgst:0.00}).")
        If Math.Abs(rndOff) >= 100D Then add("RndOffAmt", "ValDtls.RndOffAmt must be between -99.99 and 99.99.")
        Dim expected = sumItemVal + Amount(val, "OthChrg") - Amount(val, "Discount") + rndOff
        If Math.Abs(totInvVal - expected) > tolerance Then
            add("TotInvVal", $"ValDtls.TotInvVal {totInvVal} is not the items' total + other charges - discount + round-off ({expected:0.00}).")
        End If
        Return problems
    End Function

    Private Sub CheckParty(section As String, party As JsonElement, gstin As String, add As Action(Of String, String))
        Dim name = StandInHost.Text(party, "LglName")
        If name.Length < 3 OrElse name.Length > 100 Then add("LglName", $"{section}.LglName must be 3 to 100 characters.")
        Dim addr1 = StandInHost.Text(party, "Addr1")
        If addr1 = "" OrElse addr1.Length > 100 Then add("Addr1", $"{section}.Addr1 must be 1 to 100 characters.")
        Dim loc = StandInHost.Text(party, "Loc")
        If loc.Length < 3 OrElse loc.Length > 100 Then add("Loc", $"{section}.Loc must be 3 to 100 characters.")
        ' Only the PIN's shape is checked here. The e-invoice system also refuses a PIN code that
        ' does not belong to the party's state.
        If Not PinShape.IsMatch(StandInHost.Text(party, "Pin")) Then add("Pin", $"{section}.Pin '{StandInHost.Text(party, "Pin")}' must be a 6-digit PIN code.")
        Dim stcd = StateCode(StandInHost.Text(party, "Stcd"))
        If stcd = 0 Then
            add("Stcd", $"{section}.Stcd '{StandInHost.Text(party, "Stcd")}' is not a state code.")
        ElseIf gstin.Length = 15 AndAlso stcd <> CInt(gstin.Substring(0, 2)) Then
            add("Stcd", $"{section}.Stcd {stcd} is not the state of GSTIN {gstin}.")
        End If
    End Sub

    ' ---------------------------------------------------------------------------------------------
    '  E-way bill
    ' ---------------------------------------------------------------------------------------------
    Public Function CheckWaybill(ewb As JsonElement, headerGstin As String) As List(Of (Code As String, Message As String))
        Dim problems As New List(Of (Code As String, Message As String))
        Dim add = Sub(code As String, message As String) problems.Add((code, message))

        Dim supplyType = StandInHost.Text(ewb, "supplyType").ToUpperInvariant()
        If supplyType <> "O" AndAlso supplyType <> "I" Then add("supplyType", "supplyType must be O (outward) or I (inward).")
        Dim subType As Integer
        If Not Integer.TryParse(StandInHost.Text(ewb, "subSupplyType"), subType) OrElse subType < 1 OrElse subType > 12 Then
            add("subSupplyType", "subSupplyType must be 1 to 12.")
        ElseIf subType = 8 AndAlso StandInHost.Text(ewb, "subSupplyDesc") = "" Then
            add("subSupplyDesc", "subSupplyDesc is required when subSupplyType is 8 (others).")
        End If
        If Not {"INV", "BIL", "BOE", "CHL", "CNT", "OTH"}.Contains(StandInHost.Text(ewb, "docType").ToUpperInvariant()) Then
            add("docType", "docType must be INV, BIL, BOE, CHL, CNT or OTH.")
        End If
        Dim docNo = StandInHost.Text(ewb, "docNo")
        If Not DocNoShape.IsMatch(docNo) Then add("docNo", $"docNo '{docNo}' must be 1 to 16 letters, digits, / or -, not starting with 0, / or -.")
        Dim docDate = ParseDate(StandInHost.Text(ewb, "docDate"))
        If docDate = Date.MinValue Then
            add("docDate", $"docDate '{StandInHost.Text(ewb, "docDate")}' must be a date as dd/mm/yyyy.")
        ElseIf docDate > Date.Today Then
            add("docDate", "docDate cannot be a future date.")
        End If

        Dim fromGstin = StandInHost.Text(ewb, "fromGstin").ToUpperInvariant()
        Dim toGstin = StandInHost.Text(ewb, "toGstin").ToUpperInvariant()
        For Each side In {("from", fromGstin), ("to", toGstin)}
            If side.Item2 <> "URP" Then
                Dim problem = StandInHost.GstinProblem(side.Item2)
                If problem <> "" Then add(side.Item1 & "Gstin", $"{side.Item1}Gstin: {problem}")
            End If
            If Not PinShape.IsMatch(StandInHost.Text(ewb, side.Item1 & "Pincode")) Then add(side.Item1 & "Pincode", $"{side.Item1}Pincode must be a 6-digit PIN code.")
            Dim stcd = StateCode(StandInHost.Text(ewb, side.Item1 & "StateCode"))
            If stcd = 0 Then
                add(side.Item1 & "StateCode", $"{side.Item1}StateCode is not a state code.")
            ElseIf side.Item2.Length = 15 AndAlso stcd <> CInt(side.Item2.Substring(0, 2)) Then
                add(side.Item1 & "StateCode", $"{side.Item1}StateCode {stcd} is not the state of GSTIN {side.Item2}.")
            End If
        Next
        Dim generator = If(supplyType = "I", toGstin, fromGstin)
        If generator <> headerGstin Then add("Gstin", $"The e-way bill must be generated by {If(supplyType = "I", "toGstin", "fromGstin")} ({generator}), not {headerGstin}.")
        Dim intraState = StateCode(StandInHost.Text(ewb, "fromStateCode")) = StateCode(StandInHost.Text(ewb, "toStateCode"))

        Dim distance As Integer
        ' A distance of 0 is refused here. The e-way bill system takes 0 as a request to compute
        ' the PIN-to-PIN distance itself, and it also checks a given distance against that
        ' computed figure, which this code does not.
        If Not Integer.TryParse(StandInHost.Text(ewb, "transDistance"), distance) OrElse distance < 1 OrElse distance > 4000 Then
            add("transDistance", "transDistance must be 1 to 4000 km.")
        End If
        Dim transMode = StandInHost.Text(ewb, "transMode")
        Dim vehicleNo = StandInHost.Text(ewb, "vehicleNo").ToUpperInvariant().Replace(" ", "").Replace("-", "")
        If transMode <> "" AndAlso Not {"1", "2", "3", "4"}.Contains(transMode) Then add("transMode", "transMode must be 1 (road), 2 (rail), 3 (air) or 4 (ship).")
        If vehicleNo <> "" Then
            If Not VehicleShape.IsMatch(vehicleNo) Then add("vehicleNo", $"vehicleNo '{vehicleNo}' is not a vehicle registration number.")
            If transMode <> "1" Then add("transMode", "A vehicle number needs transMode 1 (road).")
        ElseIf transMode = "1" AndAlso StandInHost.Text(ewb, "transporterId") = "" Then
            add("vehicleNo", "Road transport needs vehicleNo or transporterId.")
        End If

        Dim itemsEl As JsonElement
        If Not ewb.TryGetProperty("itemList", itemsEl) OrElse itemsEl.ValueKind <> JsonValueKind.Array OrElse itemsEl.GetArrayLength() = 0 Then
            add("itemList", "itemList must hold at least one item.")
            Return problems
        End If
        Dim sumTaxable, sumCgst, sumSgst, sumIgst As Decimal
        Dim n As Integer = 0
        For Each it In itemsEl.EnumerateArray()
            n += 1
            Dim tag = $"Item {n}"
            Dim hsn = StandInHost.Text(it, "hsnCode")
            If Not HsnShape.IsMatch(hsn) Then add("hsnCode", $"{tag}: hsnCode '{hsn}' must be 4, 6 or 8 digits.")
            Dim taxable As Decimal
            If Not TryAmount(it, "taxableAmount", taxable) OrElse taxable < 0 Then add("taxableAmount", $"{tag}: taxableAmount is required and cannot be negative.")
            Dim cgstRate = Amount(it, "cgstRate"), sgstRate = Amount(it, "sgstRate"), igstRate = Amount(it, "igstRate")
            If intraState Then
                If igstRate <> 0 Then add("igstRate", $"{tag}: IGST cannot be charged within a state.")
                If cgstRate <> sgstRate OrElse Not GstRates.Contains(cgstRate * 2) Then add("cgstRate", $"{tag}: cgstRate and sgstRate must be equal halves of a GST rate.")
            Else
                If cgstRate <> 0 OrElse sgstRate <> 0 Then add("cgstRate", $"{tag}: CGST / SGST cannot be charged between states.")
                If Not GstRates.Contains(igstRate) Then add("igstRate", $"{tag}: igstRate {igstRate} is not a GST rate.")
            End If
            sumTaxable += taxable
            sumCgst += taxable * cgstRate / 100D : sumSgst += taxable * sgstRate / 100D : sumIgst += taxable * igstRate / 100D
        Next

        Dim tolerance = Math.Max(1D, n)
        Dim totalValue = Amount(ewb, "totalValue")
        Dim cgstValue = Amount(ewb, "cgstValue"), sgstValue = Amount(ewb, "sgstValue"), igstValue = Amount(ewb, "igstValue")
        If Math.Abs(totalValue - sumTaxable) > tolerance Then add("totalValue", $"totalValue {totalValue} is not the sum of the items' taxableAmount ({sumTaxable:0.00}).")
        If Math.Abs(cgstValue - sumCgst) > tolerance Then add("cgstValue", $"cgstValue {cgstValue} is not the items' CGST ({sumCgst:0.00}).")
        If Math.Abs(sgstValue - sumSgst) > tolerance Then add("sgstValue", $"sgstValue {sgstValue} is not the items' SGST ({sumSgst:0.00}).")
        If Math.Abs(igstValue - sumIgst) > tolerance Then add("igstValue", $"igstValue {igstValue} is not the items' IGST ({sumIgst:0.00}).")
        Dim expected = totalValue + cgstValue + sgstValue + igstValue + Amount(ewb, "cessValue") +
                       Amount(ewb, "cessNonAdvolValue") + Amount(ewb, "otherValue")
        If Math.Abs(Amount(ewb, "totInvValue") - expected) > tolerance Then
            add("totInvValue", $"totInvValue {Amount(ewb, "totInvValue")} is not the taxable value + taxes + other value ({expected:0.00}).")
        End If
        Return problems
    End Function

End Module
