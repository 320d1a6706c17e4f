' Builds a reverse-charge self-invoice grid from purchase, voucher and journal documents in the
' cdt1–cdt2 date range. A selection dialog picks the document types and the applied/need-to-apply
' mode. Group-by and need-to-apply runs are handed to other report routines. Otherwise one
' document query and one per-day gross query are built for the same rep code, and the two are
' walked side by side by date. Per-item tax comes from pmsCalTaxAmt and is written into the grid
' with day and grand totals. Each document's gross and its day's gross are compared with the
' configured limit to decide which documents still need a self invoice.
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dg and the caption lbl in place; src 0 shows the selection dialog, and any other value
    ''' skips it so rep and needpritem stay 0.
    ''' </summary>
    Private Sub MR_RCMAPP(ByVal dg As DataGridView, lbl As Label, Optional src As Integer = 0)
        ' Any runtime error makes execution carry on at the next statement, so a failed query or a
        ' missing row does not stop the report; it leaves that step's values unset.
        On Error Resume Next
        Dim PcnDb As New OleDb.OleDbConnection
        ' The one connection opened here serves every query below, including the per-document
        ' queries run inside the loop and the lookups made by pmsCalTaxAmt.
        Call pmsOpenConnection(PcnDb)
        Dim dtRevGrossallw As DataTable = New DataTable
        Dim dtp As DataTable = New DataTable
        Dim dts As DataTable = New DataTable
        Dim dtstepno As DataTable = New DataTable
        Dim dtp1 As DataTable = New DataTable
        Dim dtdocs As DataTable = New DataTable
        Dim dtitems As DataTable = New DataTable
        Dim dtr As DataTable = New DataTable
        Dim dtrr As DataTable = New DataTable
        Dim dtrec As DataTable = New DataTable
        Dim dtbank As DataTable = New DataTable
        Dim dss, percamt, rowrate, rowtaxable, rowsgst, rowcgst, rowigst, rowcess, daytaxable As Double
        Dim r, k, rep, needpritem, daytax, daycount, i, maxLimit, appliedonly, notapply, rowno, dayidx As Integer
        Dim sqlstring, samedate, fromdt, todt, cusopt, cusallcap, cuswidth, cuscol, selfopt, selcap, selwidth, selcol, temp, mdate, prstr, vstr, mstr As String
        Dim TAXPLANDT As New DataTable
        Dim STRUCTUREDT As New DataTable
        Dim partydt As New DataTable
        Dim compydt As New DataTable
        Dim dtgross As New DataTable
        dss = 0
        percamt = 0
        Dim daygross As Double = 0
        daycount = 0
        ' Tax plan and structure tables are read once here and passed to pmsCalTaxAmt for every
        ' item, so the loop does not re-read them per line; the Party table is passed to
        ' asFilterParty.
        TAXPLANDT = pmsFillTable("Select * from taxplan", PcnDb)
        STRUCTUREDT = pmsFillTable("select * from taxplanstructure", PcnDb)
        partydt = pmsFillTable("select * from Party", PcnDb)
        compydt = pmsFillTable("select * from Company", PcnDb)
        ' The gross limit is a configuration value; a document or a day whose gross goes above it
        ' is marked as needing a self invoice.
        dtRevGrossallw = pmsFillTable("select FieldValue1 from parameter2 where FieldName1='GSTREVERSEAPPLYGROSSLIMIT'", PcnDb)
        maxLimit = 0
        ' If the parameter row is missing, maxLimit stays 0, so every positive gross counts as
        ' over the limit; e.g. "5000" becomes 5000.
        If dtRevGrossallw.Rows.Count > 0 Then maxLimit = CInt(Val(dtRevGrossallw.Rows(0)(0).ToString))


        ' The source is detached and rows and columns are cleared so each run rebuilds the grid
        ' from scratch with its own column set.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' Dates are written month-first with literal slashes because they are placed inside #...#
        ' date literals in the Access-style SQL below.
        fromdt = Format(cdt1, "MM\/dd\/yyyy")
        todt = Format(cdt2, "MM\/dd\/yyyy")
        Dim grossttl, revgrossttl, taxablettl, taxttl, sgstttl, cgstttl, igstttl, cessttl, taxwillbettl, dayrevgross, daysgst, daycgst, dayigst, daycess, rowtax, nextrow, startrow, daytaxwillbe As Double
        Dim tpxp, tpxv, tpxm As String
        Dim grandcount As Integer
        Dim needselect As Boolean = False

        ' Only the src 0 path shows the dialog and sets rep; rep is what picks the SQL branches
        ' further down.
        If src = 0 Then
            needselect = True
        Else
            needselect = False
        End If
        k = 1
        mdate = ""
        temp = ""
        needpritem = 0
        rep = 0
        prstr = ""
        vstr = ""
        mstr = ""

        ' The dialog's first list offers the three document types and its second list offers the
        ' three self-invoice modes; row order in each grid follows the order of these option
        ' strings.
        If needselect Then
            cusopt = "|SL|PURCHASE,|SL|VOUCHER,|SL|MJOURNAL"
            cusallcap = "Select All"
            cuswidth = "1000"
            cuscol = "1"
            selfopt = "|SL|SELF INVOICE APPLIED/NOT APPLIED,SELF INVOICE APPLIED,SELF INVOICE NEED TO APPLY"
            selcap = "Select "
            selwidth = "2000"
            selcol = "1"
            ' The dialog is modal in use: its checkbox grids and Check1 are read right after this
            ' call returns.
            Call JK_ModCusparty.JK_LoadCusparty(cusopt, 1, cusallcap, cuswidth, cuscol, 1, PcnDb, 0, "", "Group By", selfopt, 1, selcap, selwidth, selcol, 2, PcnDb, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' A closed-without-choosing dialog ends the report with the grid left empty.
            If JK_FrmCusparty.JK_Close = True Then
                Exit Sub
            End If
            needpritem = 0
            ' Check1 is the "Group By" option; when ticked, the grouped report replaces everything
            ' below.
            If JK_FrmCusparty.Check1.Checked = True Then
                needpritem = 1
            Else
                needpritem = 0
            End If
            ' rep is a sum of flags taken from the three ticks: purchase 4, voucher 2, journal 1,
            ' so 7 means all three and 5 means purchase plus journal.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        'Pur-Vh-MJL
                        rep = 7
                    Else
                        'Pur-Vh
                        rep = 6
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        'Pur-MJL
                        rep = 5
                    Else
                        'PUR
                        rep = 4
                        lbl.Text = "Report: GSTR-1 >SELF INVOICE REPORT FOR PURCHASE"
                    End If
                End If
            Else
                If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        'Vh-MJL
                        rep = 3
                    Else
                        rep = 2
                        lbl.Text = "Report: GSTR-1 >SELF INVOICE REPORT FOR VOUCHER"
                        'Vh
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                        'MJL
                        rep = 1
                    Else
                        ' With no type ticked, rep falls back to 7, the same as all three types.
                        rep = 7
                    End If
                End If
            End If
        End If
        ' appliedonly narrows the document query to documents already marked ReverseChargeBasis=1;
        ' notapply is only reset here.
        appliedonly = 0
        notapply = 0
        ' The grouped and need-to-apply views are built by their own routines with the same rep
        ' and limit; the need-to-apply path returns at once and leaves the dialog open here.
        If needpritem = 1 Then
            MR_RCMAPPGROUPBY(dg, rep, maxLimit, lbl)
        Else
            ' DataGridView2 row 1 is "applied" and row 2 is "need to apply"; row 0 (both) leaves
            ' appliedonly at 0.
            If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                appliedonly = 1
            ElseIf JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True Then
                MR_RCMAPPNEED(dg, rep, maxLimit, lbl)
                Exit Sub
            End If
            ' The dialog is closed only after both of its grids have been read.
            JK_FrmCusparty.Close()
            Dim dtdaygross As New DataTable
            Dim curdate, lastdate As DateTime
            Dim j As Integer
            Dim needapply As Boolean = False
            j = 0
            selfopt = ""
            curdate = DateTime.MinValue
            lastdate = DateTime.MinValue

            ' Seventeen columns are addressed later by index 0 to 16, so adding or reordering a
            ' column shifts every Cells(n) write below.
            dg.Columns.Add("1", "INVDATE")
            dg.Columns.Add("2", "INVNO")
            dg.Columns.Add("3", "PRODUCT")
            dg.Columns.Add("4", "HSN")
            dg.Columns.Add("5", "GROSS")
            dg.Columns.Add("6", "SELF INV APPLIED")
            dg.Columns.Add("7", "NEED TO APPLY")
            dg.Columns.Add("8", "REV GROSS")
            dg.Columns.Add("9", "TAXABLE AMT")
            dg.Columns.Add("10", "TAX AMT")
            dg.Columns.Add("11", "TAX")
            dg.Columns.Add("12", "RATE")
            dg.Columns.Add("13", "IGST")
            dg.Columns.Add("14", "CGST")
            dg.Columns.Add("15", "SGST")
            dg.Columns.Add("16", "CESS")
            dg.Columns.Add("17", "TAX WILL BE")

            ' Row 0 is created up front because each document writes into the current row first
            ' and adds the next row only as it goes.
            dg.Rows.Add()
            grossttl = 0
            revgrossttl = 0
            taxablettl = 0
            taxttl = 0
            sgstttl = 0
            cgstttl = 0
            igstttl = 0
            cessttl = 0
            taxwillbettl = 0
            daytaxable = 0
            daysgst = 0
            daycgst = 0
            dayigst = 0
            daycess = 0
            dayrevgross = 0
            daytax = 0
            rowtax = 0
            daytaxwillbe = 0
            prstr = ""
            vstr = ""
            mstr = ""
            tpxp = ""
            tpxv = ""
            tpxm = ""
            ' The applied filter is added only to the document queries; the per-day gross queries
            ' further down carry no such filter, so day totals still count every document of that
            ' date.
            If appliedonly = 1 Then
                tpxp = " and purchase.ReverseChargeBasis=1"
                tpxv = " and voucher.ReverseChargeBasis=1"
                tpxm = " and mjournal.ReverseChargeBasis=1"
                lbl.Text = "REPORT FOR SELF INVOICE APPLIED "
            End If
            ' Each of the three document queries returns the same nine columns, with doctype P, V
            ' or M, so they can be joined with union all and read by column name in the loop; only
            ' parties with an empty or null bstno are included.
            prstr = "select distinct 'P' as doctype,purchase.sno,purchase.sno as csno,purchase.sdate,purchase.pcode,party.pname,purchase.ReverseChargeBasis,purchase.GROSS,purchasedetail.tax from ((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join party on purchase.pcode=party.pcode)left join product on purchasedetail.pno1=product.pno1 where sdate between #" & fromdt & "# and #" & todt & "# " & tpxp & " and purchase.prodtax=0 and (product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null) and (party.bstno='' or party.bstno is null) "
            ' Voucher rows come from debit detail lines of vouchers in state 2, and each debit
            ' line's amount is used as the gross.
            vstr = "select distinct 'V' as doctype,voucher.mno as sno,voucher.csno,voucher.mdate as sdate,voucherdetail.pcode,party.pname,voucher.ReverseChargeBasis,voucherdetail.dramount as gross,voucher.Revprodtax as tax from (((voucher left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join productServe on voucherrevchargedetail.pno1=ProductServe.itemno where voucher.mdate between #" & fromdt & "# and #" & todt & "# " & tpxv & " and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and voucherdetail.acctype='Dr' and voucher.voucherstate=2 "
            ' Journal rows follow the voucher shape, using the journal's autoinc as csno and debit
            ' detail amounts as gross.
            mstr = "select distinct 'M' as doctype,mjournal.mno as sno,mjournal.autoinc as csno,mjournal.mdate as sdate,mjournaldetail.pcode,party.pname,mjournal.ReverseChargeBasis,mjournaldetail.dramount as gross,mjournal.Revprodtax as tax from (((mjournal left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join productServe on mjournalrevchargedetail.pno1=ProductServe.itemno where mjournal.mdate between #" & fromdt & "# and #" & todt & "# " & tpxm & " and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and mjournaldetail.acctype='Dr' "
            sqlstring = ""
            ' Each rep value joins the chosen document types and sorts them by date then number,
            ' which the day-break logic in the loop depends on.
            If rep = 7 Then
                If vstr <> "" And mstr <> "" Then
                    sqlstring = prstr & " union all " & vstr & " union all " & mstr & " order by  sdate,sno"
                    If appliedonly <> 1 Then
                        lbl.Text = "SELF INVOICE REPORT "
                    End If
                Else
                    sqlstring = prstr & " order by  purchase.sdate,val( purchase.sno)"
                    If appliedonly <> 1 Then
                        lbl.Text = "SELF INVOICE REPORT FOR PURCHASE "
                    End If
                End If
            ElseIf rep = 6 Then
                If vstr <> "" Then
                    sqlstring = prstr & " union all  " & vstr & " order by  sdate,sno"
                    If appliedonly <> 1 Then
                        lbl.Text = "SELF INVOICE REPORT "
                    End If
                Else
                    sqlstring = prstr & " order by  purchase.sdate,val( purchase.sno)"
                    If appliedonly <> 1 Then
                        lbl.Text = "SELF INVOICE REPORT FOR PURCHASE "
                    End If
                End If
            ElseIf rep = 5 Then
                If mstr <> "" Then
                    sqlstring = prstr & " union all " & mstr & " order by  sdate,sno"
                    If appliedonly <> 1 Then
                        lbl.Text = "SELF INVOICE REPORT  "
                    End If
                Else
                    sqlstring = prstr & " order by  purchase.sdate,val( purchase.sno)"
                    If appliedonly <> 1 Then
                        lbl.Text = "SELF INVOICE REPORT FOR PURCHASE "
                    End If
                End If
            ElseIf rep = 4 Then
                sqlstring = prstr & " order by  purchase.sdate,val( purchase.sno)"
                If appliedonly <> 1 Then
                    lbl.Text = "SELF INVOICE REPORT FOR PURCHASE "
                End If
            ElseIf rep = 3 Then
                If vstr <> "" And mstr <> "" Then
                    sqlstring = vstr & " union all " & mstr & " order by  sdate,sno"
                    If appliedonly <> 1 Then
                        lbl.Text = "SELF INVOICE REPORT "
                    End If
                End If
            ElseIf rep = 2 Then
                If vstr <> "" Then
                    sqlstring = vstr & " order by  voucher.mdate,voucher.csno"
                End If
                If appliedonly <> 1 Then
                    lbl.Text = "SELF INVOICE REPORT FOR VOUCHER "
                End If
            ElseIf rep = 1 Then
                If mstr <> "" Then
                    sqlstring = mstr & " order by  mjournal.mdate,mjournal.autoinc"
                End If
                If appliedonly <> 1 Then
                    lbl.Text = "SELF INVOICE REPORT FOR MJOURNAL "
                End If
            End If
            ' dtdocs holds one row per document (per distinct row of the selected columns), in
            ' date order; it drives the main loop.
            dtdocs = pmsFillTable(sqlstring, PcnDb)

            ' These day queries repeat the document filters but select only date, number and
            ' gross, so they can be summed per date.
            prstr = "select distinct purchase.sdate,purchase.sno,purchase.GROSS from ((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join party on purchase.pcode=party.pcode)left join product on purchasedetail.pno1=product.pno1 where sdate between #" & fromdt & "# and #" & todt & "#  and purchase.prodtax=0 and (product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null) and (party.bstno='' or party.bstno is null) "
            vstr = "select distinct voucher.mdate as sdate,voucher.mno as sno,voucherdetail.dramount as gross from (((voucher left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join productServe on voucherrevchargedetail.pno1=ProductServe.itemno where voucher.mdate between #" & fromdt & "# and #" & todt & "#  and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and voucherdetail.acctype='Dr' and voucher.voucherstate=2 "
            mstr = "select distinct mjournal.mdate as sdate,mjournal.mno as sno,mjournaldetail.dramount as gross from (((mjournal left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join productServe on mjournalrevchargedetail.pno1=ProductServe.itemno where mjournal.mdate between #" & fromdt & "# and #" & todt & "#  and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and mjournaldetail.acctype='Dr' "
            sqlstring = ""
            If rep = 7 Then
                If vstr <> "" And mstr <> "" Then
                    ' The inner group sums gross per document, and the outer group sums those per
                    ' date into fgross; e.g. two documents of 3000 and 4000 on one date give one
                    ' row with fgross 7000.
                    sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & prstr & " union all " & vstr & " union all " & mstr & "  )as dd  group by sdate,sno) as mr group by sdate  order by  sdate"
                Else
                    sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & prstr & ") as dd group by sdate,val(purchase.sno) as mr group by sdate order by  sdate"
                End If
            ElseIf rep = 6 Then
                If vstr <> "" Then
                    sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & prstr & " union all  " & vstr & ") as dd group by sdate,sno) as mr group by sdate order by  sdate"
                Else
                    sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & prstr & ") as dd group by sdate,val(purchase.sno) as mr group by sdate order by  sdate"
                End If
            ElseIf rep = 5 Then
                If mstr <> "" Then
                    sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & prstr & " union all " & mstr & ") as dd group by sdate,sno) as mr group by sdate order by  sdate"
                Else
                    sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & prstr & ") as dd group by sdate,val(purchase.sno) as mr group by sdate order by  sdate"
                End If
            ElseIf rep = 4 Then
                sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & prstr & ") as dd group by sdate,val(purchase.sno) as mr group by sdate order by  sdate"
            ElseIf rep = 3 Then
                If vstr <> "" And mstr <> "" Then
                    sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & vstr & " union all " & mstr & ") as dd group by sdate,sno) as mr group by sdate order by  sdate"
                End If
            ElseIf rep = 2 Then
                If vstr <> "" Then
                    sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & vstr & ") as dd group by sdate,sno) as mr group by sdate order by  sdate"
                End If
            ElseIf rep = 1 Then
                If mstr <> "" Then
                    sqlstring = "select sdate,sum(sgross) as fgross from  (select sdate,sno,sum(gross) as sgross from (" & mstr & ") as dd group by sdate,sno) as mr group by sdate order by  sdate"
                End If
            End If
            ' dtdaygross has one row per date in ascending order, and the loop keeps dayidx on the
            ' row matching the current document's date.
            dtdaygross = pmsFillTable(sqlstring, PcnDb)
            startrow = 0
            nextrow = 0
            rowno = 0
            mdate = ""
            dayidx = 0
            grandcount = 0
            Dim taxdetail As String
            Dim disc, taxamt, taxsum, taxable As Double
            Dim taxparts() As String
            Dim tp As Integer
            Dim fields() As String
            Dim partystate As String
            Dim sqlsno As String
            ' Each document takes one grid row per product line, starting at rowno; the tax
            ' details are then written back over those same rows.
            For i = 0 To dtdocs.Rows.Count - 1
                prstr = ""
                vstr = ""
                ' Single quotes in the document number are doubled so the number can sit inside
                ' the quoted SQL literals below.
                sqlsno = Replace(dtdocs.Rows(i)("sno").ToString, "'", "''")
                curdate = CDate(dtdocs.Rows(i)("sdate"))
                ' A date change closes the previous day: it moves to the next day-gross row,
                ' writes a Day Total row if needed and resets the day sums.
                If curdate <> lastdate Then
                    ' dayidx stays at 0 for the first document and then advances once per new
                    ' date; e.g. documents dated 1st, 1st, 2nd use dayidx 0, 0, 1.
                    If i > 0 And dayidx <= dtdaygross.Rows.Count - 1 Then
                        dayidx = dayidx + 1
                    End If
                    ' A Day Total row is written only when the day had two or more documents; a
                    ' single-document day shows no total row.
                    If daycount > 1 Then
                        dg.Rows(rowno).Cells(2).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(2).Value = Format(lastdate, "dd/MM/yy")
                        dg.Rows(rowno).Cells(3).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(3).Value = "Day Total"
                        dg.Rows(rowno).Cells(4).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(4).Value = Format(Val(daygross), "########0.00")
                        dg.Rows(rowno).Cells(7).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(7).Value = Format(Val(dayrevgross), "########0.00")
                        dg.Rows(rowno).Cells(8).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(8).Value = Format(Val(daytaxable), "########0.00")
                        dg.Rows(rowno).Cells(9).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(9).Value = Format(Val(daytax), "########0.00")
                        dg.Rows(rowno).Cells(14).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(14).Value = Format(Val(daysgst), "########0.00")
                        dg.Rows(rowno).Cells(13).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(13).Value = Format(Val(daycgst), "########0.00")
                        dg.Rows(rowno).Cells(12).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(12).Value = Format(Val(dayigst), "########0.00")
                        dg.Rows(rowno).Cells(15).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(15).Value = Format(Val(daycess), "########0.00")
                        dg.Rows(rowno).Cells(16).Style.BackColor = Color.Yellow
                        dg.Rows(rowno).Cells(16).Value = Format(Val(daytaxwillbe), "########0.00")
                        dg.Rows.Add()
                        rowno = rowno + 1
                    End If
                    ' Day sums are reset on every date change, whether or not a total row was
                    ' written, so they never carry into the next date.
                    daycount = 0
                    daygross = 0
                    daytaxable = 0
                    daysgst = 0
                    daycgst = 0
                    dayigst = 0
                    daycess = 0
                    dayrevgross = 0
                    daytax = 0
                    daytaxwillbe = 0
                End If
                ' Date and prefixed number (PUR-, VHR-, MJRL-) go on the document's first row; the
                ' prefix comes from doctype.
                dg.Rows(rowno).Cells(0).Value = Format(dtdocs.Rows(i)("sdate"), "dd/MM/yy")
                ' The product list query depends on the source: purchase lines use Product, while
                ' voucher and journal reverse-charge lines use ProductServe, and all keep the same
                ' GST category filter.
                If dtdocs.Rows(i)("doctype") = "P" Then
                    dg.Rows(rowno).Cells(1).Value = "PUR-" & dtdocs.Rows(i)("sno")
                    prstr = "select product.pname,product.pno1,product.prodpack from product left join purchasedetail on product.pno1=purchasedetail.pno1 where purchasedetail.sno='" & sqlsno & "' and (product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null)"
                    sqlstring = prstr
                ElseIf dtdocs.Rows(i)("doctype") = "V" Then
                    dg.Rows(rowno).Cells(1).Value = "VHR-" & dtdocs.Rows(i)("sno")
                    vstr = "select ProductServe.itemname as pname,ProductServe.itemno as pno1,ProductServe.prodpack from ProductServe left join voucherrevchargedetail on ProductServe.itemno=voucherrevchargedetail.pno1 where voucherrevchargedetail.sno='" & sqlsno & "'  and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null)"
                    sqlstring = vstr
                ElseIf dtdocs.Rows(i)("doctype") = "M" Then
                    dg.Rows(rowno).Cells(1).Value = "MJRL-" & dtdocs.Rows(i)("sno")
                    mstr = "select ProductServe.itemname as pname,ProductServe.itemno as pno1,ProductServe.prodpack from ProductServe left join mjournalrevchargedetail on ProductServe.itemno=mjournalrevchargedetail.pno1 where mjournalrevchargedetail.sno='" & sqlsno & "'  and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null)"
                    sqlstring = mstr
                End If
                ' Product names and packs fill one row each; each name adds a new grid row, so the
                ' row after the last product is ready for the next document.
                dtitems = pmsFillTable(sqlstring, PcnDb)
                startrow = 0
                ' startrow marks the document's first row and nextrow the row after its product
                ' lines; tax writing returns to startrow, and the next document starts at nextrow.
                nextrow = rowno
                startrow = rowno
                ' A document with no matching products still takes one row, so its gross and flags
                ' have somewhere to go.
                If dtitems.Rows.Count > 0 Then
                    For j = 0 To dtitems.Rows.Count - 1
                        dg.Rows(rowno).Cells(2).Value = dtitems.Rows(j)("pname")
                        dg.Rows(rowno).Cells(3).Value = IIf(IsDBNull(dtitems.Rows(j)("PRODPACK")), "", dtitems.Rows(j)("PRODPACK"))
                        dg.Rows.Add()
                        rowno = rowno + 1
                        nextrow = rowno
                    Next
                Else
                    dg.Rows.Add()
                    rowno = rowno + 1
                    nextrow = rowno
                End If
                ' Returns to the document's first row to write gross and flags beside the first
                ' product.
                rowno = CInt(startrow)
                dg.Rows(rowno).Cells(4).Value = Format(Val(dtdocs.Rows(i)("gross").ToString), "########0.00")
                ' NEED TO APPLY is first set from the day's total alone; e.g. limit 5000 and a day
                ' total of 7000 marks every document of that day Y, even one of 3000.
                If Val(dtdaygross.Rows(dayidx)("fgross").ToString) > maxLimit Then
                    dg.Rows(rowno).Cells(6).Value = "Y"
                End If
                samedate = ""
                If curdate = lastdate Then
                    If samedate = "" Then
                        dss += Val(dtdocs.Rows(i - 1)("gross").ToString)
                    End If
                    samedate = CStr(curdate)
                    dss += Val(dtdocs.Rows(i)("gross").ToString)
                ElseIf curdate <> lastdate Then
                    samedate = ""
                    dss = 0
                End If
                lastdate = CDate(dtdocs.Rows(i)("sdate"))
                needapply = False
                ' Day and grand gross add the document's own gross from dtdocs, not the
                ' reverse-charge amount read later.
                daygross += Val(dtdocs.Rows(i)("gross").ToString)
                grossttl += Val(dtdocs.Rows(i)("gross").ToString)
                ' Tax details are read only when the document or its day is over the limit; other
                ' documents get just their flags in the Else part.
                If Val(dtdocs.Rows(i)("gross").ToString) > Val(maxLimit) Or Val(dtdaygross.Rows(dayidx)("fgross").ToString) > maxLimit Then
                    If Val(dtdocs.Rows(i)("gross").ToString) > Val(maxLimit) Then
                        dg.Rows(rowno).Cells(6).Value = "Y"
                    End If
                    prstr = ""
                    vstr = ""
                    needapply = False
                    ' And binds tighter than Or, so this reads (own gross over And not applied) Or
                    ' (not applied And day over); inside the outer test it is taken for every
                    ' document with ReverseChargeBasis 0.
                    If Val(dtdocs.Rows(i)("gross").ToString) > Val(maxLimit) And Val(dtdocs.Rows(i)("ReverseChargeBasis").ToString) = 0 Or Val(dtdocs.Rows(i)("ReverseChargeBasis").ToString) = 0 And Val(dtdaygross.Rows(dayidx)("fgross").ToString) > maxLimit Then
                        If dtdocs.Rows(i)("doctype") = "P" Then
                            needapply = True
                            prstr = "select PURCHASE.sno,0 as Revprodtax,0 as gross,purchasedetail.qtybilled,purchasedetail.qtyfree,purchasedetail.purchaserate,purchasedetail.mrp,purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, product.PURCHASETAX as taxper,purchase.ReverseChargeBasis from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join product on purchasedetail.pno1=Product.pno1 where purchase.ReverseChargeBasis=0  and (product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null) and purchasedetail.sno='" & sqlsno & "'"
                            sqlstring = prstr
                        ElseIf dtdocs.Rows(i)("doctype") = "V" Then
                            needapply = True
                            vstr = "select voucherrevchargedetail.sno,0 as Revprodtax,0 as gross,voucherrevchargedetail.quantity as qtybilled,voucherrevchargedetail.freequantity as qtyfree,voucherrevchargedetail.purchaserate,voucherrevchargedetail.mrp,voucherrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, voucherrevchargedetail.taxplan as taxper,voucher.ReverseChargeBasis from (voucher left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)left join productServe on voucherrevchargedetail.pno1=ProductServe.itemno  where voucher.ReverseChargeBasis=0 and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and voucherrevchargedetail.sno='" & sqlsno & "' "
                            sqlstring = vstr
                        End If
                    ElseIf Val(dtdocs.Rows(i)("gross").ToString) > Val(maxLimit) Or Val(dtdocs.Rows(i)("ReverseChargeBasis").ToString) = 1 Then
                        If dtdocs.Rows(i)("doctype") = "P" Then
                            prstr = "select purrevchargedetail.sno,purchase.Revprodtax,purchase.ReverseChargeBasisAmount as gross,purrevchargedetail.quantity as qtybilled,purrevchargedetail.freequantity as qtyfree,purrevchargedetail.purchaserate,purrevchargedetail.mrp,purrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, purrevchargedetail.taxplan as taxper,purchase.ReverseChargeBasis  from (purchase left join purrevchargedetail on purchase.sno=purrevchargedetail.sno)left join product on purrevchargedetail.pno1=Product.pno1 where purchase.ReverseChargeBasis=1  and (product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null) and purrevchargedetail.sno='" & sqlsno & "'"
                            sqlstring = prstr
                        ElseIf dtdocs.Rows(i)("doctype") = "V" Then
                            vstr = "select voucherrevchargedetail.sno,voucher.Revprodtax,voucher.ReverseChargeBasisAmount as gross,voucherrevchargedetail.quantity as qtybilled,voucherrevchargedetail.freequantity as qtyfree,voucherrevchargedetail.purchaserate,voucherrevchargedetail.mrp,voucherrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, voucherrevchargedetail.taxplan as taxper,voucher.ReverseChargeBasis  from (voucher left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)left join productServe on voucherrevchargedetail.pno1=ProductServe.itemno  where voucher.ReverseChargeBasis=1 and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and voucherrevchargedetail.sno='" & sqlsno & "' "
                            sqlstring = vstr
                        ElseIf dtdocs.Rows(i)("doctype") = "M" Then
                            mstr = "select mjournalrevchargedetail.sno,mjournal.Revprodtax,mjournal.ReverseChargeBasisAmount as gross,mjournalrevchargedetail.quantity as qtybilled,mjournalrevchargedetail.freequantity as qtyfree,mjournalrevchargedetail.purchaserate,mjournalrevchargedetail.mrp,mjournalrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, mjournalrevchargedetail.taxplan as taxper,mjournal.ReverseChargeBasis  from (mjournal left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)left join productServe on mjournalrevchargedetail.pno1=ProductServe.itemno where mjournal.ReverseChargeBasis=1 and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and mjournalrevchargedetail.sno='" & sqlsno & "' "
                            sqlstring = mstr
                        End If
                    End If
                    ' dtitems now holds the item lines used for tax; every query returns the same
                    ' columns so the loop below can treat all sources alike.
                    dtitems = pmsFillTable(sqlstring, PcnDb)
                    ' SELF INV APPLIED shows Y when the fetched lines carry a ReverseChargeBasis
                    ' above 0, otherwise N.
                    If Val(dtitems.Rows(0)("ReverseChargeBasis").ToString) > 0 Then
                        dg.Rows(rowno).Cells(5).Value = "Y"
                    Else
                        dg.Rows(rowno).Cells(5).Value = "N"
                    End If
                    ' REV GROSS is taken from the first fetched line, since every line of one
                    ' document carries the same header amount.
                    If dtitems.Rows.Count > 0 Then
                        dg.Rows(rowno).Cells(7).Value = Format(Val(dtitems.Rows(0)("gross").ToString), "########0.00")
                        dayrevgross += Val(dtitems.Rows(0)("gross").ToString)
                        revgrossttl += Val(dtitems.Rows(0)("gross").ToString)
                        rowrate = 0
                        rowtaxable = 0
                        rowsgst = 0
                        rowcgst = 0
                        rowigst = 0
                        rowcess = 0
                        startrow = rowno
                        ' Each fetched line writes its tax onto its own grid row, counting down
                        ' from the document's first row.
                        For r = 0 To dtitems.Rows.Count - 1
                            rowtaxable = 0
                            rowtax = 0
                            taxdetail = ""
                            disc = 0
                            ' The discount queries give 0 for both rupee fields, so disc is 0 for
                            ' every line here.
                            disc = dtitems.Rows(r)("discountrs") + dtitems.Rows(r)("DisForNet")
                            ' pmsCalTaxAmt fills taxdetail through its ByRef argument; the parsing
                            ' below depends on that string, while the returned taxamt is not used
                            ' later.
                            taxamt = pmsCalTaxAmt(PcnDb, dtitems.Rows(r)("taxper"), dtitems.Rows(r)("qtybilled"), dtitems.Rows(r)("purchaserate"), dtitems.Rows(r)("mrp"), dtitems.Rows(r)("qtyfree"), dtitems.Rows(r)("discountper"), 0, 0, 0, disc, taxdetail, TAXPLANDT, STRUCTUREDT, "PMS", 0, Nothing)
                            taxsum = 0
                            taxable = 0
                            rowrate = 0
                            rowtaxable = 0
                            rowsgst = 0
                            rowcgst = 0
                            rowigst = 0
                            rowcess = 0
                            ' An empty taxdetail leaves the taxable and rate columns blank for
                            ' that line, but TAX AMT is still written as 0.0.
                            If taxdetail <> "" Then
                                ' taxdetail holds one part per tax component, split on |PMS|, and
                                ' each part holds fields split on semicolons.
                                taxparts = Split(taxdetail, "|PMS|")
                                For tp = 0 To taxparts.Length - 1
                                    ' Within a part, field 0 is read as the taxable amount, field
                                    ' 1 as the rate, field 2 as the amount, field 3 as a party
                                    ' code for asFilterParty, and field 5 as the kind code.
                                    fields = Split(taxparts(tp), ";")
                                    partystate = ""
                                    partystate = asFilterParty(partydt, CLng(Val(fields(3))))
                                    taxsum += Val(fields(1))
                                    ' Only the first part's taxable is kept, so a line split into
                                    ' SGST and CGST parts counts its taxable once; e.g. parts of
                                    ' 1000 each give 1000, not 2000.
                                    If taxable = 0 Then
                                        taxable = Val(fields(0))
                                    End If
                                    ' Kind 0 goes to SGST, 1 to IGST, 2 to CGST and 4 to CESS; the
                                    ' empty check keeps a missing field 5 (which Val reads as 0)
                                    ' out of SGST.
                                    If Val(fields(5)) = 0 And fields(5) <> "" Then
                                        rowrate += Val(fields(1))
                                        dg.Rows(rowno).Cells(10).Value = dtitems.Rows(r)("taxper")
                                        dg.Rows(rowno).Cells(11).Value = Format(rowrate, "#######0.00")
                                        daysgst += Val(fields(2))
                                        rowsgst += Val(fields(2))
                                        sgstttl += Val(fields(2))
                                        dg.Rows(rowno).Cells(14).Value = Format(rowsgst, "#######0.00")
                                        rowtax += Val(rowsgst)
                                        ' daytax is an Integer and each addition passes through
                                        ' CInt, so the day figure holds whole units; e.g. 0 + 90.4
                                        ' gives 90, then 90 + 90.4 gives 180.
                                        daytax = CInt(daytax + Val(rowsgst))
                                        taxttl += Val(rowsgst)
                                    ElseIf Val(fields(5)) = 1 Then
                                        rowrate += Val(fields(1))
                                        dg.Rows(rowno).Cells(10).Value = dtitems.Rows(r)("taxper")
                                        dg.Rows(rowno).Cells(11).Value = Format(rowrate, "#######0.00")
                                        dayigst += Val(fields(2))
                                        rowigst += Val(fields(2))
                                        igstttl += Val(fields(2))
                                        dg.Rows(rowno).Cells(12).Value = Format(rowigst, "#######0.00")
                                        rowtax += Val(rowigst)
                                        daytax = CInt(daytax + Val(rowigst))
                                        taxttl += Val(rowigst)
                                    ElseIf Val(fields(5)) = 2 Then
                                        rowrate += Val(fields(1))
                                        dg.Rows(rowno).Cells(10).Value = dtitems.Rows(r)("taxper")
                                        dg.Rows(rowno).Cells(11).Value = Format(rowrate, "#######0.00")
                                        daycgst += Val(fields(2))
                                        rowcgst += Val(fields(2))
                                        cgstttl += Val(fields(2))
                                        dg.Rows(rowno).Cells(13).Value = Format(rowcgst, "#######0.00")
                                        rowtax += Val(rowcgst)
                                        daytax = CInt(daytax + Val(rowcgst))
                                        taxttl += Val(rowcgst)
                                    ElseIf Val(fields(5)) = 4 Then
                                        daycess += Val(fields(2))
                                        rowcess += Val(fields(2))
                                        cessttl += Val(fields(2))
                                        dg.Rows(rowno).Cells(15).Value = Format(rowcess, "#######0.00")
                                        rowtax += Val(fields(2))
                                        daytax = CInt(daytax + Val(fields(2)))
                                        taxttl += Val(fields(2))
                                    End If
                                Next
                                ' The line's taxable is added to the day, row and grand sums once,
                                ' after all its parts.
                                daytaxable += Val(taxable)
                                rowtaxable += Val(taxable)
                                taxablettl += Val(taxable)
                                dg.Rows(rowno).Cells(8).Value = Format(rowtaxable, "#######0.0")
                            End If
                            ' With one SGST part of 90 and one CGST part of 90, TAX AMT shows
                            ' 180.0 for the line.
                            dg.Rows(rowno).Cells(9).Value = Format(rowtax, "#######0.0")
                            ' Only documents not yet applied add to TAX WILL BE, giving the tax
                            ' still due from a self invoice.
                            If needapply Then
                                daytaxwillbe += rowtax
                                taxwillbettl += Val(rowtax)
                                dg.Rows(rowno).Cells(16).Value = Format(rowtax, "#######0.0")
                            End If
                            rowno = rowno + 1
                        Next
                    End If
                Else
                    ' Below the limit, no tax is read: only the applied flag from the document and
                    ' N for need to apply, unless the day total is over the limit.
                    If Val(dtdocs.Rows(i)("ReverseChargeBasis").ToString) = 1 Then
                        dg.Rows(rowno).Cells(5).Value = "Y"
                    Else
                        dg.Rows(rowno).Cells(5).Value = "N"
                    End If
                    dg.Rows(rowno).Cells(6).Value = "N"
                    If Val(dtdaygross.Rows(dayidx)("fgross").ToString) > maxLimit Then
                        dg.Rows(rowno).Cells(6).Value = "Y"
                    End If
                End If
                ' Continues at the row after this document's product rows, so the tax rows written
                ' above are not overwritten by the next document.
                rowno = CInt(nextrow)
                daycount = daycount + 1
                grandcount = grandcount + 1
            Next
            ' The last date has no following date change to close it, so its Day Total is written
            ' here under the same two-document rule.
            If daycount > 1 Then
                dg.Rows(rowno).Cells(2).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(2).Value = Format(lastdate, "dd/MM/yy")
                dg.Rows(rowno).Cells(3).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(3).Value = "Day Total"
                dg.Rows(rowno).Cells(4).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(4).Value = Format(Val(daygross), "########0.00")
                dg.Rows(rowno).Cells(7).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(7).Value = Format(Val(dayrevgross), "########0.00")
                dg.Rows(rowno).Cells(8).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(8).Value = Format(Val(daytaxable), "########0.00")
                dg.Rows(rowno).Cells(9).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(9).Value = Format(Val(daytax), "########0.00")
                dg.Rows(rowno).Cells(14).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(14).Value = Format(Val(daysgst), "########0.00")
                dg.Rows(rowno).Cells(13).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(13).Value = Format(Val(daycgst), "########0.00")
                dg.Rows(rowno).Cells(12).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(12).Value = Format(Val(dayigst), "########0.00")
                dg.Rows(rowno).Cells(15).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(15).Value = Format(Val(daycess), "########0.00")
                dg.Rows(rowno).Cells(16).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(16).Value = Format(Val(daytaxwillbe), "########0.00")
                dg.Rows.Add()
                rowno = rowno + 1
            End If
            ' A blank row separates the day rows from the grand total.
            dg.Rows.Add()
            rowno = rowno + 1
            ' The grand total and the "Tax(Should Be)" line appear only when more than one
            ' document was listed.
            If grandcount > 1 Then
                dg.Rows(rowno).Cells(3).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(3).Value = "GDay Total"
                dg.Rows(rowno).Cells(4).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(4).Value = Format(Val(grossttl), "########0.00")
                dg.Rows(rowno).Cells(7).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(7).Value = Format(Val(revgrossttl), "########0.00")
                dg.Rows(rowno).Cells(8).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(8).Value = Format(Val(taxablettl), "########0.00")
                dg.Rows(rowno).Cells(9).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(9).Value = Format(Val(taxttl), "########0.00")
                dg.Rows(rowno).Cells(14).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(14).Value = Format(Val(sgstttl), "########0.00")
                dg.Rows(rowno).Cells(13).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(13).Value = Format(Val(cgstttl), "########0.00")
                dg.Rows(rowno).Cells(12).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(12).Value = Format(Val(igstttl), "########0.00")
                dg.Rows(rowno).Cells(15).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(15).Value = Format(Val(cessttl), "########0.00")
                dg.Rows(rowno).Cells(16).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(16).Value = Format(Val(taxwillbettl), "########0.00")
                dg.Rows.Add()
                rowno = rowno + 1
                ' The final line adds TAX AMT and TAX WILL BE totals; e.g. 1800 already computed
                ' plus 360 still to apply shows 2160.00.
                dg.Rows(rowno).Cells(8).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(8).Value = "Tax(Should Be)"
                dg.Rows(rowno).Cells(9).Style.BackColor = Color.Yellow
                dg.Rows(rowno).Cells(9).Value = Format(Val(taxttl + taxwillbettl), "########0.00")
            End If
            ' Text columns 0 to 6 are aligned left and amounts from 7 on to the right; gross (4)
            ' and the tax-plan column (10) are then set against their range.
            For col As Integer = 0 To 6
                dg.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            Next
            For col As Integer = 7 To dg.ColumnCount - 1
                dg.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next
            ' These two lines come after the range loops, so they override the alignment just set
            ' for gross and the tax-plan column.
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dg.Columns(0).Width = 70
            dg.Columns(1).Width = 70
            dg.Columns(2).Width = 150
            dg.Columns(3).Width = 80
            dg.Columns(5).Width = 70
            dg.Columns(6).Width = 70
            dg.Columns(10).Width = 70
            dg.Columns(11).Width = 60
        End If
    End Sub
End Module
