' Builds the data behind a GSTR1 return for a period the user picks, over one OleDb connection
' that every query here shares. Sale rows go into dtMain and the dg grid, and advance receipts go
' into dtAdvancePayment and the dg1 grid; TP decides which of these run. Both tables, with the tax
' plan, structure, party and company tables, go into dsGSTR1. DefaultView row filters then slice
' dtMain and dtAdvancePayment into separately named tables in dsGSTR1Print. A unioned query adds a
' per-document-kind count table. P_Dt1 and P_Dt2 must be set before any query, and the company
' table needs at least one row before the state-code filters run.
Imports System.Data.OleDb
Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form

    Public Sub pmsGSTR1_280817(frm1 As Object, TP As String, Optional Tag As Integer = 1)
        ' A statement that raises an error ends the build with its message; the grids are still
        ' locked and the connection closed.
        On Error GoTo DataFailed
        ' A DateTime set to Nothing holds DateTime.MinValue, not a null; both dates are
        ' overwritten from cdt1 and cdt2 once the dialog is accepted.
        Dim MyFirstDate As DateTime : MyFirstDate = Nothing
        Dim MyToDate As DateTime : MyToDate = Nothing
        Dim flage1 As Boolean
        Dim Str1 = ""
        Call Sk_CallDateDialog(flage1)
        ' When flage1 comes back True, the method leaves before any connection is opened, so
        ' DataDone's cleanup is not needed.
        If flage1 = True Then Exit Sub
        ' The escaped slash keeps a literal "/" whatever the culture's date separator is. The
        ' value is placed between # marks in Jet SQL, which reads month first, so 5 March 2021
        ' becomes 03/05/2021.
        P_Dt1 = Format(cdt1, "MM\/dd\/yyyy")
        P_Dt2 = Format(cdt2, "MM\/dd\/yyyy")
        MyFirstDate = cdt1
        MyToDate = cdt2
        Dim db1 As New OleDb.OleDbConnection
        ' db1 serves every query below and is closed only at DataDone, on both the normal path and
        ' the error path.
        Call pmsOpenConnection(db1)
        dtTaxPlan = New DataTable
        dtTaxStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = pmsFillTable("Select * from company", db1)

        dtTaxPlan = pmsFillTable("Select * from taxplan", db1)
        dtTaxStructure = pmsFillTable("select * from taxplanstructure", db1)
        dtParty = pmsFillTable("select * from Party", db1)
        dtCompany = pmsFillTable("select * from Company", db1)

        ' The null-conditional calls let the first run, when dtMain is still Nothing, pass
        ' straight to creating a fresh table.
        dtMain?.Clear()
        dtMain?.Columns.Clear()
        dtMain?.Dispose()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        dorlelioLoadGrossGSTR1(db1, MyFirstDate, MyToDate)

        Call asCreateColumnForDetailsGSTR1(dtMain)
        ' When TP is "AT", the sale query and the dg rebinding are skipped, so dg keeps whatever
        ' it showed before.
        If TP <> "AT" Then '20208225
            Call asPrepairDataTableWithqueryGSTR1(dtMain, TP, MyFirstDate, MyToDate, db1, 0)
            ' The grid is unbound first because clearing Rows on a data-bound DataGridView raises
            ' an exception.
            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            dg.DataSource = dtMain
        End If

        ' dtAdvancePayment is made anew on every run, and in every other case it keeps no rows,
        ' because it is still added to the datasets and filtered further down.
        dtAdvancePayment?.Clear()
        dtAdvancePayment?.Columns.Clear()
        dtAdvancePayment?.Dispose()
        dtAdvancePayment = New DataTable
        dtAdvancePayment.TableName = "AdvancePaymentTable"

        Call asCreateColumnForAdvanceDetailsGSTR1(dtAdvancePayment)
        ' Only "ALL" and "AT" fill the advance table; every other TP clears dg1 and hides its
        ' panel.
        If TP = "ALL" Or TP = "AT" Then
            Call asPrepairDataTableWithqueryAdvanceGSTR1(dtAdvancePayment, TP, MyFirstDate, MyToDate, db1)
            dg1.DataSource = Nothing
            dg1.Rows.Clear()
            dg1.Columns.Clear()
            dg1.DataSource = dtAdvancePayment
            ' A SplitContainer cannot have both panels collapsed, so collapsing one panel shows
            ' the other. "AT" leaves only panel 2 visible, and "ALL" shows both.
            If SplitContainer1.Panel1Collapsed Then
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

        ' Names are set before the tables are added, and the print report and later code look
        ' tables up by these names.
        dtTaxPlan.TableName = "TaxPlan"
        dtTaxStructure.TableName = "TaxStructure"
        dtParty.TableName = "Party"
        dtCompany.TableName = "Company"
        ' Clearing first releases the tables from the previous run, since a DataSet rejects two
        ' tables with the same name. dtHeader is added as it stands, because this method never
        ' builds it.
        dsGSTR1.Tables.Clear()
        dsGSTR1.Tables.Add(dtMain)
        dsGSTR1.Tables.Add(dtAdvancePayment)
        dsGSTR1.Tables.Add(dtTaxPlan)
        dsGSTR1.Tables.Add(dtTaxStructure)
        dsGSTR1.Tables.Add(dtParty)
        dsGSTR1.Tables.Add(dtCompany)
        dsGSTR1.Tables.Add(dtHeader)
        dsGSTR1Print.Tables.Clear()
        '20210218----------------------------
        Dim dt4A As New DataTable
        Dim dt4B As New DataTable
        Dim dt4C As New DataTable
        Dim dt5 As New DataTable
        Dim dt5B As New DataTable
        Dim dt7A1 As New DataTable
        Dim dt7A2 As New DataTable
        Dim dt7B1 As New DataTable
        Dim dt7B2 As New DataTable
        Dim Dv As DataView
        ' Every slice below reuses dtMain's single DefaultView. Each new RowFilter replaces the
        ' last one, and ToTable copies the rows it shows into a new, independent table that keeps
        ' all of dtMain's columns even when no row matches.
        Dv = dtMain.DefaultView
        ' Table 4A holds sales to parties with a GSTIN, a positive tax rate and OPERATOR 1, whose
        ' category is 0, 1 or unset. ISNULL makes a null GSTIN count as empty.
        Dv.RowFilter = "Documenttype='SALE' and isnull(GSTIN,'')<>'' AND TAXPERCENT>0 AND OPERATOR=1 AND (PRODUCTCATEGORY IN (0,1) OR PRODUCTCATEGORY IS NULL)"
        dt4A = Dv.ToTable
        dt4A.TableName = "tblGSTR1_4A"
        dsGSTR1Print.Tables.Add(dt4A)

        Dv.RowFilter = ""
        Dv = dtMain.DefaultView
        Dv.RowFilter = "Documenttype='PURREVERCE'  and isnull(GSTIN,'')<>'' AND OPERATOR=1"
        dt4B = Dv.ToTable
        dt4B.TableName = "tblGSTR1_4B"
        dsGSTR1Print.Tables.Add(dt4B)

        Dv.RowFilter = ""
        Dv = dtMain.DefaultView
        Dv.RowFilter = "Documenttype='XYZABC' "
        dt4C = Dv.ToTable
        dt4C.TableName = "tblGSTR1_4C"
        dsGSTR1Print.Tables.Add(dt4C)

        Dv.RowFilter = ""
        Dv = dtMain.DefaultView
        ' Table 5A holds sales with no GSTIN and no state tax whose gross is above 250000. For
        ' example, a sale with gross 300000, a null GSTIN and StateTaxAmount 0 lands here.
        Dv.RowFilter = "Documenttype='SALE' AND isnull(GSTIN,'')='' AND GROSS>250000 AND OPERATOR=1 AND StateTaxAmount=0"
        dt5 = Dv.ToTable
        dt5.TableName = "tblGSTR1_5A"
        dsGSTR1Print.Tables.Add(dt5)

        Dv.RowFilter = ""
        Dv = dtMain.DefaultView
        Dv.RowFilter = "Documenttype='XYZABC'"
        dt5B = Dv.ToTable
        dt5B.TableName = "tblGSTR1_5B"
        dsGSTR1Print.Tables.Add(dt5B)

        Dv.RowFilter = ""
        Dv = dtMain.DefaultView
        ' The company's state code is spliced into the filter, so dtCompany.Rows(0) must exist.
        ' With an empty company table, this line raises an error and control jumps to DataFailed.
        Dv.RowFilter = "Documenttype<>'PURREVERCE' AND isnull(GSTIN,'')='' AND TAXPERCENT>0 AND IntegratedTaxAmount=0 AND STATECODE='" & dtCompany.Rows(0).Item("statecode") & "'"
        dt7A1 = Dv.ToTable
        dt7A1.TableName = "tblGSTR1_7A1"
        dsGSTR1Print.Tables.Add(dt7A1)

        Dv.RowFilter = ""
        Dv = dtMain.DefaultView
        Dv.RowFilter = "Documenttype='XYZABC'"
        dt7A2 = Dv.ToTable
        dt7A2.TableName = "tblGSTR1_7A2"
        dsGSTR1Print.Tables.Add(dt7A2)

        Dv.RowFilter = ""
        Dv = dtMain.DefaultView
        ' This filter takes the cases that 5A leaves out, where gross is 250000 or less and the
        ' state code differs from the company's. A gross of exactly 250000 lands here, not in 5A.
        Dv.RowFilter = "Documenttype<>'PURREVERCE' AND TAXPERCENT>0 AND StateTaxAmount=0 AND isnull(GSTIN,'')='' AND GROSS<=250000 AND  STATECODE<>'" & dtCompany.Rows(0).Item("statecode") & "' "
        dt7B1 = Dv.ToTable
        dt7B1.TableName = "tblGSTR1_7B1"
        dsGSTR1Print.Tables.Add(dt7B1)

        Dv.RowFilter = ""
        Dv = dtMain.DefaultView
        Dv.RowFilter = "Documenttype='PURREVERCE-xyz'"
        dt7B2 = Dv.ToTable
        dt7B2.TableName = "tblGSTR1_7B2"
        dsGSTR1Print.Tables.Add(dt7B2)

        Dim Dths As New DataTable
        Dv.RowFilter = ""
        Dv = dtMain.DefaultView
        ' The HSN table takes every SALE row, with no tax or GSTIN condition.
        Dv.RowFilter = "Documenttype='SALE'"
        Dths = Dv.ToTable
        Dths.TableName = "HSN"
        dsGSTR1Print.Tables.Add(Dths)
        Dths.Dispose()

        Dim dtnilrated As New DataTable
        dtnilrated = MR_PrepairDataTableWithqueryGSTR8_Rpt(db1)
        dtnilrated.TableName = "nilrated"
        dsGSTR1Print.Tables.Add(dtnilrated)
        '------------------------------------------------------
        Dim dtbillseries As New DataTable
        Dim dtbillseries_rep As New DataTable
        ' When BillSeries has rows, the outward-invoice row is built per series. Otherwise, a
        ' single query over all sales in the period is used.
        dtbillseries = pmsFillTable("Select * from BillSeries", db1)
        Dim inum1 As String = ""
        Dim inum2 As String = ""
        Dim invcount As Object = ""
        Dim invcancel As Object = ""
        If dtbillseries.Rows.Count > 0 Then
            dtbillseries_rep = pmsFillTable("SELECT BillSeries.SeriesName, min(sale.CSNO) as no1,max(sale.CSNO) as no2 FROM BillSeries INNER JOIN sale ON BillSeries.SeriesName = sale.SeriesName where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# group by BillSeries.SeriesName", db1)
            ' Values are joined with "$" in the order the grouped rows come back. For example,
            ' series A with CSNO 1 to 20 and series B with 5 to 9 give inum1 "A1$B5" and inum2
            ' "A20$B9".
            For i = 0 To dtbillseries_rep.Rows.Count - 1
                If inum1 = "" Then
                    inum1 = dtbillseries_rep.Rows(i).Item("SeriesName").ToString & dtbillseries_rep.Rows(i).Item("no1").ToString
                Else
                    inum1 = inum1 & "$" & dtbillseries_rep.Rows(i).Item("SeriesName").ToString & dtbillseries_rep.Rows(i).Item("no1").ToString
                End If
                If inum2 = "" Then
                    inum2 = dtbillseries_rep.Rows(i).Item("SeriesName").ToString & dtbillseries_rep.Rows(i).Item("no2").ToString
                Else
                    inum2 = inum2 & "$" & dtbillseries_rep.Rows(i).Item("SeriesName").ToString & dtbillseries_rep.Rows(i).Item("no2").ToString
                End If
                ' dtbillseries is reused for each count query, which is harmless because the loop
                ' walks dtbillseries_rep. Single quotes in the series name are doubled so the SQL
                ' literal stays closed.
                Str1 = "select count(invno) as inv from sale where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and seriesname='" & Replace(dtbillseries_rep.Rows(i).Item("SeriesName").ToString, "'", "''") & "'"
                dtbillseries = pmsFillTable(Str1, db1)
                ' invcount is declared As Object but starts as "", so the comparison with "" acts
                ' as a string test on the first pass.
                If invcount = "" Then
                    invcount = dtbillseries.Rows(0).Item("inv").ToString
                Else
                    invcount = invcount & "$" & dtbillseries.Rows(0).Item("inv").ToString
                End If
                Str1 = "select count(cancel) as inv from sale where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and seriesname='" & Replace(dtbillseries_rep.Rows(i).Item("SeriesName").ToString, "'", "''") & "' and cancel='Y'"
                dtbillseries = pmsFillTable(Str1, db1)
                If invcancel = "" Then
                    invcancel = dtbillseries.Rows(0).Item("inv").ToString
                Else
                    invcancel = invcancel & "$" & dtbillseries.Rows(0).Item("inv").ToString
                End If
            Next i
            ' Selecting TOP 1 from temp3 turns the assembled strings into exactly one row. temp3
            ' is refilled with a single row below, before this text is run.
            Str1 = "select top 1 'Invoices for outward supply' as NatureOfDocument,'" & Replace(inum1, "'", "''") & "' as SrFrom,'" & Replace(inum2, "'", "''") & "' as SrTo,'" & invcount & "'as TotalNo,'" & invcancel & "' as Cancelled FROM temp3"
        Else
            ' Min and Max over a period with no sales return nulls, but the aggregate still yields
            ' one row.
            Str1 = "SELECT 'Invoices for outward supply' as NatureOfDocument, min(csno) as SrFrom, max(csno) as SrTo,(select count(invno) from sale where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# ) as TotalNo , " & _
                "(select count(invno) from sale where cancel='Y' and sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as Cancelled from sale where sale.invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        End If



        Dim STR2 As String = ""

        Dim STR3 As String = ""
        Dim STR4 As String = ""
        ' An aggregate with no GROUP BY always returns one row, so Rows(0) exists. no1 and no2 are
        ' null when no reverse-charge journal matches, which is why they are checked with
        ' IsDBNull.
        dtbillseries = pmsFillTable(" SELECT  Min(autoinc) AS no1, Max(autoinc) AS no2  FROM mjournal  where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and mjournal.ReverseChargeBasis=1 and ReverseChargeBasisAmount>0", db1)

        ' Under type inference, both variables are Integer, so the string values read below are
        ' converted on assignment.
        Dim No1 = 0, No2 = 0

        If IsDBNull(dtbillseries.Rows(0).Item("no1")) = False Then No1 = dtbillseries.Rows(0).Item("no1").ToString
        If IsDBNull(dtbillseries.Rows(0).Item("no2")) = False Then No2 = dtbillseries.Rows(0).Item("no2").ToString


        Dim sn3 = "", sn4 = ""
        ' UNION ALL keeps duplicate rows, so two rows come back even when No1 equals No2 and
        ' Rows(1) is always present here.
        If Val(No1) > 0 Then
            dtbillseries = pmsFillTable("SELECT mno from mjournal where autoinc=" & No1 & " union all " & " SELECT mno from mjournal where autoinc= " & No2, db1)
            sn3 = dtbillseries.Rows(0).Item("mno").ToString
            sn4 = dtbillseries.Rows(1).Item("mno").ToString
        End If
        ' One row each is built for purchases (tp 1), vouchers (tp 2) and journal entries (tp 3).
        ' For tp 3, no1 and no2 are the looked-up mno strings, which stay empty rather than null
        ' when no journal matches.
        STR2 = "SELECT '1' as tp, Min(val(purchase.sno)) AS no1, Max(val(purchase.sno)) AS no2," & _
            "(SELECT count(sno) from purchase WHERE purchase.invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and purchase.ReverseChargeBasis=1 ) as tt " & _
            "FROM purchase WHERE purchase.invdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and purchase.ReverseChargeBasis=1 " & _
            "union all " & _
            "SELECT  '2' as tp, Min(val(voucher.mno)) AS no1, Max(val(voucher.mno)) AS no2," & _
            "(SELECT count(mno) from voucher WHERE voucher.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and voucher.ReverseChargeBasis=1 ) as tt " & _
            "FROM voucher WHERE voucher.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and voucher.ReverseChargeBasis=1 " & _
            "union all " & _
            "SELECT  '3' as tp, '" & Replace(sn3, "'", "''") & "' AS no1, '" & Replace(sn4, "'", "''") & "' AS no2,count(mno) as tt from mjournal WHERE mjournal.mdate Between #" & P_Dt1 & "# And #" & P_Dt2 & "# and mjournal.ReverseChargeBasis=1 and ReverseChargeBasisAmount>0 "

        dtbillseries = pmsFillTable(STR2, db1)
        Dim invnum1 As String = ""
        Dim invnum2 As String = ""
        Dim invcount1 As String = ""
        ' Each tp row adds its prefixed value only when no1 is not null. The tp 1 row sets the
        ' string outright, while tp 2 and tp 3 append after a "$". For example, purchases 3 to 8
        ' and vouchers 10 to 12 give invnum1 "PUR-3$VHR-10".
        For i = 0 To dtbillseries.Rows.Count - 1
            If dtbillseries.Rows(i).Item("tp").ToString = "1" And IsDBNull(dtbillseries.Rows(i).Item("no1")) = False Then
                invnum1 = "PUR-" & dtbillseries.Rows(i).Item("no1").ToString
            End If
            If invnum1 = "" Then
                If dtbillseries.Rows(i).Item("tp").ToString = "2" And IsDBNull(dtbillseries.Rows(i).Item("no1")) = False Then
                    invnum1 = "VHR-" & dtbillseries.Rows(i).Item("no1").ToString
                End If

            Else
                If dtbillseries.Rows(i).Item("tp").ToString = "2" And IsDBNull(dtbillseries.Rows(i).Item("no1")) = False Then
                    invnum1 = invnum1 & "$" & "VHR-" & dtbillseries.Rows(i).Item("no1").ToString
                End If
            End If
            If invnum1 = "" Then
                If dtbillseries.Rows(i).Item("tp").ToString = "3" And IsDBNull(dtbillseries.Rows(i).Item("no1")) = False Then
                    invnum1 = "MJRL-" & dtbillseries.Rows(i).Item("no1").ToString
                End If
            Else
                If dtbillseries.Rows(i).Item("tp").ToString = "3" And IsDBNull(dtbillseries.Rows(i).Item("no1")) = False Then
                    invnum1 = invnum1 & "$" & "MJRL-" & dtbillseries.Rows(i).Item("no1").ToString
                End If
            End If


            If dtbillseries.Rows(i).Item("tp").ToString = "1" And IsDBNull(dtbillseries.Rows(i).Item("no2")) = False Then
                invnum2 = "PUR-" & dtbillseries.Rows(i).Item("no2").ToString
            End If
            If invnum2 = "" Then
                If dtbillseries.Rows(i).Item("tp").ToString = "2" And IsDBNull(dtbillseries.Rows(i).Item("no2")) = False Then
                    invnum2 = "VHR-" & dtbillseries.Rows(i).Item("no2").ToString
                End If

            Else
                If dtbillseries.Rows(i).Item("tp").ToString = "2" And IsDBNull(dtbillseries.Rows(i).Item("no2")) = False Then
                    invnum2 = invnum2 & "$" & "VHR-" & dtbillseries.Rows(i).Item("no2").ToString
                End If
            End If
            If invnum2 = "" Then
                If dtbillseries.Rows(i).Item("tp").ToString = "3" And IsDBNull(dtbillseries.Rows(i).Item("no2")) = False Then
                    invnum2 = "MJRL-" & dtbillseries.Rows(i).Item("no2").ToString
                End If
            Else
                If dtbillseries.Rows(i).Item("tp").ToString = "3" And IsDBNull(dtbillseries.Rows(i).Item("no2")) = False Then
                    invnum2 = invnum2 & "$" & "MJRL-" & dtbillseries.Rows(i).Item("no2").ToString
                End If
            End If
            ' Counts are joined only when they are above zero, so a source with no documents adds
            ' nothing to invcount1, even where its range was added above.
            If dtbillseries.Rows(i).Item("tp").ToString = "1" And dtbillseries.Rows(i).Item("tt") > 0 Then
                invcount1 = dtbillseries.Rows(i).Item("tt").ToString
            End If
            If invcount1 = "" Then
                If dtbillseries.Rows(i).Item("tp").ToString = "2" And dtbillseries.Rows(i).Item("tt") > 0 Then
                    invcount1 = dtbillseries.Rows(i).Item("tt").ToString
                End If
            ElseIf dtbillseries.Rows(i).Item("tp").ToString = "2" And dtbillseries.Rows(i).Item("tt") > 0 Then
                invcount1 = invcount1 & "$" & dtbillseries.Rows(i).Item("tt").ToString
            End If
            If invcount1 = "" Then
                If dtbillseries.Rows(i).Item("tp").ToString = "3" And dtbillseries.Rows(i).Item("tt") > 0 Then
                    invcount1 = dtbillseries.Rows(i).Item("tt").ToString
                End If
            ElseIf dtbillseries.Rows(i).Item("tp").ToString = "3" And dtbillseries.Rows(i).Item("tt") > 0 Then
                invcount1 = invcount1 & "$" & dtbillseries.Rows(i).Item("tt").ToString
            End If

        Next
        ' The counts and ranges are passed as literals, with Cancelled fixed at '0' for inward
        ' supplies.
        STR2 = "SELECT TOP 1 'Invoices for inward supply from unregistered person' as NatureOfDocument, '" & Replace(invnum1, "'", "''") & "' AS SrFrom, '" & Replace(invnum2, "'", "''") & "' AS SrTo,'" & invcount1 & "' as TotalNo , '0' as Cancelled FROM temp3 "

        ' These fixed rows give zero figures so that every document kind still appears in the docs
        ' table.
        STR3 = "SELECT top 1 'Revised Invoice' as NatureOfDocument, 0 AS SrFrom, 0 AS SrTo , 0 as TotalNo, '0' as Cancelled FROM temp3"

        ' Debit notes are ranged by CSNO and counted by creditno within the period.
        STR4 = "SELECT 'Debit Note' as NatureOfDocument, Min(debit.CSNO) AS SrFrom, Max(debit.CSNO) AS SrTo , (select count(creditno) from debit where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as TotalNo, '0' as Cancelled FROM debit where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"


        Dim STR5 As String = "SELECT 'Credit Note' as NatureOfDocument, Min(credit.CSNO) AS SrFrom, Max(credit.CSNO) AS SrTo , (select count(creditno) from credit where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as TotalNo, '0' as Cancelled FROM credit where creditdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"
        Dim STR6 As String = "SELECT 'Receipt Voucher' as NatureOfDocument, Min(val([money].csno)) AS SrFrom, Max(val([money].csno)) AS SrTo , (select count(mno) from [money] where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as TotalNo, '0' as Cancelled FROM [money] where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Dim STR7 As String = "SELECT 'Payment Voucher' as NatureOfDocument, Min(val(voucher.mno)) AS SrFrom, Max(val(voucher.mno)) AS SrTo , (select count(mno) from voucher where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#) as TotalNo, '0' as Cancelled FROM voucher where mdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
        Dim STR8 As String = "SELECT top 1 'Refund Voucher' as NatureOfDocument, 0 AS SrFrom, 0 AS SrTo , 0 as TotalNo, '0' as Cancelled FROM temp3"

        ' Challan rows are split by challantype, with 2 labelled job work and 3 supply on
        ' approval.
        Dim STR9 As String = "SELECT 'Delivery Challan for job work' as NatureOfDocument, Min(val(pack.invno)) AS SrFrom, Max(val(pack.invno)) AS SrTo , (select count(invno) from pack where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and challantype=2) as TotalNo, '0' as Cancelled FROM pack where challantype=2 and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
        Dim STR10 As String = "SELECT 'Delivery Challan for supply on approval' as NatureOfDocument, Min(val(pack.invno)) AS SrFrom, Max(val(pack.invno)) AS SrTo , (select count(invno) from pack where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and challantype=3) as TotalNo, '0' as Cancelled FROM pack where challantype=3 and invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#"

        Dim STR11 As String = "SELECT top 1 'Delivery Challan in case of liquid gas' as NatureOfDocument, 0 AS SrFrom, 0 AS SrTo , 0 as TotalNo, '0' as Cancelled FROM temp3"
        Dim STR12 As String = "SELECT top 1 'Delivery Challan in cases other than by way of supply (excluding at S no. 9 to 11)' as NatureOfDocument, 0 AS SrFrom, 0 AS SrTo , 0 as TotalNo, '0' as Cancelled FROM temp3"

        ' temp3 must hold exactly one row before the union below runs, because the TOP 1 constant
        ' rows read from it.
        pmsRunQuery("delete from temp3", db1)
        pmsRunQuery("insert into temp3(InvNo)values('1')", db1)


        ' At this point, Str1 holds the outward-supply query from the BillSeries branch, since the
        ' counting queries' text was replaced there. UNION ALL keeps the rows in this order, and
        ' the column names come from the first select.
        Str1 = "" & Str1 & " union all " & STR2 & " union all " & STR3 & " union all " & STR4 & " union all " & STR5 & " union all " & STR6 & " union all " & STR7 & " union all " & STR8 & " union all " & STR9 & " union all " & STR10 & " union all " & STR11 & " union all " & STR12 & ""
        Dim dt11 As New DataTable
        dt11 = pmsFillTable(Str1, db1)
        dt11.TableName = "docs"
        dsGSTR1Print.Tables.Add(dt11)

        Dim dt11A_1 As New DataTable
        Dim dt11A_2 As New DataTable

        ' dg is bound to dtMain, and a grid bound to a DataTable shows its DefaultView, so the
        ' filter is cleared before moving on to leave dg showing every row.
        Dv.RowFilter = ""
        Dv = dtAdvancePayment.DefaultView
        ' Table 11A_1 holds intra-state advance receipts (MRT) where the party's state matches the
        ' company's and no integrated tax applies.
        Dv.RowFilter = "DocType='MRT' AND CRPARTYSTATECODE='" & dtCompany.Rows(0).Item("statecode") & "' AND IntegratedTaxAmount=0"
        dt11A_1 = Dv.ToTable
        dt11A_1.TableName = "tblGSTR1_11A_1"
        dsGSTR1Print.Tables.Add(dt11A_1)

        Dv.RowFilter = ""
        Dv = dtAdvancePayment.DefaultView
        ' Table 11A_2 holds inter-state advance receipts, where the party's state differs and no
        ' state tax applies.
        Dv.RowFilter = "DocType='MRT' AND CRPARTYSTATECODE<>'" & dtCompany.Rows(0).Item("statecode") & "' AND StateTaxAmount=0"
        dt11A_2 = Dv.ToTable
        dt11A_2.TableName = "tblGSTR1_11A_2"
        dsGSTR1Print.Tables.Add(dt11A_2)
' Both the normal path and the error path reach this label, so the grids are locked and db1 is
' closed either way.
DataDone:
        Call asLockGrid(dg)
        Call asLockGrid(dg1)
        db1.Close()
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' Resume clears the error state and continues at DataDone, so the cleanup runs once after
        ' the message.
        Resume DataDone
    End Sub

End Class
