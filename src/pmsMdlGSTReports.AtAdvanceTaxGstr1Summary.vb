' Builds GST advance-tax summary tables and shows them in a DataGridView. MR_GST5 opens a
' connection and reads the company's year dates. It then builds the "ADV TAX" table in three
' steps: five columns, three fixed header rows, then one data row per place-of-supply and tax-rate
' pair, filled from the database. MR_PrepairDataTableWithqueryGSTR5 does that last step, using the
' scratch table temp to hold tax rates and per-receipt adjusted amounts that its main query joins
' back in. MR_ADVANCEADJUSTED follows the same outline for the "ADJ ADV TAX" table.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Web
Imports System.Environment
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Net.Security
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds a ten-column layout whose first heading names the HSN summary. It pairs with
    ''' MR_CreateColumnForAdvanceDetailsGSTR7, which writes into column indexes 0 to 9.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR77(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For HSN(12)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Adds three fixed rows to a ten-column table: row 0 holds the total labels, row 1 is left
    ''' blank for totals, and row 2 holds the column headings. Data rows therefore start at index 3.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR7(ByVal dtAdv As DataTable)
        On Error Resume Next

        Dim drNew As DataRow
        Dim j As Int32
        ' The rows must exist before the second loop writes into them by index.
        For j = 0 To 2
            drNew = dtAdv.NewRow()
            dtAdv.Rows.Add(drNew)
        Next
        For j = 0 To 2
            If j = 2 Then
                dtAdv.Rows(j)(0) = "HSN"
                dtAdv.Rows(j)(1) = "Description"
                dtAdv.Rows(j)(2) = "UQC"
                dtAdv.Rows(j)(3) = "Total Quantity"
                dtAdv.Rows(j)(4) = "Total Value"
                dtAdv.Rows(j)(5) = "Taxable Value"
                dtAdv.Rows(j)(6) = "Integrated Tax Amount"
                dtAdv.Rows(j)(7) = "Central Tax Amount"
                dtAdv.Rows(j)(8) = "State/UT Tax Amount"
                dtAdv.Rows(j)(9) = "Cess Amount"
            Else
                If j = 0 Then
                    dtAdv.Rows(j)(0) = "No. of HSN"
                    dtAdv.Rows(j)(1) = ""
                    dtAdv.Rows(j)(2) = ""
                    dtAdv.Rows(j)(3) = ""
                    dtAdv.Rows(j)(4) = "Total Value"
                    dtAdv.Rows(j)(5) = "Total Taxable Value"
                    dtAdv.Rows(j)(6) = "Total Integrated Tax"
                    dtAdv.Rows(j)(7) = "Total Central Tax"
                    dtAdv.Rows(j)(8) = "Total State/UT Tax"
                    dtAdv.Rows(j)(9) = "Total Cess"
                Else
                    dtAdv.Rows(j)(0) = ""
                    dtAdv.Rows(j)(1) = ""
                    dtAdv.Rows(j)(2) = ""
                    dtAdv.Rows(j)(3) = ""
                    dtAdv.Rows(j)(4) = ""
                    dtAdv.Rows(j)(5) = ""
                    dtAdv.Rows(j)(6) = ""
                    dtAdv.Rows(j)(7) = ""
                    dtAdv.Rows(j)(8) = ""
                    dtAdv.Rows(j)(9) = ""
                End If
            End If
        Next
        drNew = Nothing
    End Sub
    ''' <summary>
    ''' Fills dg with the advance-received summary for the period in P_Dt1/P_Dt2 and cdt1/cdt2. When
    ''' mrflag is True it also applies the display layout for the header rows.
    ''' </summary>
    Public Sub MR_GST5(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
        ' Any runtime error abandons only the failing statement. For example, if the company table
        ' is empty, Rows(0) fails on the prepare call, that call is skipped, and the grid shows
        ' only the three header rows.
        On Error Resume Next
        Dim dtemp As New DataTable
        Dim dtreport As New DataTable
        Dim dtsummary As New DataTable
        Dim dtCompany As New DataTable

        Dim asCon As New OleDbConnection
        pmsOpenConnection(asCon)

        dtemp = New DataTable
        dtreport = New DataTable
        dtsummary = New DataTable
        dtCompany = New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = pmsFillTable("Select * from company", asCon)

        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()
        dtAdv = New DataTable
        dtAdv.TableName = "ADV TAX"

        pmsLoadGrossGSTR1(asCon)

        ' Order matters here: the columns must exist before the header rows are added, and
        ' MR_PrepairDataTableWithqueryGSTR5 writes data rows from index 3 and totals into row 1.
        MR_CreateColumnForAdvanceDetailsGSTR55(dtAdv)
        MR_CreateColumnForAdvanceDetailsGSTR5(dtAdv)
        ' The prepare method replaces both of these dates with P_Dt1 and P_Dt2 and builds its SQL
        ' ranges from cdt1 and cdt2.
        MR_PrepairDataTableWithqueryGSTR5(dtAdv, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), asCon)


        ' The DataSource is cleared first because Rows.Clear throws while the grid is bound.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv
        If mrflag Then
            ' Columns 1 to 4 are named A1 to A4 only because DataTable column names must be
            ' unique. Their header text is blanked so that row 2 can act as the visible heading.
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""

            dg.Columns(0).Width = 140
            dg.Columns(1).Width = 70
            dg.Columns(2).Width = 50
            dg.Columns(3).Width = 150
            dg.Columns(4).Width = 90

            dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Row 0 carries the "Total Advance Received" and "Total Cess" labels over columns 3
            ' and 4.
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Row 2 is the heading row. Its cell 1 ("Applicable % of Tax Rate") wraps, so the row
            ' is made taller.
            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' Because of On Error Resume Next, this Close still runs after an earlier failure in this
        ' method.
        asCon.Close()
    End Sub
    ''' <summary>
    ''' Appends one row per place-of-supply and tax-rate group to dtMain after its three header
    ''' rows. Each group row shows its advance total in column 3 and its cess in column 4, and row 1
    ''' gets the grand totals. The finished table is added to gsthsn.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        On Error Resume Next
        Dim dtTemp As New DataTable
        Dim dtAdvReceiveReportDetails As New DataTable
        Dim dtAdvAdjustedSameState As New DataTable
        Dim dtAdvAdjustedOtherState As New DataTable
        Dim dttaxplan As New DataTable
        Dim dtTaxPlanStructure As New DataTable
        Dim dtparty As New DataTable
        Dim DTCompany As New DataTable
        Dim SQL As String
        Dim drNew As DataRow
        Dim sa1, sa2, sadv As Double
        Dim xi, ni As Int32
        Dim taxper As Double
        Dim year1, sauto, sc As Integer
        Dim gadvrecovery, gsadv, gsadv1, gtax As Double
        Dim mnth, yr As String
        Dim strtempstring As String
        Dim strtempstring1 As String
        Dim strdtFrom, strdtto As String
        Dim arrTaxValues() As String
        dttaxplan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxPlanStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = pmsFillTable("select * from Party", asCon)
        DTCompany = pmsFillTable("select * from Company", asCon)
        Dim strsql As String = ""
        ' The escaped slashes keep "/" literal whatever the culture's date separator, so the
        ' strings form month-first Access #date# literals.
        strdtFrom = Format(cdt1, "MM\/dd\/yyyy")
        strdtto = Format(cdt2, "MM\/dd\/yyyy")
        ' The parameters are overwritten, so callers' dates have no effect on the queries below.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)
        Dim strsql1, strsql2, strsql3, strsql4 As String
        Dim dttemp2 As New DataTable
        Dim dtTempTaxtype As New DataTable
        Dim dtpartytax As New DataTable
        Dim dtEdate As New DataTable

        Dim sdateFrom As Date

        ' temp is a scratch table holding two kinds of rows: tax-rate rows (dstring, ddouble,
        ' dinteger) and per-receipt adjusted amounts (dstring1, ddouble1).
        SQL = "delete * from temp"
        dtTempTaxtype = pmsFillTable(SQL, asCon)
        ' Collects the AccountNo values of GSTTYPE 1 plans into a comma list for the IN and NOT IN
        ' filters below.
        dtpartytax = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)
        strtempstring = ""
        For C = 0 To dtpartytax.Rows.Count - 1
            If strtempstring = "" Then
                strtempstring = dtpartytax.Rows(C)("AccountNo").ToString
            Else
                strtempstring = strtempstring + "," + dtpartytax.Rows(C)("AccountNo").ToString
            End If
        Next

        ' The first part lists positive-rate plans with non-zero gsttype at their full percent.
        ' The second part lists GSTTYPE 1 accounts at half rate, so an 18 percent plan appears as
        ' 9. If the list is empty, the second part has no account filter and returns every
        ' positive-rate plan at half rate.
        SQL = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where  gsttype<>0 and percent > 0 "
        If strtempstring.Length > 0 Then
            SQL = SQL & " and account not in (" & strtempstring & ") "
        End If
        strsql1 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where  percent > 0 "
        If strtempstring.Length > 0 Then
            strsql1 = strsql1 & " and account in (" & strtempstring & ") "
        End If
        strsql1 = strsql1 & " order by per1,taxname"
        dtTempTaxtype = pmsFillTable(SQL & " union all " & strsql1, asCon)
        For C = 0 To dtTempTaxtype.Rows.Count - 1
            ' Each rate row is stored with its tax name quoted (single quotes doubled). The rate
            ' is written with the invariant culture, so 9.5 is inserted as 9.5 and not 9,5.
            SQL = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtTempTaxtype.Rows(C)(0).ToString, "'", "''") & "'," & Convert.ToString(dtTempTaxtype.Rows(C)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dtTempTaxtype.Rows(C)(2) & ")"
            dtEdate = pmsFillTable(SQL, asCon)
        Next
        dtTempTaxtype.Dispose()
        dtEdate.Dispose()

        strsql3 = ""
        strsql4 = ""
        strsql2 = ""
        mnth = Month(cdt1)
        yr = Year(cdt1)
        ' Builds a day-first string for day 1 of cdt1's month and year, to serve as the start of
        ' the adjustment window.
        sdateFrom = CDate(Format(CDate("01/" & LTrim(RTrim(Str(mnth))) + "/" & LTrim(RTrim(Str(yr))) & ""), "dd/MM/yyyy"))

        ' Sums, per advance receipt (tono), the type-11 adjustments whose receipt date and linked
        ' sale date both fall between sdateFrom and cdt2.
        SQL = "select  tono,sum(adjustvalue.amount) as amt from adjustvalue left join sale on (adjustvalue.fromno=sale.invno and adjustvalue.type=11) where adjustvalue.tono in (select mno from [money] where isAdvancePayment=1 and [money].mdate between #" & Format(sdateFrom, "MM\/dd\/yyyy") & "# and #" & strdtto & "# ) and sale.invdate between #" & Format(sdateFrom, "MM\/dd\/yyyy") & "# and #" & strdtto & "# group by tono"
        ' Sums the type-15 adjustments, where the advance receipt number sits in fromno, renamed
        ' tono so it lines up with the query above.
        strsql3 = "select  fromno as tono,sum(adjustvalue.amount) as amt from adjustvalue left join sale on (adjustvalue.tono = sale.invno and adjustvalue.type=15) where adjustvalue.type=15 and adjustvalue.fromno in (select mno from [money] where isAdvancePayment=1 and [money].mdate between #" & Format(sdateFrom, "MM\/dd\/yyyy") & "# and #" & strdtto & "# )  group by fromno"
        ' Adds a zero row for each advance receipt that neither query covers, with no date filter,
        ' so every advance receipt gets an adjusted amount.
        strsql4 = "select mno as tono, 0 as amt from [money]  where [money].mno not in (select distinct tono from (" & SQL & " union " & strsql3 & ")) and [money].isadvancepayment=1 "
        ' Totals the three parts per receipt. For example, 300 from type 11 plus 200 from type 15
        ' gives 500, and a receipt with no adjustments gets 0.
        SQL = "select tono,sum(amt) as amt from (" & SQL & " union all " & strsql3 & " union all " & strsql4 & ") group by tono"

        dttemp2 = pmsFillTable(SQL, asCon)
        strtempstring = ""
        For C = 0 To dttemp2.Rows.Count - 1
            SQL = "insert into temp(dstring1,ddouble1) values ('" & Replace(dttemp2.Rows(C)(0).ToString, "'", "''") & "'," & Convert.ToString(dttemp2.Rows(C)(1), System.Globalization.CultureInfo.InvariantCulture) & ")"
            dtEdate = pmsFillTable(SQL, asCon)
        Next

        ' Advance receipts become invoice-like rows: quantity 1, rate and MRP equal to
        ' AdvanceTaxOnAmount, and zero discounts. This lets pmsCalTaxAmt treat them like sale
        ' lines.
        strsql = "SELECT "
        strsql = strsql & " [money].mno as invno , "
        strsql = strsql & " [money].mdate as invdate  , "
        strsql = strsql & " moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, "
        strsql = strsql & " StateMaster.StateName, [money].AdvanceAmount,"
        strsql = strsql & " [money].ProductCode as ProductCode, "
        strsql = strsql & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,"
        strsql = strsql & "1 AS QUANTITY, "
        strsql = strsql & " 0 as freequantity,"
        strsql = strsql & " [money].TaxPlanAdvance as taxper, "
        strsql = strsql & " [money].AdvanceTaxAmount as tax,[money].AdvanceTaxOnAmount ,[money].AdvanceTaxOnAmount AS RATE,[money].AdvanceTaxOnAmount AS MRP, "
        strsql = strsql & "  '' as orderno, Null as orderdate, 0 as discountper, 0 as discountrs, 0 as DisForNet,0 as StateType ,temp.ddouble, temp.dinteger"
        strsql = strsql & " FROM ((((([money] LEFT JOIN moneydetail ON [money].mno = moneydetail.mno)"
        strsql = strsql & " LEFT JOIN product ON [money].ProductCode = product.pno1) "
        strsql = strsql & " LEFT JOIN party ON moneydetail.pcode = party.pcode)"
        strsql = strsql & " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)"
        ' temp is joined twice: once by plan name for the rate (ddouble) and gsttype (dinteger),
        ' and once as tmp1 by receipt number for the adjusted amount.
        strsql = strsql & " LEFT JOIN temp ON  [money].TaxPlanAdvance = temp.dstring) LEFT JOIN temp as tmp1 ON [money].mno = tmp1.dstring1 "
        ' Keeps only credit-side advance receipts dated within cdt1 to cdt2 whose amount still
        ' exceeds what has been adjusted, excluding gsttype 4 plans.
        strsql = strsql & " where [money].isAdvancePayment=1 and moneydetail.acctype='Cr' and [money].AdvanceAmount > tmp1.ddouble1 and "
        strsql = strsql & " [money].mdate between #" & strdtFrom & "# and #" & strdtto & "# and temp.dinteger <> 4 "
        ' Sorting by state and then rate keeps each state-and-rate group contiguous, which both
        ' loops below rely on.
        dttemp2 = pmsFillTable(strsql & " ORDER by StateMaster.STATECODE,StateMaster.StateName,temp.ddouble,TaxPlanAdvance", asCon)

        Dim StrGSTNo, Strsplygstno As String
        Dim Dorder, DisabledPartyCode As String

        StrGSTNo = ""
        Strsplygstno = ""
        Dorder = ""
        DisabledPartyCode = ""
        strtempstring1 = ""
        strtempstring = ""
        year1 = 0
        sc = 0
        sauto = 0
        taxper = 0
        sa1 = 0
        sadv = 0
        sa2 = 0
        gtax = 0
        gadvrecovery = 0
        gsadv = 0
        gsadv1 = 0
        ' Adds one dtMain row per contiguous group, compared case-insensitively. The key always
        ' contains a space, so it never equals the starting "" and the first record always opens a
        ' row.
        For ni = 0 To dttemp2.Rows.Count - 1
            strtempstring1 = dttemp2.Rows(ni)("StateName").ToString & " " & dttemp2.Rows(ni)("ddouble")
            If UCase(strtempstring1) <> UCase(strtempstring) Then
                drNew = dtMain.NewRow()
                dtMain.Rows.Add(drNew)
            End If
            strtempstring = dttemp2.Rows(ni)("StateName").ToString & " " & dttemp2.Rows(ni)("ddouble")
        Next

        strtempstring1 = ""
        strtempstring = ""
        ' Starting at 2 means the first group's increment lands on row 3, the first row after the
        ' headers.
        xi = 2
        For ni = 0 To dttemp2.Rows.Count - 1
            strtempstring1 = dttemp2.Rows(ni)("StateName").ToString & " " & dttemp2.Rows(ni)("ddouble")
            If UCase(strtempstring1) <> UCase(strtempstring) Then
                xi = xi + 1
                ' The group accumulators restart for each new state-and-rate row. gtax and sa1
                ' carry on as grand totals.
                gsadv1 = 0
                gsadv = 0
                gadvrecovery = 0
            End If
            strtempstring = dttemp2.Rows(ni)("StateName").ToString & " " & dttemp2.Rows(ni)("ddouble")
            sa2 = 0
            ' The place of supply is written only when both parts are present, as in
            ' "27-Maharashtra".
            If Not IsDBNull(dttemp2.Rows(ni)("StateCode")) And Not IsDBNull(dttemp2.Rows(ni)("StateName")) Then
                dtMain.Rows(xi)(0) = dttemp2.Rows(ni)("StateCode") & "-" & dttemp2.Rows(ni)("StateName")
            End If
            ' Column 3 holds the running sum of AdvanceTaxOnAmount within the group. For example,
            ' 1000 and 500 give "1500.00".
            gadvrecovery = gadvrecovery + Val(dttemp2.Rows(ni)("AdvanceTaxOnAmount"))
            dtMain.Rows(xi)(3) = Format(gadvrecovery, "########0.00")

            gtax = gtax + Val(dttemp2.Rows(ni)("AdvanceTaxOnAmount"))
            Dim ProdType As String
            Dim SendTaxableValue As Double
            ProdType = ""
            SendTaxableValue = 0
            ' Both parts come from the query's constant zero columns, so this is 0.
            SendTaxableValue = dttemp2.Rows(ni)("discountrs") + dttemp2.Rows(ni)("DisForNet")
            Dim taxAmount As Double = pmsCalTaxAmt(asCon, dttemp2.Rows(ni)("taxper"), dttemp2.Rows(ni)("quantity"), dttemp2.Rows(ni)("rate"), dttemp2.Rows(ni)("mrp"), dttemp2.Rows(ni)("freequantity"), dttemp2.Rows(ni)("discountper"), 0, 0, 0, SendTaxableValue, ProdType,
                                     dttaxplan, dtTaxPlanStructure, "PMS", 0, Nothing)

            Dim TaxableValue, taxRage As Double
            TaxableValue = 0
            taxRage = 0

            ' ProdType is read after the call as entries separated by "|PMS|". Each entry is a ";"
            ' list in which field 0 is a rate, field 1 an amount, field 2 a cess amount, field 3 a
            ' party code, field 5 a type code and field 6 a percentage.
            If ProdType <> "" Then
                Dim arrProdwiseTax() As String
                arrProdwiseTax = Split(ProdType, "|PMS|")
                For k = 0 To arrProdwiseTax.Length - 1
                    arrTaxValues = Split(arrProdwiseTax(k), ";")
                    Dim strPartyNm As String = ""
                    strPartyNm = asFilterParty(dtparty, CLng(Val(arrTaxValues(3))))

                    TaxableValue = TaxableValue + Val(arrTaxValues(1))
                    If taxRage = 0 Then
                        taxRage = Val(arrTaxValues(0))
                    End If
                    If Val(arrTaxValues(6)) > 0 Then
                        ' A positive field 6 is shown as its complement. For example, 35 gives
                        ' "65.00".
                        dtMain.Rows(xi)(1) = Format(100 - Val(arrTaxValues(6)), "#######0.00")
                    End If
                    ' Val("") is 0, so an empty type code is checked separately here and excluded
                    ' below, where it would otherwise count as type 0.
                    If arrTaxValues(5) = "" Then
                        dtMain.Rows(xi)(2) = ("0.00")
                    End If
                    ' For types 0, 2 and 4, field 1 amounts accumulate in sa2, which is reset for
                    ' each receipt row. Type 1 shows its own field 1 amount instead.
                    If (Val(arrTaxValues(5)) = 0 Or Val(arrTaxValues(5)) = 2 Or Val(arrTaxValues(5)) = 4) And arrTaxValues(5) <> "" Then
                        sa2 = sa2 + Val(arrTaxValues(1))
                        dtMain.Rows(xi)(2) = Format(sa2, "#######0.00")
                    Else
                        If (Val(arrTaxValues(5)) = 1) Then
                            dtMain.Rows(xi)(2) = Format(Val(arrTaxValues(1)), "#######0.00")
                        End If
                    End If
                    If arrTaxValues(5) <> "" Then
                        ' Types 3 and 4 add field 2 to the group's cess in column 4 and to the
                        ' grand cess sa1.
                        If (Val(arrTaxValues(5)) = 4) Or (Val(arrTaxValues(5)) = 3) Then
                            gsadv1 = gsadv1 + Val(arrTaxValues(2))
                            dtMain.Rows(xi)(4) = Format(gsadv1, "#######0.00")
                            sa1 = sa1 + Val(arrTaxValues(2))
                        End If
                    End If
                Next
            End If
        Next
        ' Row 1 is the blank row under the "Total ..." labels. With no matching records, both
        ' totals read "0.00".
        dtMain.Rows(1)(3) = Format(gtax, "#######0.00")
        dtMain.Rows(1)(4) = Format(sa1, "#######0.00")
        gsthsn.Tables.Add(dtMain)
    End Sub
    ''' <summary>
    ''' Creates the five columns the advance tables use. A1 to A4 are placeholder names that keep
    ''' the column names unique.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR55(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For Advance Received (11B)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Adds three fixed rows to the five-column table: total labels in row 0, a blank totals row 1
    ''' and headings in row 2. The prepare step then fills the totals and appends data rows from
    ''' index 3.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR5(ByVal dtAdv As DataTable)
        On Error Resume Next

        Dim drNew As DataRow
        Dim j As Int32
        For j = 0 To 2
            drNew = dtAdv.NewRow()
            dtAdv.Rows.Add(drNew)
        Next
        For j = 0 To 2
            If j = 2 Then
                dtAdv.Rows(j)(0) = "Place Of Supply"
                dtAdv.Rows(j)(1) = "Applicable % of Tax Rate"
                dtAdv.Rows(j)(2) = "Rate"
                dtAdv.Rows(j)(3) = "Gross Advance Received"
                dtAdv.Rows(j)(4) = "Cess Amount"
            Else
                If j = 0 Then
                    dtAdv.Rows(j)(0) = ""
                    dtAdv.Rows(j)(1) = ""
                    dtAdv.Rows(j)(2) = ""
                    dtAdv.Rows(j)(3) = "Total Advance Received"
                    dtAdv.Rows(j)(4) = "Total Cess"
                Else
                    dtAdv.Rows(j)(0) = ""
                    dtAdv.Rows(j)(1) = ""
                    dtAdv.Rows(j)(2) = ""
                    dtAdv.Rows(j)(3) = ""
                    dtAdv.Rows(j)(4) = ""
                End If

            End If

        Next
        drNew = Nothing
    End Sub
    ''' <summary>
    ''' Fills dg with the "ADJ ADV TAX" table, built and shown in the same way as MR_GST5 but
    ''' through the GSTR99, GSTR9 and PrepairGSTR9 builders. It passes the company's year dates and
    ''' does not call pmsLoadGrossGSTR1.
    ''' </summary>
    Public Sub MR_ADVANCEADJUSTED(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
        On Error Resume Next
        Dim dtemp As New DataTable
        Dim dtreport As New DataTable
        Dim dtsummary As New DataTable
        Dim dtCompany As New DataTable

        Dim asCon As New OleDbConnection
        pmsOpenConnection(asCon)

        dtemp = New DataTable
        dtreport = New DataTable
        dtsummary = New DataTable
        dtCompany = New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = pmsFillTable("Select * from company", asCon)

        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()
        dtAdv = New DataTable
        dtAdv.TableName = "ADJ ADV TAX"

        MR_CreateColumnForAdvanceDetailsGSTR99(dtAdv)
        MR_CreateColumnForAdvanceDetailsGSTR9(dtAdv)
        MR_PrepairDataTableWithqueryGSTR9(dtAdv, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), asCon)

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv
        ' This layout addresses columns 0 to 4 and rows 0 to 2. Under On Error Resume Next, any
        ' index the table lacks is skipped.
        If mrflag Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""

            dg.Columns(0).Width = 140
            dg.Columns(1).Width = 70
            dg.Columns(2).Width = 50
            dg.Columns(3).Width = 150
            dg.Columns(4).Width = 90

            dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        asCon.Close()
    End Sub

End Module
