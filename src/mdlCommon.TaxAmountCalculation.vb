Imports System.Data.OleDb
Imports System.Globalization

Partial Module mdlCommon

    ''' <summary>
    ''' Returns the tax on one line under the named plan, walking the plan's rows in orderby order
    ''' the way TaxCal does (taxsur, afterbefore, TaxOnRate, TaxOnFree, CalculateOn, LessPerOnAmt,
    ''' TAXINQTY), with the plan and structure rows taken from the tables the caller loaded once.
    ''' addl is the loading per quantity, acCode limits the result to one account's share,
    ''' fixedDis replaces the percent discount and rsDis is added to it. breakup receives one entry
    ''' per plan row, joined by "|PMS|", each a ";" list: taxable value, percent, tax amount,
    ''' account, structure name, tax type (GSTTYPE), LessPerOnAmt and the per-quantity tax.
    ''' For "TRA" the bill total in gtotalAdd is added to the taxed amount.
    ''' </summary>
    Public Function pmsCalTaxAmt(ByVal con As Object, ByVal taxPlan As Object, ByVal qty As Object, ByVal rate As Object, ByVal mrp As Object, ByVal freeQty As Object, ByVal discPer As Object, ByVal addl As Double, ByVal acCode As Double, ByVal fixedDis As Double, ByVal rsDis As Double, ByRef breakup As String, ByVal dtTaxPlan As DataTable, ByVal dtTaxStructure As DataTable, ByVal projType As String, Optional ByVal gtotalAdd As Double = 0, Optional ByVal dtTempTaxPlan As DataTable = Nothing) As Double
        breakup = ""
        If dtTaxPlan Is Nothing Then Return 0
        Dim planName As String = txcStr(taxPlan).Trim
        Dim Qty1 As Double = txcNum(qty), Rate1 As Double = txcNum(rate), Mrp1 As Double = txcNum(mrp)
        Dim Free1 As Double = txcNum(freeQty), Dis1 As Double = txcNum(discPer)

        ' The plan's rows, in orderby order (Access compares the name without case).
        Dim rows As New List(Of DataRow)
        For Each r As DataRow In dtTaxPlan.Rows
            If String.Equals(r("taxname").ToString.Trim, planName, StringComparison.OrdinalIgnoreCase) Then rows.Add(r)
        Next
        If rows.Count = 0 Then Return 0
        rows = rows.OrderBy(Function(r) txcCol(r, "orderby")).ToList()

        ' A rate including the tax is brought back to the rate before tax with the percents of the
        ' plain (taxsur 1) rows marked inclusive.
        Dim inclSalePer As Double = 0, inclMrpPer As Double = 0, inclAfterDisc As Boolean = False
        For Each r As DataRow In rows
            If txcCol(r, "taxsur") = 1 Then
                If txcFlag(r, "InclusiveInSaleRate") Then inclSalePer += txcCol(r, "percent")
                If txcFlag(r, "InclusiveInMrp") Then inclMrpPer += txcCol(r, "percent")
            End If
            If txcCol(r, "doinclusiveafterdiscount") <> 0 Then inclAfterDisc = True
        Next

        Dim isTra As Boolean = UCase(projType) = "TRA"
        Dim Amt As Double, Dis2 As Double, AllTaxAmount As Double = 0, AddTaxAmt1 As Double = 0
        Dim netamtwithtax As Double = 0, netamtwithouttax As Double = 0
        Dim total As Double = 0, acTotal As Double = 0
        Dim parts As New List(Of String)

        For Each r As DataRow In rows
            Dim percent As Double = txcCol(r, "percent")
            Dim taxsur As Double = txcCol(r, "taxsur")
            Dim TaxRatio As Double = txcCol(r, "TaxOnRate")
            Dim PlusOnAmt As Double = txcCol(r, "CalculateOn")
            Dim LessPer As Double = txcCol(r, "LessPerOnAmt")
            Dim inQty As Double = txcCol(r, "TAXINQTY")
            Dim taxQty As Double = If(txcFlag(r, "TaxOnFree"), Qty1 + Free1, Qty1)

            If TaxRatio = 2 Then
                ' On MRP; an MRP holding the tax is brought back first. No discount on MRP.
                Amt = Mrp1 * taxQty
                If inclMrpPer > 0 Then Amt = Amt * 100 / (100 + inclMrpPer)
                Dis2 = 0
            ElseIf TaxRatio = 3 Then
                ' MRP holding this row's own percent: MRP 118 at 18% gives 100.
                Amt = 100 / (100 + percent) * Mrp1 * taxQty
                Dis2 = 0
            Else
                Amt = Rate1 * taxQty
                If inclSalePer > 0 And Not inclAfterDisc Then Amt = Amt * 100 / (100 + inclSalePer)
                If fixedDis > 0 Then
                    Dis2 = fixedDis
                Else
                    Dis2 = Math.Round(Amt * Dis1 / 100, 2)
                End If
                If rsDis > 0 Then Dis2 = Dis2 + rsDis
                If inclSalePer > 0 And inclAfterDisc Then
                    ' The tax is backed out of the amount after the discount.
                    Amt = (Amt - Dis2) * 100 / (100 + inclSalePer)
                    Dis2 = 0
                End If
                If isTra Then Amt = Amt + gtotalAdd
            End If

            If PlusOnAmt = 2 Then
                ' on the amount without tax
            ElseIf PlusOnAmt = 3 And taxsur = 1 Then
                Amt = Amt + AddTaxAmt1
            ElseIf PlusOnAmt = 3 And taxsur = 2 Then
                Amt = AddTaxAmt1
            Else
                Amt = Amt + AllTaxAmount
            End If
            If LessPer <> 0 Then Amt = Amt - (Amt * LessPer / 100)
            If TaxRatio <> 2 And TaxRatio <> 3 And addl <> 0 Then Amt = Amt + (addl * Qty1)

            Dim tmpvalue As Double = Amt
            If taxsur = 2 Then
                If PlusOnAmt = 2 Then
                    tmpvalue = netamtwithouttax
                ElseIf PlusOnAmt = 3 Then
                    tmpvalue = AddTaxAmt1
                Else
                    tmpvalue = netamtwithtax
                End If
            End If
            Dim taxable As Double = If(txcCol(r, "afterbefore") = 1, tmpvalue - Dis2, tmpvalue)
            Dim taxamt As Double = 0, qtyTax As Double = 0
            If taxsur <> 3 Then
                ' (A taxsur 3 row is a deduction: never part of the total or the breakup.)
                If inQty = 0 Then
                    taxamt = taxable * percent / 100
                Else
                    ' A fixed duty per quantity; the percent is ignored.
                    taxamt = Qty1 * inQty
                    qtyTax = taxamt
                End If
                netamtwithtax = netamtwithtax + taxamt
                AllTaxAmount = Math.Round(AllTaxAmount + taxamt, 6)
                total += Math.Round(taxamt, 2)
                If txcCol(r, "account") = acCode Then acTotal += taxamt
            End If
            If netamtwithouttax = 0 Then netamtwithouttax = AllTaxAmount
            If PlusOnAmt <> 3 Then AddTaxAmt1 = AllTaxAmount

            If taxsur <> 3 Then
                Dim acc As Double = txcCol(r, "account")
                parts.Add(String.Join(";", txcInv(Math.Round(taxable, 2)), txcInv(percent), txcInv(Math.Round(taxamt, 2)),
                                      txcInv(acc), txcStructName(dtTaxStructure, acc),
                                      txcTaxType(dtTaxStructure, dtTempTaxPlan, planName, acc, r), txcInv(LessPer), txcInv(Math.Round(qtyTax, 2))))
            End If
        Next
        breakup = String.Join("|PMS|", parts)
        If acCode > 0 Then Return acTotal
        Return total
    End Function

    ''' <summary>The dorlelio name of pmsCalTaxAmt (same arguments); its callers split the breakup on "|DORLELIO|".</summary>
    Public Function dorlelioCalTaxAmt(ByVal con As Object, ByVal taxPlan As Object, ByVal qty As Object, ByVal rate As Object, ByVal mrp As Object, ByVal freeQty As Object, ByVal discPer As Object, ByVal addl As Double, ByVal acCode As Double, ByVal fixedDis As Double, ByVal rsDis As Double, ByRef breakup As String, ByVal dtTaxPlan As DataTable, ByVal dtTaxStructure As DataTable, ByVal projType As String, Optional ByVal gtotalAdd As Double = 0, Optional ByVal dtTempTaxPlan As DataTable = Nothing) As Double
        dorlelioCalTaxAmt = pmsCalTaxAmt(con, taxPlan, qty, rate, mrp, freeQty, discPer, addl, acCode, fixedDis, rsDis, breakup, dtTaxPlan, dtTaxStructure, projType, gtotalAdd, dtTempTaxPlan)
        breakup = breakup.Replace("|PMS|", "|DORLELIO|")
    End Function

    ''' <summary>
    ''' The sale rate for a line: MR_GetSaleRate on the plan rows, given either as the plan's
    ''' DataTable or as the plan name (its rows are then read from taxplan).
    ''' </summary>
    Public Function RG_GetSaleRate(ByVal con As Object, ByVal orgRate As Object, ByVal rate As Object, ByVal taxPlan As Object) As Double
        Dim dt As DataTable = TryCast(taxPlan, DataTable)
        If dt Is Nothing Then
            dt = New DataTable
            Try
                Using cn As New OleDbConnection(pmsConnectionString)
                    Dim cmd As New OleDbCommand("select * from taxplan where taxname = ?", cn)
                    cmd.Parameters.Add(New OleDbParameter("@taxname", txcStr(taxPlan).Trim))
                    Dim da As New OleDbDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            Catch ex As Exception
            End Try
        End If
        Return MR_GetSaleRate(txcNum(orgRate), txcNum(rate), dt)
    End Function

    ''' <summary>The account's name (party.pname) for its code in the preloaded party table; "" when unknown.</summary>
    Public Function asFilterParty(ByVal dtParty As DataTable, ByVal acCode As Long) As String
        If dtParty Is Nothing Then Return ""
        For Each r As DataRow In dtParty.Rows
            If txcCol(r, "pcode") = acCode Then Return r("pname").ToString
        Next
        Return ""
    End Function

    ' GST unit quantity codes (UQC) as the offline utilities list them, with the unit names
    ' commonly kept in the unit master.
    Private ReadOnly txcUqcList As String() = {
        "BAG-BAGS", "BAL-BALE", "BDL-BUNDLES", "BKL-BUCKLES", "BOU-BILLION OF UNITS", "BOX-BOX",
        "BTL-BOTTLES", "BUN-BUNCHES", "CAN-CANS", "CBM-CUBIC METERS", "CCM-CUBIC CENTIMETERS",
        "CMS-CENTIMETERS", "CTN-CARTONS", "DOZ-DOZENS", "DRM-DRUMS", "GGK-GREAT GROSS", "GMS-GRAMMES",
        "GRS-GROSS", "GYD-GROSS YARDS", "KGS-KILOGRAMS", "KLR-KILOLITRE", "KME-KILOMETRE",
        "LTR-LITRES", "MLT-MILILITRE", "MTR-METERS", "MTS-METRIC TON", "NOS-NUMBERS", "OTH-OTHERS",
        "PAC-PACKS", "PCS-PIECES", "PRS-PAIRS", "QTL-QUINTAL", "ROL-ROLLS", "SET-SETS",
        "SQF-SQUARE FEET", "SQM-SQUARE METERS", "SQY-SQUARE YARDS", "TBS-TABLETS", "TGM-TEN GROSS",
        "THD-THOUSANDS", "TON-TONNES", "TUB-TUBES", "UGS-US GALLONS", "UNT-UNITS", "YDS-YARDS"}

    Private ReadOnly txcUqcAlias As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"KG", "KGS"}, {"KILO", "KGS"}, {"KILOGRAM", "KGS"}, {"GM", "GMS"}, {"GRAM", "GMS"}, {"GRAMS", "GMS"},
        {"LT", "LTR"}, {"LTRS", "LTR"}, {"LITRE", "LTR"}, {"LITER", "LTR"}, {"ML", "MLT"},
        {"MT", "MTR"}, {"METER", "MTR"}, {"METRE", "MTR"}, {"MTRS", "MTR"}, {"NO", "NOS"}, {"NUMBER", "NOS"},
        {"PC", "PCS"}, {"PIECE", "PCS"}, {"PAIR", "PRS"}, {"DOZEN", "DOZ"}, {"DZN", "DOZ"}, {"BOXES", "BOX"},
        {"BOTTLE", "BTL"}, {"PKT", "PAC"}, {"PACK", "PAC"}, {"PACKET", "PAC"}, 
        {"ROLL", "ROL"}, {"TONNE", "TON"}, {"TONS", "TON"}, {"QUINTAL", "QTL"}, {"UNIT", "UNT"}, 
        {"CARTON", "CTN"}, {"TAB", "TBS"}, {"TABLET", "TBS"}, {"TUBE", "TUB"},
        {"SQFT", "SQF"}, {"SQMT", "SQM"}, {"CM", "CMS"}, {"YARD", "YDS"}, {"DRUM", "DRM"}}

    ''' <summary>The GST UQC entry ("CODE-DESCRIPTION") for a unit name; OTH-OTHERS when unknown.</summary>
    Public Function findstr(ByVal unitName As String) As String
        Dim key As String = UCase(Replace(Replace(Trim(unitName & ""), ".", ""), " ", ""))
        If key = "" Then Return "OTH-OTHERS"
        For Each u As String In txcUqcList
            Dim code As String = Split(u, "-")(0)
            If key = code Or key = Replace(Split(u, "-")(1), " ", "") Then Return u
        Next
        If txcUqcAlias.ContainsKey(key) Then
            For Each u As String In txcUqcList
                If u.StartsWith(txcUqcAlias(key) & "-") Then Return u
            Next
        End If
        Return "OTH-OTHERS"
    End Function

    ''' <summary>The same UQC lookup under the name the HSN (GSTR-2) reports use.</summary>
    Public Function MR_findstr(ByVal unitName As String) As String
        Return findstr(unitName)
    End Function

    ''' <summary>The UQC lookup for the e-way bill sheets: "CODE-desc"; callers take either half.</summary>
    Public Function MR_findstrEWay(ByVal unitName As Object) As String
        Return findstr(txcStr(unitName))
    End Function

    ' ---- small helpers of the lookups above ----

    ' A missing or null (DBNull) value reads as 0; the GST reports read discount fields with it.
    Public Function txcNum(ByVal v As Object) As Double
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        If TypeOf v Is String Then Return Val(v)
        Return CDbl(v)
    End Function

    Private Function txcStr(ByVal v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return v.ToString
    End Function

    Private Function txcCol(ByVal r As DataRow, ByVal col As String) As Double
        If Not r.Table.Columns.Contains(col) Then Return 0
        Return txcNum(r(col))
    End Function

    Private Function txcFlag(ByVal r As DataRow, ByVal col As String) As Boolean
        If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return False
        Dim v As Object = r(col)
        If TypeOf v Is Boolean Then Return CBool(v)
        If TypeOf v Is String Then Return UCase(v) = "TRUE" Or Val(v) <> 0
        Return CDbl(v) <> 0
    End Function

    Private Function txcInv(ByVal d As Double) As String
        Return d.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Function txcStructName(ByVal dtStruct As DataTable, ByVal acc As Double) As String
        If dtStruct Is Nothing Then Return ""
        For Each s As DataRow In dtStruct.Rows
            If txcCol(s, "AccountNo") = acc Then Return s("StructureName").ToString
        Next
        Return ""
    End Function

    ' The tax type of a plan row: the temp row of that plan and account when the caller passed
    ' one (nil-rated plans carry 555 there), else the structure's GSTTYPE; a row without a
    ' structure counts as integrated when it is marked interstatetax.
    Private Function txcTaxType(ByVal dtStruct As DataTable, ByVal dtTemp As DataTable, ByVal planName As String, ByVal acc As Double, ByVal r As DataRow) As String
        If dtTemp IsNot Nothing AndAlso dtTemp.Columns.Contains("dinteger") Then
            For Each t As DataRow In dtTemp.Rows
                If String.Equals(t("dstring").ToString.Trim, planName, StringComparison.OrdinalIgnoreCase) AndAlso txcCol(t, "account") = acc AndAlso txcCol(t, "dinteger") = 555 Then
                    Return "555"
                End If
            Next
        End If
        If dtStruct IsNot Nothing Then
            For Each s As DataRow In dtStruct.Rows
                If txcCol(s, "AccountNo") = acc AndAlso Not IsDBNull(s("GSTTYPE")) Then Return txcInv(txcNum(s("GSTTYPE")))
            Next
        End If
        If txcCol(r, "interstatetax") <> 0 Then Return "1"
        Return ""
    End Function

End Module
