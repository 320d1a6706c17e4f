' Computes an item's tax from a named tax plan and builds two GSTR-1 grid reports. TaxCal reads
' the plan's rows in orderby order and walks them once. Each row works out a base from rate or MRP
' and the quantity, applies its percent, and adds the result to running totals that later rows can
' use as their own base. Each report sub opens its own connection and calls pmsLoadGrossGSTR1. It
' then defines the columns on a fresh DataTable, fills rows from an Access-style query, and binds
' the table to the passed grid before setting column widths.
Imports System.Data.OleDb


Partial Module dorlelioMdlGSTReports

    Function TaxCal(ByVal Rate1 As Double, ByVal Mrp1 As Double, ByVal Qty1 As Double, ByVal Free1 As Double, ByVal Dis1 As Single, ByVal TaxPlan1 As String, ByVal Addl As Double, acname As Integer, ByVal ddd As Double, ByVal RsDis As Double, ByVal asCon2 As OleDbConnection)
        ' Any failing statement is skipped and execution continues, so a bad field value leaves
        ' the variable it fed with its earlier value.
        On Error Resume Next

        dorlelioOpenConnection(asCon2)
        Dim i As Integer, TaxCount As Integer
        Dim TotTaxAmtq As Double, bTot As Double, ETot As Double, bETot As Double, sumamt As Double, BasicAmt As Double
        Dim ABI As Double, sum As Double, IPD As Double, TOT1 As Double
        Dim TotAmt As Double, tisur As Double, tiafterbefore As Double, ttaxonfree As Double, ttaxonrate As Double, tcalculateon As Double, RStot As Double
        Dim RS_Less As Double, TotalxableAmt As Double, BisiDisAmt As Double
        Dim dtTax As DataTable = New DataTable

        sum = 0
        TotalxableAmt = 0
        sumamt = 0
        RStot = 0
        i = 0

        ' Quotes in the plan name are doubled to keep the SQL literal intact. Ordering by orderby
        ' matters because later rows read totals built by earlier ones. An empty plan exits
        ' without setting the result, so the function returns Nothing.
        dtTax = dorlelioFillTable("select taxplan.* from taxplan where (taxname ='" & Replace(LTrim(RTrim(TaxPlan1)), "'", "''") & "') order by orderby", asCon2)
        If dtTax.Rows.Count <= 0 Then Exit Function

        ' When an account is given, the plan must contain at least one row posted to it; otherwise
        ' the result is 0 and no tax is computed.
        If acname > 0 Then
            TaxCount = 0
            If dtTax.Rows.Count > 0 Then
                Do While i <= CInt(dtTax.Rows.Count - 1)

                    If dtTax.Rows(i)("account") = CInt(acname) Then
                        TaxCount = TaxCount + 1
                    End If

                    i = i + 1
                Loop
            End If

            If TaxCount = 0 Then
                TaxCal = 0
                Exit Function
            End If
        End If

        i = 0
        Do While i <= dtTax.Rows.Count - 1
            tisur = dtTax.Rows(i)("taxsur")
            tiafterbefore = dtTax.Rows(i)("afterbefore")
            ttaxonrate = Val(dtTax.Rows(i)("taxonrate"))
            ttaxonfree = dtTax.Rows(i)("taxonfree")
            tcalculateon = Val(dtTax.Rows(i)("calculateon"))
            RS_Less = Val(dtTax.Rows(i)("LessPerOnAmt"))

            'for cal bisidiscount
            If ttaxonrate = 1 Then
                ' Rate-based rows (taxonrate 1) take the rate times the quantity, including free
                ' goods when taxonfree is nonzero. With rate 100, quantity 10, free 2 and
                ' taxonfree 1, the base is 1200. A positive ddd overrides the percentage discount;
                ' otherwise 5% of 1200 gives 60.00, and RsDis 10 raises it to 70.
                If ttaxonfree = 0 Then
                    TotAmt = Rate1 * Qty1
                    BasicAmt = Rate1 * Qty1
                Else
                    TotAmt = Rate1 * (Qty1 + Free1)
                    BasicAmt = Rate1 * (Qty1 + Free1)
                End If
                If ddd > 0 Then
                    BisiDisAmt = ddd
                Else
                    BisiDisAmt = Format((BasicAmt * Dis1 / 100), "#########0.00")
                End If
                If RsDis > 0 Then
                    BisiDisAmt = BisiDisAmt + RsDis
                End If
            Else
                ' MRP-based rows carry no discount. Any taxonrate other than 1, 2 or 3 leaves
                ' TotAmt and BisiDisAmt as the previous row set them.
                If ttaxonrate = 2 Then
                    If ttaxonfree = 0 Then
                        TotAmt = Mrp1 * Qty1
                    Else
                        TotAmt = Mrp1 * (Qty1 + Free1)
                    End If
                    BisiDisAmt = 0
                Else
                    ' MRP is treated as tax-inclusive and the row's own percent is backed out. At
                    ' MRP 112 and 12%, 100/112*112 gives 100 per unit.
                    If ttaxonrate = 3 Then
                        If ttaxonfree = 0 Then
                            TotAmt = ((100 / (100 + Val(dtTax.Rows(i)("percent")))) * Mrp1) * Qty1
                        Else
                            TotAmt = ((100 / (100 + Val(dtTax.Rows(i)("percent")))) * Mrp1) * (Qty1 + Free1)
                        End If
                        BisiDisAmt = 0
                    End If
                End If
            End If
            'for cal bisidiscount
            If tcalculateon = 2 Then
                ' Row type calculateon 2 keeps the plain base. Type 3 adds RStot when taxsur is 1
                ' and replaces the base with RStot when taxsur is 2. Any other value adds sumamt,
                ' the tax so far, so the row is charged on base plus earlier taxes.
                TotAmt = TotAmt
            Else
                If tcalculateon = 3 And tisur = 1 Then
                    TotAmt = TotAmt + RStot
                Else
                    If tcalculateon = 3 And tisur = 2 Then
                        TotAmt = RStot
                    Else
                        TotAmt = TotAmt + sumamt
                    End If
                End If
            End If
            If RS_Less = 0 Then
            Else
                ' LessPerOnAmt cuts the base by that percent before tax; a base of 1000 with 10
                ' becomes 900.
                TotAmt = TotAmt - ((TotAmt * RS_Less) / 100)
            End If
            'loading
            If ttaxonrate = 1 Then
                ' Per-unit loading applies only to rate-based rows and is added after the
                ' LessPerOnAmt cut, so the cut does not reduce it.
                If Not Addl = 0 Then
                    TotAmt = TotAmt + (Addl * Qty1)
                End If
            End If
            'loading

            'for cal bisidiscount
            If ABI > 0 Then
                BisiDisAmt = BisiDisAmt - ((BisiDisAmt * ABI) / 100)
            End If

            'for cal bisidiscount
            TOT1 = 0 : IPD = 0
            ' TotTaxAmtq tracks the base plus or minus this row's tax, and bTot is the amount the
            ' percent is applied to.
            TotTaxAmtq = TotAmt
            bTot = TotTaxAmtq
            ' Rows with a zero percent add nothing and leave sum, RStot and the account total
            ' untouched.
            If Not Val(dtTax.Rows(i)("percent")) = 0 Then
                ' For surcharge rows (taxsur 2), the base comes from earlier results rather than
                ' the item value. It is sum for calculateon 2, RStot for calculateon 3, and bETot
                ' otherwise.
                If Val(dtTax.Rows(i)("taxsur")) = 2 Then
                    If tcalculateon = 2 Then
                        bTot = sum
                    Else
                        If tcalculateon = 3 Then
                            bTot = RStot
                        Else
                            bTot = bETot
                        End If
                    End If
                End If
                ' Where afterbefore is 1, the percent applies to the base less the discount. Rows
                ' with taxsur 3 are deductions: they go to ETot and are subtracted from
                ' TotTaxAmtq, and they add nothing to sumamt or IPD. At base 1000, discount 70 and
                ' 5%, the tax is 46.5.
                If Val(dtTax.Rows(i)("afterbefore")) = 1 Then
                    If dtTax.Rows(i)("taxsur") = 3 Then
                        TOT1 = (bETot - TOT1) + ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                        ETot = ETot + ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                        TotTaxAmtq = TotTaxAmtq - ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                    Else
                        bETot = (bETot - TOT1) + ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                        sumamt = sumamt + ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                        IPD = ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                        TotTaxAmtq = TotTaxAmtq + ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                    End If
                Else
                    ' Deduction rows here still take the percent of the base less the discount.
                    If Val(dtTax.Rows(i)("taxsur")) = 3 Then
                        TOT1 = (bETot - TOT1) + ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                        ETot = ETot + ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                        TotTaxAmtq = TotTaxAmtq - ((bTot - BisiDisAmt) * Val(dtTax.Rows(i)("percent"))) / 100
                    Else
                        ' Without afterbefore 1, the percent applies to the full base, so 5% of
                        ' 1000 adds 50 to sumamt and IPD.
                        bETot = (bETot - TOT1) + ((bTot * Val(dtTax.Rows(i)("percent"))) / 100)
                        sumamt = sumamt + ((bTot * Val(dtTax.Rows(i)("percent"))) / 100)
                        IPD = ((bTot * Val(dtTax.Rows(i)("percent"))) / 100)
                        TotTaxAmtq = TotTaxAmtq + ((bTot * Val(dtTax.Rows(i)("percent"))) / 100)
                    End If
                End If
                ' sum keeps the running tax at the first taxing row that produced a nonzero total,
                ' for later calculateon 2 surcharges.
                If sum = 0 Then
                    sum = sumamt
                End If
                ' RStot follows sumamt except on calculateon 3 rows, so those rows see the total
                ' as of the last row of another kind.
                If Not tcalculateon = 3 Then
                    RStot = sumamt
                End If
                If Val(dtTax.Rows(i)("taxsur")) = 1 Then
                    bTot = TotTaxAmtq
                Else
                    If Val(dtTax.Rows(i)("taxsur")) = 3 Then
                        bTot = TotTaxAmtq
                    End If
                End If

                ' The account column is compared as text with acname. Only matching rows add their
                ' IPD, and deduction rows add 0 because IPD was cleared for the row.
                If dtTax.Rows(i)("account").ToString = acname Then
                    TotalxableAmt = TotalxableAmt + IPD
                End If
            End If
            i = i + 1
        Loop
        If IsDBNull(sumamt) Then
            sumamt = 0
        End If

        ' With an account, the result is that account's share of the tax; without one, it is all
        ' non-deduction tax summed across the plan.
        If acname > 0 Then
            TaxCal = Val(TotalxableAmt)
        Else
            TaxCal = sumamt
        End If

        'Code for variable RESET
        ETot = 0
        sumamt = 0
        TotTaxAmtq = 0
        sum = 0
        TotalxableAmt = 0
        i = 0
        TaxCount = 0
        IPD = 0
        TotAmt = 0
        tisur = 0
        tiafterbefore = 0
        RS_Less = 0
        tcalculateon = 0
        ttaxonfree = 0
        ttaxonrate = 0
        ABI = 0
        bTot = 0
        bETot = 0
        TOT1 = 0
        BisiDisAmt = 0
        BasicAmt = 0

    End Function

    ' GSTR-1 REPORT - 4.1.4 UIN HOLDERS
    Sub RG_ReportOnUIN(ByVal dg As DataGridView, Optional ByVal src As Integer = 0)
        ' Lists sales invoices with gross above zero in the cdt1 to cdt2 period whose party has
        ' the chosen identifier filled in, and appends a count-and-total row. With src 0 the user
        ' picks the identifier in a dialog; any other src searches by Aadhaarno.
        On Error Resume Next

        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)

        Dim clsDtGstr1 As New DataTable
        clsDtGstr1.Clear() : clsDtGstr1.Columns.Clear()
        clsDtGstr1 = New DataTable
        clsDtGstr1.TableName = "SaleTable"

        pmsLoadGrossGSTR1(cn)

        MR_CreateColumnForUIN(clsDtGstr1)


        dg.DataSource = Nothing
        dg.Rows.Clear() : dg.Columns.Clear()

        ' ISfind names the party column that must be non-empty, and it defaults to Aadhaarno when
        ' nothing is chosen.
        Dim cLdt1 As Date = cdt1, cLdt2 As Date = cdt2, ISfind As String = "Aadhaarno", vAdhar As String = ""
        Dim strSQLQuery As String, ck As Boolean = False
        Dim intChk As Integer

        If src = 0 Then
            ck = True
        Else
            ck = False
        End If

        If ck = True Then

            strSQLQuery = "|SL|UIN NO,PAN NO,CST NO"

            Call JK_LoadCusparty(strSQLQuery, 1, "", "3000", "1", 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

            ' Closing the selection dialog with JK_Close releases the connection and produces no
            ' report.
            If JK_FrmCusparty.JK_Close Then cn.Dispose() : Exit Sub

            intChk = 1
            ' The first three dialog rows map in order to Aadhaarno, pancardno and cstno. The
            ' first checked row wins; if none is checked, the default column stays.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                intChk = 1
                ISfind = "Aadhaarno"
                vAdhar = JK_FrmCusparty.DataGridView1.Rows(0).Cells(1).Value
            ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                intChk = 2
                ISfind = "pancardno"
                vAdhar = JK_FrmCusparty.DataGridView1.Rows(1).Cells(1).Value
            ElseIf JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                intChk = 3
                ISfind = "cstno"
                vAdhar = JK_FrmCusparty.DataGridView1.Rows(2).Cells(1).Value
            End If

            JK_FrmCusparty.Close()
        End If

        ' Dates go in as #MM/dd/yyyy# literals for the OleDb provider. Because the filter on a
        ' party column sits in WHERE, sales with no matching party drop out despite the LEFT JOIN.
        ' Rows are sorted by date, then csno.
        strSQLQuery = "SELECT sale.csno,party.statecode,party.state, party.Aadhaarno,party.pancardno, " _
            & "party.pname , party.address1, party.phone1, party.bstno ,sale.invno,sale.invdate," _
            & "sale.gross FROM sale LEFT JOIN party ON sale.pcode = party.pcode WHERE " & ISfind & " <> ''" _
            & " and gross>0 and sale.invdate between #" & Format(cLdt1, "MM\/dd\/yyyy") & "#" _
            & " and #" & Format(cLdt2, "MM\/dd\/yyyy") & "# order by sale.invdate,sale.csno"

        Dim i As Integer, RowSum As Integer, irColumnIndex As Integer

        Dim sTot As Double

        Dim dtGSTR1 As New DataTable
        dtGSTR1 = dorlelioFillTable(strSQLQuery, cn)
        Dim drNewGSTR1 As DataRow

        i = 1 : RowSum = 0 : irColumnIndex = 0 : sTot = 0
        RowSum = dtGSTR1.Rows.Count

        ' Each sale fills the seven columns by position, with gross formatted to two decimals and
        ' also summed through Val into sTot.
        Do While irColumnIndex <= dtGSTR1.Rows.Count - 1
            drNewGSTR1 = clsDtGstr1.NewRow

            drNewGSTR1(0) = dtGSTR1.Rows(irColumnIndex)("invno")
            drNewGSTR1(1) = Format(dtGSTR1.Rows(irColumnIndex)("invdate"), "dd/MM/yy")
            drNewGSTR1(2) = Format(dtGSTR1.Rows(irColumnIndex)("gross"), "########0.00")

            sTot = sTot + Val(dtGSTR1.Rows(irColumnIndex)("gross"))

            drNewGSTR1(3) = dtGSTR1.Rows(irColumnIndex)("pname")
            drNewGSTR1(4) = dtGSTR1.Rows(irColumnIndex)("address1")
            drNewGSTR1(5) = dtGSTR1.Rows(irColumnIndex)("state")
            drNewGSTR1(6) = dtGSTR1.Rows(irColumnIndex)("statecode")

            i = i + 1


            clsDtGstr1.Rows.Add(drNewGSTR1)
            irColumnIndex = irColumnIndex + 1
        Loop

        ' A total is only added for two or more invoices, after a blank spacer row. Sales of 100,
        ' 250.5 and 49.5 give "400.00" and "INVOICE TOTAL : 3".
        If RowSum > 1 Then
            i = i + 1
            drNewGSTR1 = clsDtGstr1.NewRow

            clsDtGstr1.Rows.Add(drNewGSTR1)

            drNewGSTR1 = clsDtGstr1.NewRow
            drNewGSTR1(2) = Format(sTot, "########0.00")
            drNewGSTR1(3) = "INVOICE TOTAL : " & RowSum

            clsDtGstr1.Rows.Add(drNewGSTR1)
        End If

        dg.DataSource = Nothing
        dg.Rows.Clear() : dg.Columns.Clear()
        dg.DataSource = clsDtGstr1
        ' The widths assume exactly the seven columns created by MR_CreateColumnForUIN.
        dg.Columns(0).Width = 50
        dg.Columns(1).Width = 80
        dg.Columns(2).Width = 80
        dg.Columns(3).Width = 140
        dg.Columns(4).Width = 150
        dg.Columns(5).Width = 110
        dg.Columns(6).Width = 70
        ISfind = Nothing : vAdhar = Nothing : strSQLQuery = Nothing
        ck = False : intChk = 0 : i = 0 : RowSum = 0 : irColumnIndex = 0 : sTot = 0
        ' The connection opened at the start is released here; the dialog-cancel path releases it
        ' too.
        cn.Dispose()
    End Sub

    ''' <summary>
    ''' Columns are typed Object so they can hold formatted strings, raw database values and DBNull
    ''' alike. Their order matches the indices 0 to 6 written by RG_ReportOnUIN.
    ''' </summary>
    Private Sub MR_CreateColumnForUIN(ByVal dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("INV NO", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("INV DATE", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("GROSS", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("PARTY", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("ADDRESS", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("STATE NAME", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("STATE CODE", GetType(Object)))

    End Sub

    ' GSTR-1 STATE CODE BLANK REPORT
    Sub RG_StateCodeBlank(ByVal dg As DataGridView)
        ' Lists party accounts (accounttype 1) and supplier accounts (accounttype 2) whose state
        ' code is '0', empty or null. Each group gets a header row and, when it has more than one
        ' entry, a count row.
        On Error Resume Next

        Dim cn As New OleDbConnection
        dorlelioOpenConnection(cn)

        Dim clsDtGstr1 As New DataTable
        clsDtGstr1.Clear() : clsDtGstr1.Columns.Clear()
        clsDtGstr1 = New DataTable
        clsDtGstr1.TableName = "SaleTable"

        pmsLoadGrossGSTR1(cn)

        MR_CreateColumnForSTCode(clsDtGstr1)

        dg.DataSource = Nothing
        dg.Rows.Clear() : dg.Columns.Clear()

        Dim cLdt1 As Date = cdt1, cLdt2 As Date = cdt2, strSQLQuery As String

        ' Sorting by accounttype first keeps each group contiguous, which the group-change test in
        ' the loop relies on.
        strSQLQuery = "SELECT accounttype, party.statecode,party.state, party.Aadhaarno,party.pancardno, " _
            & "party.pname , party.address1, party.phone1, party.bstno " _
            & "FROM party WHERE (party.statecode='0' OR party.statecode=''" _
            & " OR IsNull([party].[STATECODE])=TRUE" _
            & ") and accounttype in (1,2) order by accounttype, party.pname"

        Dim i As Integer, AccType As Integer
        Dim lanstrow As Integer = 0
        Dim drNewGSTR1 As DataRow
        Dim dtGSTR1 As New DataTable
        Dim irColumnIndex As Integer, RowSum As Integer, intTotalRow As Integer

        dtGSTR1 = dorlelioFillTable(strSQLQuery, cn)

        i = 0 : AccType = 0 : irColumnIndex = 0 : intTotalRow = 0 : RowSum = 0

        RowSum = dtGSTR1.Rows.Count

        Do While irColumnIndex <= dtGSTR1.Rows.Count - 1
            drNewGSTR1 = clsDtGstr1.NewRow

            i = dtGSTR1.Rows(irColumnIndex)("accounttype")

            ' On a change of type, the previous group's count is written if it exceeds one, then a
            ' header is added. lanstrow remembers that header's row index. Three parties and one
            ' supplier give a PARTY header, 3 rows, "TOTAL : 3", then a SUPPLIER header at index 5
            ' and 1 row, with no supplier total.
            If i <> AccType Then
                If intTotalRow > 1 Then
                    drNewGSTR1 = clsDtGstr1.NewRow
                    drNewGSTR1(0) = "TOTAL : " & intTotalRow
                    clsDtGstr1.Rows.Add(drNewGSTR1)
                End If

                drNewGSTR1 = clsDtGstr1.NewRow
                drNewGSTR1(0) = IIf(dtGSTR1.Rows(irColumnIndex)("accounttype") = 1, "PARTY", "SUPPLIER")
                lanstrow = clsDtGstr1.Rows.Count
                clsDtGstr1.Rows.Add(drNewGSTR1)

                intTotalRow = 0
            End If

            drNewGSTR1 = clsDtGstr1.NewRow

            drNewGSTR1(0) = dtGSTR1.Rows(irColumnIndex)("pname")
            drNewGSTR1(1) = dtGSTR1.Rows(irColumnIndex)("bstno")
            drNewGSTR1(2) = dtGSTR1.Rows(irColumnIndex)("address1")
            drNewGSTR1(3) = dtGSTR1.Rows(irColumnIndex)("state")
            drNewGSTR1(4) = dtGSTR1.Rows(irColumnIndex)("statecode")
            drNewGSTR1(5) = dtGSTR1.Rows(irColumnIndex)("phone1")
            drNewGSTR1(6) = dtGSTR1.Rows(irColumnIndex)("Aadhaarno")
            drNewGSTR1(7) = dtGSTR1.Rows(irColumnIndex)("pancardno")
            intTotalRow = intTotalRow + 1

            AccType = dtGSTR1.Rows(irColumnIndex)("accounttype")

            clsDtGstr1.Rows.Add(drNewGSTR1)
            irColumnIndex = irColumnIndex + 1
        Loop

        ' Closes the last group, which the loop itself never totals.
        If intTotalRow > 1 Then
            drNewGSTR1 = clsDtGstr1.NewRow
            drNewGSTR1(0) = "TOTAL : " & intTotalRow
            clsDtGstr1.Rows.Add(drNewGSTR1)
        End If


        dg.DataSource = Nothing
        dg.Rows.Clear() : dg.Columns.Clear()
        dg.DataSource = clsDtGstr1
        ' Only the first header and the last header added are highlighted. With a single group,
        ' both point at row 0.
        dg.Rows(0).Cells(0).Style.BackColor = Color.Yellow
        dg.Rows(lanstrow).Cells(0).Style.BackColor = Color.Yellow
        dg.Columns(0).Width = 140
        dg.Columns(1).Width = 110
        dg.Columns(2).Width = 110
        dg.Columns(3).Width = 110
        dg.Columns(4).Width = 70
        dg.Columns(5).Width = 80
        dg.Columns(6).Width = 110
        dg.Columns(7).Width = 110

        i = 0 : i = 0 : strSQLQuery = Nothing : intTotalRow = 0 : RowSum = 0
        irColumnIndex = 0 : lanstrow = 0
        cn.Dispose()
    End Sub

    ''' <summary>
    ''' The column order matches indices 0 to 7 written by RG_StateCodeBlank, and the widths set
    ''' there assume these eight columns.
    ''' </summary>
    Private Sub MR_CreateColumnForSTCode(ByVal dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("PARTY", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("GST NO", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("ADDRESS", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("STATE NAME", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("STATE CODE", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("PHONE", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("AADHAR NO", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("PAN NO", GetType(Object)))
    End Sub

End Module
