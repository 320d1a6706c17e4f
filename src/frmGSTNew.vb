' Builds the GSTR-1 data for a date range picked in a dialog. It loads the reference tables over
' one OleDb connection and has helper routines fill the sale and advance tables. Those two tables
' are bound to the grids dg and dg1 and gathered with the reference tables in dsGSTR1. The same
' tables are then cut with DataView row filters into named copies in dsGSTR1Print, and a
' document-summary table is assembled from queries on sales, purchases, vouchers, journals, notes
' and challans. The one connection serves every query and is closed on both the normal and the
' error path, after the grids are locked.
Imports System.Data.OleDb

Partial Public Class frmGSTNew
    Inherits Form

    ' === GSTR-1 BEGIN ===
    Sub pmsGSTR1(frm1 As Object, TP As String, Optional Tag As Integer = 1)
        ' A failing statement ends the run with its message; the grids are still locked and the
        ' connection closed. This sub builds the sale and advance grids, the GSTR-1 dataset and
        ' the print dataset for the dates picked in the dialog. TP "AT" builds only advance rows,
        ' "ALL" builds both, and any other value builds only sale rows.
        On Error GoTo DataFailed
        Dim sqlString As Object, strOutwardDocs As Object
        Dim iFromDt As New DateTime
        Dim iToDt As New DateTime
        ' A True flag from the dialog ends the run before any connection is made, so there is
        ' nothing to close on this path.
        Dim iChk As Boolean = False
        Sk_CallDateDialog(iChk)
        If iChk = True Then
            Exit Sub
        End If
        ' The "\/" escape keeps a literal slash whatever the culture's date separator is. P_Dt1
        ' and P_Dt2 are spliced between # marks as date literals in the SQL built in this sub,
        ' while the DateTime copies below go to the helper routines.
        P_Dt1 = Format(cdt1, "MM\/dd\/yyyy")
        P_Dt2 = Format(cdt2, "MM\/dd\/yyyy")
        iFromDt = cdt1
        iToDt = cdt2

        Dim cn As New OleDbConnection
        ' This one connection is passed to every fill, query and helper call below and is closed
        ' under DataDone.
        pmsOpenConnection(cn)

        dtTaxPlan = New DataTable
        dtTaxStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = pmsFillTable("Select * from company", cn)

        dtTaxPlan = pmsFillTable("Select * from taxplan", cn)
        dtTaxStructure = pmsFillTable("select * from taxplanstructure", cn)
        dtParty = pmsFillTable("select * from Party", cn)
        dtCompany = pmsFillTable("select * from Company", cn)
        ' dtMain is Nothing on the first run, and the ?. operator then skips the clear and
        ' dispose. The fresh table's name is how dsGSTR1 knows it.
        dtMain?.Clear()
        dtMain?.Columns.Clear()
        dtMain?.Dispose()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        ' Runs with the connection and the date range before the sale table gets its columns and
        ' rows.
        dorlelioLoadGrossGSTR1(cn, iFromDt, iToDt)
        ' Columns are made for every TP, so dtMain always has the fields the row filters below
        ' name, even when TP "AT" leaves it without rows.
        asCreateColumnForDetailsGSTR1(dtMain)

        If TP <> "AT" Then
            asPrepairDataTableWithqueryGSTR1(dtMain, TP, iFromDt, iToDt, cn, 0)
            ' The grid is unbound first because a bound DataGridView does not allow its rows to be
            ' cleared directly.
            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            dg.DataSource = dtMain
        End If
        ' The advance table is made anew on every run; only "ALL" and "AT" fill it.
        dtAdvancePayment?.Clear()
        dtAdvancePayment?.Columns.Clear()
        dtAdvancePayment?.Dispose()
        dtAdvancePayment = New DataTable
        dtAdvancePayment.TableName = "AdvancePaymentTable"

        ' Columns are made even when no advance rows follow, so the MRT filters near the end still
        ' find DocType, CRPARTYSTATECODE and the tax columns and just return empty tables.
        asCreateColumnForAdvanceDetailsGSTR1(dtAdvancePayment)
        If TP = "ALL" Or TP = "AT" Then

            asPrepairDataTableWithqueryAdvanceGSTR1(dtAdvancePayment, TP, iFromDt, iToDt, cn)

            dg1.DataSource = Nothing
            dg1.Rows.Clear()
            dg1.Columns.Clear()

            dg1.DataSource = dtAdvancePayment
            ' Only one panel of a SplitContainer can be collapsed at a time. "AT" hides the sale
            ' grid, "ALL" shows both grids, and every other TP hides the advance grid.
            If Me.SplitContainer1.Panel1Collapsed = True Then
                SplitContainer1.Panel1Collapsed = False
            End If
            If TP = "AT" Then
                SplitContainer1.Panel1Collapsed = True

            Else
                SplitContainer1.Panel2Collapsed = False
            End If
        Else
            dg1.DataSource = Nothing
            dg1.Rows.Clear()
            dg1.Columns.Clear()
            SplitContainer1.Panel2Collapsed = True

        End If

        ' Tables.Add refuses two tables with the same name in one DataSet, so each table gets a
        ' distinct name before it is added.
        dtTaxPlan.TableName = "TaxPlan"
        dtTaxStructure.TableName = "TaxStructure"
        dtParty.TableName = "Party"
        dtCompany.TableName = "Company"

        ' dtHeader can be the same object as on the last run. A DataTable
        ' can sit in only one DataSet, so the set is emptied first and re-adding cannot clash with
        ' the last run's tables.
        dsGSTR1.Tables.Clear()
        dsGSTR1.Tables.Add(dtMain)

        dsGSTR1.Tables.Add(dtAdvancePayment)
        dsGSTR1.Tables.Add(dtTaxPlan)
        dsGSTR1.Tables.Add(dtTaxStructure)
        dsGSTR1.Tables.Add(dtParty)
        dsGSTR1.Tables.Add(dtCompany)
        dsGSTR1.Tables.Add(dtHeader)



        ' Each table added below is a separate copy made by DataView.ToTable, with dtMain's
        ' columns and only the matching rows, so later changes to the view do not touch it.
        dsGSTR1Print.Tables.Clear()
        Dim dt_B2B As New DataTable
        Dim dt_CDNR As New DataTable
        Dim dt_CDNUR As New DataTable
        Dim dt_B2C As New DataTable
        Dim dt_TaxOnAdvace As New DataTable
        Dim dt_AdjOfAdvance As New DataTable
        Dim dt_NilRated As New DataTable
        Dim dt_Docs As New DataTable
        Dim dt_RefundVoucher As New DataTable

        ' Grid dg shows dtMain through this same DefaultView, so while a RowFilter is set the grid
        ' also shows only the matching rows. Each filter is cleared with an empty string
        ' afterwards.
        Dim dv As DataView = dtMain.DefaultView()


        'B2B
        dv.RowFilter = "Documenttype='SALE' and isnull(GSTIN,'')<>'' AND TAXPERCENT>0 AND OPERATOR=1 AND (PRODUCTCATEGORY IN (0,1) OR PRODUCTCATEGORY IS NULL)"
        ' Keeps SALE rows with a GSTIN, a TAXPERCENT above zero, OPERATOR 1 and PRODUCTCATEGORY 0,
        ' 1 or null. isnull(GSTIN,'') makes a null GSTIN count as empty, so a SALE row with a null
        ' GSTIN misses this slice but can fit the B2CL or B2CS filters.
        dt_B2B = dv.ToTable()
        dt_B2B.TableName = "tblGSTR1_4A"
        dsGSTR1Print.Tables.Add(dt_B2B)
        dv.RowFilter = ""


        'CDNR
        dv = dtMain.DefaultView()
        dv.RowFilter = "Documenttype='PURREVERCE'  and isnull(GSTIN,'')<>'' AND OPERATOR=1"
        ' Keeps PURREVERCE rows that have a GSTIN and OPERATOR 1.
        dt_CDNR = dv.ToTable()
        dt_CDNR.TableName = "tblGSTR1_4B"
        dsGSTR1Print.Tables.Add(dt_CDNR)
        dv.RowFilter = ""
        'CDNUR
        dv = dtMain.DefaultView()
        dv.RowFilter = "Documenttype='XYZABC' "
        ' Whatever matches, the copy keeps dtMain's full column set under the table name the print
        ' side looks up.
        dt_CDNUR = dv.ToTable
        dt_CDNUR.TableName = "tblGSTR1_4C"
        dsGSTR1Print.Tables.Add(dt_CDNUR)
        dv.RowFilter = ""

        'B2CL
        dv = dtMain.DefaultView()
        ' Keeps unregistered SALE rows above 250000 with no state tax. A row with GROSS 300000
        ' lands here, while one with GROSS exactly 250000 fails GROSS>250000 and, if its STATECODE
        ' differs from the company's, fits the B2CS filter instead.
        dv.RowFilter = "Documenttype='SALE' AND isnull(GSTIN,'')='' AND GROSS>250000 AND OPERATOR=1 AND StateTaxAmount=0"
        dt_B2C = dv.ToTable()
        dt_B2C.TableName = "tblGSTR1_5A"
        dsGSTR1Print.Tables.Add(dt_B2C)
        dv.RowFilter = ""
        'EXP
        dv = dtMain.DefaultView()
        dv.RowFilter = "Documenttype='XYZABC'"
        dt_TaxOnAdvace = dv.ToTable()
        dt_TaxOnAdvace.TableName = "tblGSTR1_5B"
        dsGSTR1Print.Tables.Add(dt_TaxOnAdvace)
        dv.RowFilter = ""

        'B2BCS
        dv = dtMain.DefaultView()
        ' This needs at least one Company row; without one the run ends here with its message.
        dv.RowFilter = "Documenttype<>'PURREVERCE' AND isnull(GSTIN,'')='' AND TAXPERCENT>0 AND IntegratedTaxAmount=0 AND STATECODE='" & dtCompany.Rows(0).Item("statecode") & "'"
        ' Keeps every non-PURREVERCE row with no GSTIN, a tax rate above zero, no integrated tax
        ' and a STATECODE equal to the company's, compared as quoted text.
        dt_AdjOfAdvance = dv.ToTable()
        dt_AdjOfAdvance.TableName = "tblGSTR1_7A1"
        dsGSTR1Print.Tables.Add(dt_AdjOfAdvance)
        dv.RowFilter = ""
        'EXEMPTED
        dv = dtMain.DefaultView()
        dv.RowFilter = "Documenttype='XYZABC'"
        dt_NilRated = dv.ToTable()
        dt_NilRated.TableName = "tblGSTR1_7A2"
        dsGSTR1Print.Tables.Add(dt_NilRated)
        dv.RowFilter = ""
        'B2CS
        dv = dtMain.DefaultView()
        ' Uses the same company state code, compared with <>, for the other-state counterpart
        ' capped at GROSS 250000.
        dv.RowFilter = "Documenttype<>'PURREVERCE' AND TAXPERCENT>0 AND StateTaxAmount=0 AND isnull(GSTIN,'')='' AND GROSS<=250000 AND  STATECODE<>'" & dtCompany.Rows(0).Item("statecode") & "' "
        ' dt_Docs is pointed at a new table further on, but this table stays in dsGSTR1Print under
        ' tblGSTR1_7B1.
        dt_Docs = dv.ToTable()
        dt_Docs.TableName = "tblGSTR1_7B1"
        dsGSTR1Print.Tables.Add(dt_Docs)
        dv.RowFilter = ""
        'B2BCS
        dv = dtMain.DefaultView()
        dv.RowFilter = "Documenttype='PURREVERCE-xyz'"
        dt_RefundVoucher = dv.ToTable()
        dt_RefundVoucher.TableName = "tblGSTR1_7B2"
        dsGSTR1Print.Tables.Add(dt_RefundVoucher)

        Dim dt_HSN_OUTWARD As New DataTable
        dv.RowFilter = ""
        dv = dtMain.DefaultView()
        dv.RowFilter = "Documenttype='SALE'"
        ' Takes every SALE row whatever its GSTIN or tax, for the HSN summary.
        dt_HSN_OUTWARD = dv.ToTable()
        dt_HSN_OUTWARD.TableName = "HSN"
        dsGSTR1Print.Tables.Add(dt_HSN_OUTWARD)
        dt_HSN_OUTWARD.Dispose()

        Dim dt_Nilrate As New DataTable
        dv.RowFilter = ""
        dv = dtMain.DefaultView()
        dv.RowFilter = "Documenttype='SALE' AND OPERATOR=1"
        ' Keeps every SALE row with OPERATOR 1, whatever its tax rate.
        dt_Nilrate = dv.ToTable()
        dt_Nilrate.TableName = "nilrated"

        dsGSTR1Print.Tables.Add(dt_Nilrate)

        Dim dt_billseries As New DataTable
        Dim dt_billseries1 As New DataTable
        ' If any bill series exists, the outward-invoice row is built series by series. Otherwise
        ' it comes from one aggregate over the whole sale table.
        dt_billseries = pmsFillTable("Select * from BillSeries", cn)
        Dim iSerial As String = ""
        Dim iSerial1 As String = ""
        Dim iSql_Total_No As Object
        Dim iSql_Cancel_No As Object
        iSql_Total_No = ""
        iSql_Cancel_No = ""
        Dim dt_mjournal As DataTable
        If dt_billseries.Rows.Count > 0 Then
            ' Gives one row per series with sales in the range, holding the lowest and highest
            ' CSNO. The loop joins name plus number with "$": series A with CSNO 1 to 40 and B
            ' with 5 to 9 give SrFrom "A1$B5" and SrTo "A40$B9".
            dt_billseries1 = pmsFillTable("SELECT BillSeries.SeriesName, min(sale.CSNO) as no1,max(sale.CSNO) as no2 FROM BillSeries INNER JOIN sale ON BillSeries.SeriesName = sale.SeriesName where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# group by BillSeries.SeriesName", cn)
            For i As Integer = 0 To dt_billseries1.Rows.Count - 1
                If iSerial = "" Then
                    iSerial = dt_billseries1.Rows(i).Item("SeriesName").ToString & dt_billseries1.Rows(i).Item("no1").ToString
                Else
                    iSerial = iSerial & "$" & dt_billseries1.Rows(i).Item("SeriesName").ToString & dt_billseries1.Rows(i).Item("no1").ToString
                End If

                If iSerial1 = "" Then
                    iSerial1 = dt_billseries1.Rows(i).Item("SeriesName").ToString & dt_billseries1.Rows(i).Item("no2").ToString
                Else
                    iSerial1 = iSerial1 & "$" & dt_billseries1.Rows(i).Item("SeriesName").ToString & dt_billseries1.Rows(i).Item("no2").ToString
                End If
                ' A COUNT without GROUP BY always returns one row, so Rows(0) exists even for a
                ' count of zero. dt_billseries is reused as scratch, and the counts join with "$"
                ' in the same series order, such as "40$5".
                sqlString = "select count(invno) as inv from sale where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and seriesname='" & Replace(dt_billseries1.Rows(i).Item("SeriesName").ToString, "'", "''") & "'"
                dt_billseries = pmsFillTable(sqlString, cn)
                If iSql_Total_No = "" Then
                    iSql_Total_No = dt_billseries.Rows(0).Item("inv").ToString
                Else
                    iSql_Total_No = iSql_Total_No & "$" & dt_billseries.Rows(0).Item("inv").ToString
                End If

                ' Counts only this series' sales marked cancel='Y' in the range, joined in the
                ' same "$" order as the totals.
                sqlString = "select count(cancel) as inv from sale where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and seriesname='" & Replace(dt_billseries1.Rows(i).Item("SeriesName").ToString, "'", "''") & "' and cancel='Y'"
                dt_billseries = pmsFillTable(sqlString, cn)
                If iSql_Cancel_No = "" Then
                    iSql_Cancel_No = dt_billseries.Rows(0).Item("inv").ToString
                Else
                    iSql_Cancel_No = iSql_Cancel_No & "$" & dt_billseries.Rows(0).Item("inv").ToString
                End If
            Next
            ' Only builds the text here. It runs later inside the union, after temp3 has been
            ' reset to one row, so TOP 1 returns exactly one row carrying the joined lists. Quotes
            ' in series names are doubled.
            strOutwardDocs = "select top 1 'Invoices for outward supply' as NatureOfDocument,'" & Replace(iSerial, "'", "''") & "' as SrFrom,'" & Replace(iSerial1, "'", "''") & "' as SrTo,'" & iSql_Total_No & "'as TotalNo,'" & iSql_Cancel_No & "' as Cancelled FROM temp3"
        Else
            ' Aggregates with no GROUP BY return one row. With no sales in the range, SrFrom and
            ' SrTo come back null and both counts 0.
            strOutwardDocs = "SELECT 'Invoices for outward supply' as NatureOfDocument, min(csno) as SrFrom, max(csno) as SrTo,(select count(invno) from sale where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# ) as TotalNo , " &
            "(select count(invno) from sale where cancel='Y' and sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as Cancelled " &
            "from sale where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        End If

        Dim strDocsQuery As Object = ""
        ' Min and Max over no matching journal entries give a single row of nulls, which leaves
        ' iJNo1 and iJNo2 at 0 and skips the lookup below.
        dt_mjournal = pmsFillTable(" SELECT  Min(autoinc) AS no1, Max(autoinc) AS no2  FROM mjournal  where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and mjournal.ReverseChargeBasis=1 and ReverseChargeBasisAmount>0", cn)
        Dim iJNo1 As Object
        Dim iJNo2 As Object
        iJNo1 = 0
        iJNo2 = 0
        If IsDBNull(dt_mjournal.Rows(0).Item("no1")) = False Then
            iJNo1 = dt_mjournal.Rows(0).Item("no1").ToString
        End If
        If IsDBNull(dt_mjournal.Rows(0).Item("no2")) = False Then
            iJNo2 = dt_mjournal.Rows(0).Item("no2").ToString
        End If
        Dim iJSerial1 As String = ""
        Dim iJSerial2 As String = ""
        If Val(iJNo1) > 0 Then
            ' UNION ALL keeps both rows even when the first and last autoinc are the same entry,
            ' so Rows(1) always exists. A single entry numbered 17 gives the same mno twice.
            dt_mjournal = pmsFillTable("SELECT mno from mjournal where autoinc=" & iJNo1 & " union all  SELECT mno from mjournal where autoinc= " & iJNo2, cn)
            iJSerial1 = dt_mjournal.Rows(0).Item("mno").ToString
            iJSerial2 = dt_mjournal.Rows(1).Item("mno").ToString
        End If
        ' Branch 1 covers reverse-charge purchases, branch 2 reverse-charge vouchers and branch 3
        ' reverse-charge journal entries. Each branch yields one aggregate row, and the outer tt>0
        ' drops any source without documents in the range.
        sqlString = "select tp ,no1,no2,tt from (" &
                    "SELECT '1' as tp, Min(val(purchase.sno)) AS no1, Max(val(purchase.sno)) AS no2,(SELECT count(sno) from purchase WHERE purchase.invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and purchase.ReverseChargeBasis=1 ) as tt " &
                    "FROM purchase WHERE purchase.invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and purchase.ReverseChargeBasis=1 " &
                    "union all " &
                    "SELECT  '2' as tp, Min(val(voucher.mno)) AS no1, Max(val(voucher.mno)) AS no2,(SELECT count(mno) from voucher WHERE voucher.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and voucher.ReverseChargeBasis=1 ) as tt " &
                    "FROM voucher WHERE voucher.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and voucher.ReverseChargeBasis=1 " &
                    "union all " &
                    "SELECT  '3' as tp, '" & Replace(iJSerial1, "'", "''") & "' AS no1, '" & Replace(iJSerial2, "'", "''") & "' AS no2,count(mno) as tt from mjournal " &
                    "WHERE mjournal.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and mjournal.ReverseChargeBasis=1 and ReverseChargeBasisAmount>0 " &
                    " ) as tttt where tt >0 "

        dt_billseries1 = pmsFillTable(sqlString, cn)
        Dim iSrFrom As String = ""
        Dim iSrTo As String = ""
        Dim iSql_SrNo As String = ""
        ' Joins the surviving rows with "$" in the order they come back, prefixed PUR-, VHR- and
        ' MJRL-. Purchases 3 to 8 (tt 4) and journal entries J1 to J2 (tt 2) give "PUR-3$MJRL-J1",
        ' "PUR-8$MJRL-J2" and "4$2".
        For i As Integer = 0 To dt_billseries1.Rows.Count - 1
            If dt_billseries1.Rows(i).Item("tp").ToString = "1" And IsDBNull(dt_billseries1.Rows(i).Item("no1")) = False Then
                iSrFrom = "PUR-" & dt_billseries1.Rows(i).Item("no1").ToString
            End If
            If iSrFrom = "" Then
                If dt_billseries1.Rows(i).Item("tp").ToString = "2" And IsDBNull(dt_billseries1.Rows(i).Item("no1")) = False Then
                    iSrFrom = "VHR-" & dt_billseries1.Rows(i).Item("no1").ToString
                End If
            Else
                If dt_billseries1.Rows(i).Item("tp").ToString = "2" And IsDBNull(dt_billseries1.Rows(i).Item("no1")) = False Then
                    iSrFrom = iSrFrom & "$VHR-" & dt_billseries1.Rows(i).Item("no1").ToString
                End If
            End If
            If iSrFrom = "" Then
                If dt_billseries1.Rows(i).Item("tp").ToString = "3" And IsDBNull(dt_billseries1.Rows(i).Item("no1")) = False Then
                    iSrFrom = "MJRL-" & dt_billseries1.Rows(i).Item("no1").ToString
                End If
            Else
                If dt_billseries1.Rows(i).Item("tp").ToString = "3" And IsDBNull(dt_billseries1.Rows(i).Item("no1")) = False Then
                    iSrFrom = iSrFrom & "$MJRL-" & dt_billseries1.Rows(i).Item("no1").ToString
                End If
            End If

            If dt_billseries1.Rows(i).Item("tp").ToString = "1" And IsDBNull(dt_billseries1.Rows(i).Item("no2")) = False Then
                iSrTo = "PUR-" & dt_billseries1.Rows(i).Item("no2").ToString
            End If
            If iSrTo = "" Then
                If dt_billseries1.Rows(i).Item("tp").ToString = "2" And IsDBNull(dt_billseries1.Rows(i).Item("no2")) = False Then
                    iSrTo = "VHR-" & dt_billseries1.Rows(i).Item("no2").ToString
                End If
            Else
                If dt_billseries1.Rows(i).Item("tp").ToString = "2" And IsDBNull(dt_billseries1.Rows(i).Item("no2")) = False Then
                    iSrTo = iSrTo & "$VHR-" & dt_billseries1.Rows(i).Item("no2").ToString
                End If
            End If
            If iSrTo = "" Then
                If dt_billseries1.Rows(i).Item("tp").ToString = "3" And IsDBNull(dt_billseries1.Rows(i).Item("no2")) = False Then
                    iSrTo = "MJRL-" & dt_billseries1.Rows(i).Item("no2").ToString
                End If
            Else
                If dt_billseries1.Rows(i).Item("tp").ToString = "3" And IsDBNull(dt_billseries1.Rows(i).Item("no2")) = False Then
                    iSrTo = iSrTo & "$MJRL-" & dt_billseries1.Rows(i).Item("no2").ToString
                End If
            End If

            ' The tt column is compared late-bound with 0, and only sources with documents add to
            ' the count list.
            If dt_billseries1.Rows(i).Item("tp").ToString = "1" And dt_billseries1.Rows(i).Item("tt") > 0 Then
                iSql_SrNo = dt_billseries1.Rows(i).Item("tt").ToString
            End If
            If iSql_SrNo = "" Then
                If dt_billseries1.Rows(i).Item("tp").ToString = "2" And dt_billseries1.Rows(i).Item("tt") > 0 Then
                    iSql_SrNo = dt_billseries1.Rows(i).Item("tt").ToString
                End If
            Else
                If dt_billseries1.Rows(i).Item("tp").ToString = "2" And dt_billseries1.Rows(i).Item("tt") > 0 Then
                    iSql_SrNo = iSql_SrNo & "$" & dt_billseries1.Rows(i).Item("tt").ToString
                End If
            End If

            If iSql_SrNo = "" Then
                If dt_billseries1.Rows(i).Item("tp").ToString = "3" And dt_billseries1.Rows(i).Item("tt") > 0 Then
                    iSql_SrNo = dt_billseries1.Rows(i).Item("tt").ToString
                End If
            Else
                If dt_billseries1.Rows(i).Item("tp").ToString = "3" And dt_billseries1.Rows(i).Item("tt") > 0 Then
                    iSql_SrNo = iSql_SrNo & "$" & dt_billseries1.Rows(i).Item("tt").ToString
                End If
            End If
        Next
        ' temp3 must hold exactly one row before strDocsQuery runs, because every "top 1 ... FROM
        ' temp3" branch, including the outward row built per series, needs one row to return.
        pmsRunQuery("delete from temp3", cn)
        pmsRunQuery("insert into temp3(InvNo)values('1')", cn)


        Dim strNatofSalesD1 As Object, strNatofSalesD2 As Object
        Dim strNatofSalesD3 As Object, strNatofSalesD4 As Object
        Dim strNatofSalesD5 As Object, strNatofSalesD6 As Object
        Dim strNatofSalesD7 As Object, strNatofSalesD8 As Object

        ' Puts the inward reverse-charge lists built above into one summary row. Its Cancelled
        ' value is always '0'.
        strNatofSalesD1 = "SELECT TOP 1 'Invoices for inward supply from unregistered person' as NatureOfDocument, '" & Replace(iSrFrom, "'", "''") & "' AS SrFrom, '" & Replace(iSrTo, "'", "''") & "' AS SrTo,'" & iSql_SrNo & "' as TotalNo , '0' as Cancelled FROM temp3 "
        ' Fixed placeholder rows like this one, D7, D10 and D11 give those document kinds a zero
        ' row.
        strNatofSalesD2 = "SELECT top 1 'Revised Invoice' as NatureOfDocument, 0 AS SrFrom, 0 AS SrTo , 0 as TotalNo, '0' as Cancelled FROM temp3"
        ' Each of these aggregates returns one row even with no documents in the range: null
        ' SrFrom and SrTo and a TotalNo of 0.
        strNatofSalesD3 = "SELECT 'Debit Note' as NatureOfDocument, Min(debit.CSNO) AS SrFrom, Max(debit.CSNO) AS SrTo , (select count(creditno) from debit where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as TotalNo, '0' as Cancelled FROM debit where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        strNatofSalesD4 = "SELECT 'Credit Note' as NatureOfDocument, Min(credit.CSNO) AS SrFrom, Max(credit.CSNO) AS SrTo , (select count(creditno) from credit where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as TotalNo, '0' as Cancelled FROM credit where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        strNatofSalesD5 = "SELECT 'Receipt Voucher' as NatureOfDocument, Min(val([money].csno)) AS SrFrom, Max(val([money].csno)) AS SrTo , (select count(mno) from [money] where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as TotalNo, '0' as Cancelled FROM [money] where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        strNatofSalesD6 = "SELECT 'Payment Voucher' as NatureOfDocument, Min(val(voucher.mno)) AS SrFrom, Max(val(voucher.mno)) AS SrTo , (select count(mno) from voucher where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as TotalNo, '0' as Cancelled FROM voucher where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
        strNatofSalesD7 = "SELECT top 1 'Refund Voucher' as NatureOfDocument, 0 AS SrFrom, 0 AS SrTo , 0 as TotalNo, '0' as Cancelled FROM temp3"
        ' Challan rows are split by challantype, 2 here and 3 in D9, and each count uses the same
        ' type and range as its Min and Max.
        strNatofSalesD8 = "SELECT 'Delivery Challan for job work' as NatureOfDocument, Min(val(pack.invno)) AS SrFrom, Max(val(pack.invno)) AS SrTo , (select count(invno) from pack where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and challantype=2) as TotalNo, '0' as Cancelled FROM pack where challantype=2 and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
        Dim strNatofSalesD9 As Object, strNatofSalesD10 As Object
        Dim strNatofSalesD11 As Object

        strNatofSalesD9 = "SELECT 'Delivery Challan for supply on approval' as NatureOfDocument, Min(val(pack.invno)) AS SrFrom, Max(val(pack.invno)) AS SrTo , (select count(invno) from pack where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and challantype=3) as TotalNo, '0' as Cancelled FROM pack where challantype=3 and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        strNatofSalesD10 = "SELECT top 1 'Delivery Challan in case of liquid gas' as NatureOfDocument, 0 AS SrFrom, 0 AS SrTo , 0 as TotalNo, '0' as Cancelled FROM temp3"
        strNatofSalesD11 = "SELECT top 1 'Delivery Challan in cases other than by way of supply (excluding at S no. 9 to 11)' as NatureOfDocument, 0 AS SrFrom, 0 AS SrTo , 0 as TotalNo, '0' as Cancelled FROM temp3"
        ' UNION ALL needs the five columns to line up in every branch. The twelve rows come in
        ' this listed order, starting with outward invoices.
        strDocsQuery = strOutwardDocs &
                    " union all " & strNatofSalesD1 &
                    " union all " & strNatofSalesD2 &
                    " union all " & strNatofSalesD3 &
                    " union all " & strNatofSalesD4 &
                    " union all " & strNatofSalesD5 &
                    " union all " & strNatofSalesD6 &
                    " union all " & strNatofSalesD7 &
                    " union all " & strNatofSalesD8 &
                    " union all " & strNatofSalesD9 &
                    " union all " & strNatofSalesD10 &
                    " union all " & strNatofSalesD11
        dt_Docs = New DataTable
        ' The docs table comes straight from this query, not from a DataView copy.
        dt_Docs = pmsFillTable(strDocsQuery, cn)
        dt_Docs.TableName = "docs"
        dsGSTR1Print.Tables.Add(dt_Docs)

        Dim dt_advmrtype As New DataTable
        dv.RowFilter = ""
        dv = dtAdvancePayment.DefaultView()
        ' Advance MRT rows in the company's own state with no integrated tax go to 11A_1, and MRT
        ' rows from other states with no state tax go to 11A_2. When TP leaves the advance table
        ' empty, both are empty tables with its columns.
        dv.RowFilter = "DocType='MRT' AND CRPARTYSTATECODE='" & dtCompany.Rows(0).Item("statecode") & "' AND IntegratedTaxAmount=0"
        dt_advmrtype = dv.ToTable()
        dt_advmrtype.TableName = "tblGSTR1_11A_1"
        dsGSTR1Print.Tables.Add(dt_advmrtype)
        Dim dt_advmrtype1 As New DataTable
        dv.RowFilter = ""
        dv = dtAdvancePayment.DefaultView()
        dv.RowFilter = "DocType='MRT' AND CRPARTYSTATECODE<>'" & dtCompany.Rows(0).Item("statecode") & "' AND StateTaxAmount=0"
        dt_advmrtype1 = dv.ToTable()
        dt_advmrtype1.TableName = "tblGSTR1_11A_2"
        dsGSTR1Print.Tables.Add(dt_advmrtype1)

        ' LockGrids
DataDone:
        ' Reached both after a normal finish and through Resume from the error handler, so the
        ' grids are locked and the connection is closed either way.
        asLockGrid(dg)
        asLockGrid(dg1)
        cn.Close()
        Exit Sub
DataFailed:
        ' Resume DataDone clears the error and continues at the clean-up, so a failure shows one
        ' message box and the rest of the build is skipped.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        Resume DataDone
    End Sub
    ' === GSTR-1 END ===

End Class
