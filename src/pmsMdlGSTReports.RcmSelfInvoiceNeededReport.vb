' Builds a day-by-day grid report of reverse-charge purchase, voucher and journal documents from
' parties whose bstno is empty or null, and marks whether each has a self invoice applied. The
' work runs in two SQL passes joined through the shared temp table. The first pass totals gross
' per document type and day and keeps those rows only when the overall total exceeds a stored
' limit. The second pass lists the individual documents on those days. For each document, the
' routine fetches its products and reverse-charge lines and runs each line through pmsCalTaxAmt,
' splitting the result into IGST, CGST, SGST and cess columns. Yellow day subtotal rows and a
' grand total row are written as the loop goes, and columns are aligned and sized last.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Math
Imports Microsoft.VisualBasic.Logging

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dg with the report and sets lbl's caption. qqtype picks the document sources: 7 all
    ''' three, 6 purchase and voucher, 5 purchase and journal, 4 purchase, 3 voucher and journal, 2
    ''' voucher, 1 journal. The revlimit argument is replaced by the stored parameter below, so the
    ''' value passed in does not change the result.
    ''' </summary>
    Private Sub MR_RCMAPPNEED(ByVal dg As DataGridView, qqtype As Integer, ByVal revlimit As Double,
                           ByVal lbl As Label)
        ' With On Error Resume Next, any statement that raises (a failing query, an out-of-range
        ' cell or array index) is skipped and the routine carries on, so a partly filled grid can
        ' result instead of an exception reaching the caller.
        On Error Resume Next
        Dim cn As New OleDbConnection
        ' This one connection serves every pmsFillTable call below, including the statements that
        ' empty and refill temp.
        pmsOpenConnection(cn)
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Dim dt4 As New DataTable
        Dim dt5 As New DataTable
        Dim dt6 As New DataTable
        Dim dt7 As New DataTable
        Dim dt8 As New DataTable
        Dim dt9 As New DataTable
        Dim dt10 As New DataTable
        Dim DayTotal, GDayTotal, ctax12, itax, sgstAmt, cgstAmt, igstAmt, cessAmt, DayTaxableTotal As Double
        Dim ti, toitax, i, i1, j, k As Integer
        Dim qry, str, fdate, tdate1, gdoctype, qstring, qr1, qr2, qr3 As String
        Dim dt11 As New DataTable
        Dim dt12 As New DataTable
        Dim dt13 As New DataTable
        Dim dt16 As New DataTable
        Dim dt17 As New DataTable
        DayTotal = 0
        GDayTotal = 0
        Dim dayGross As Double = 0
        i = 0
        ' dt11 and dt12 are handed to pmsCalTaxAmt with each detail line, and dt13 to
        ' asFilterParty; they are loaded once here instead of per line.
        dt11 = pmsFillTable("Select * from taxplan", cn)
        dt12 = pmsFillTable("select * from taxplanstructure", cn)
        dt13 = pmsFillTable("select * from Party", cn)
        dt16 = pmsFillTable("select * from Company", cn)
        ' The gross threshold is read from parameter2 under GSTREVERSEAPPLYGROSSLIMIT; when that
        ' row is missing the limit stays 0, so any positive total passes the check further down.
        dt = pmsFillTable("select FieldValue1 from parameter2 where FieldName1='GSTREVERSEAPPLYGROSSLIMIT'", cn)
        revlimit = 0
        If dt.Rows.Count > 0 Then
            revlimit = Val(dt.Rows(0)(0).ToString)
        End If
        lbl.Text = "REPORT FOR SELF INVOICE NEEDED "
        ' Clearing data source, rows and columns resets a grid that may hold an earlier report;
        ' the columns are rebuilt below.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' cdt1 and cdt2 bound the date range; the explicit month-first pattern with escaped
        ' slashes gives the #...# date literals used in the SQL below.
        fdate = Format(cdt1, "MM\/dd\/yyyy")
        tdate1 = Format(cdt2, "MM\/dd\/yyyy")
        ' Grand totals over the whole report: Ghead1 gross, ghead2 REV GROSS, ghead3 TAXABLE AMT,
        ' ghead4 all tax, ghead5 the SGST column, ghead6 CGST, ghead7 IGST, ghead8 CESS.
        Dim Ghead1 As Double = 0
        Dim ghead2 As Double = 0
        Dim ghead3 As Double = 0
        Dim ghead4 As Double = 0
        Dim ghead5 As Double = 0
        Dim ghead6 As Double = 0
        Dim ghead7 As Double = 0
        Dim ghead8 As Double = 0
        Dim ghead9 As Double = 0
        ' Per-day sums reset at each date change: ptottaxable REV GROSS, ptoitax the SGST column,
        ' ptoctax CGST, ptotsgst IGST, ptotcess CESS; the names do not match the columns they
        ' feed.
        Dim ptottaxable, ptoitax, ptoctax, ptotsgst, ptotcess, gtot, pindex, tqty, staxtot As Double
        Dim tcount As Integer
        Dim gdate As String = ""
        Dim gc As Integer
        Dim dt14, dt15 As New DataTable
        ' DISTINCT over date, number and GROSS yields one row per purchase even though the joins
        ' fan out over its detail lines, so GROSS is counted once. A purchase needs prodtax 0, a
        ' party with empty or null bstno, and at least one line whose product category is 0, 1 or
        ' null.
        qr1 = "select distinct 'P' as doctype,purchase.sdate,purchase.sno,purchase.GROSS from ((purchase" &
            " left join purchasedetail on purchase.sno=purchasedetail.sno)" &
            "left join party on purchase.pcode=party.pcode)left join product " &
            "on purchasedetail.pno1=product.pno1" &
            " where sdate between #" & fdate & "# and #" & tdate1 & "#  and " &
            "purchase.prodtax=0 and (product.gstProdCategory=0 or " &
            "product.gstProdCategory=1 or  product.gstProdCategory is null) and (party.bstno='' or party.bstno is null) "
        ' Each Dr line of a voucher in state 2 becomes a row with its debit amount as gross, under
        ' the same party and category filters; DISTINCT collapses rows repeating the same voucher,
        ' date and amount.
        qr2 = "select distinct 'V' as doctype,voucher.mdate as sdate,voucher.mno as " &
            "sno,voucherdetail.dramount as gross from (((voucher left join voucherrevchargedetail" &
            " on voucher.mno=voucherrevchargedetail.sno)left join voucherdetail on voucher.mno=voucherdetail.mno" &
            ")left join party on voucherdetail.pcode=party.pcode)left join productServe on voucherrevchargedetail.pno1=ProductServe.itemno" &
            " where voucher.mdate between #" & fdate & "# and #" & tdate1 & "#  and" &
            " (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or " &
            " ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and voucherdetail.acctype='Dr' and voucher.voucherstate=2 "
        ' Journals mirror the voucher source over the mjournal tables, without the state filter.
        qr3 = "select distinct 'M' as doctype,mjournal.mdate as sdate,mjournal.mno as " &
            "sno,mjournaldetail.dramount as gross from (((mjournal left join mjournalrevchargedetail on" &
            " mjournal.mno=mjournalrevchargedetail.sno)left join mjournaldetail on mjournal.mno=mjournaldetail.mno" &
            ")left join party on mjournaldetail.pcode=party.pcode)left join productServe on mjournalrevchargedetail.pno1=ProductServe.itemno" &
            " where mjournal.mdate between #" & fdate & "# and #" & tdate1 & "#  and" &
            " (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or " &
            " ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and mjournaldetail.acctype='Dr' "

        qry = ""

        ' Each branch nests two groupings. The inner one sums gross per document (type, date,
        ' number); the outer one sums those per type and day, ordered by date. Example: two
        ' vouchers of 1000 and 2500 on one day give a single V row with fgross 3500.
        If qqtype = 7 Then 'both
            If qr2 <> "" And qr3 <> "" Then
                qry = "select doctype,sdate,sum(sgross) as fgross from " &
                    " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr1 & " union all " & qr2 & " union all " & qr3 & "  )as dd" &
                    "  group by doctype,sdate,sno) as mr group by doctype,sdate  order by  sdate"
            Else
                qry = "select doctype,sdate,sum(sgross) as fgross from " &
                    " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr1 &
                    ") as dd group by doctype,sdate," &
                    "val(purchase.sno) as mr group by doctype,sdate order by  sdate"
            End If

        ElseIf qqtype = 6 Then 'purchase & voucher
            If qr2 <> "" Then
                qry = "select doctype,sdate,sum(sgross) as fgross from " &
                    " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr1 & " union all  " & qr2 & ") as dd " &
                    "group by doctype,sdate,sno) as mr group by doctype,sdate order by  sdate"
            Else
                qry = "select doctype,sdate,sum(sgross) as fgross from " &
                    " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr1 &
                    ") as dd group by doctype,sdate," &
                    "val(purchase.sno) as mr group by doctype,sdate order by  sdate"
            End If

        ElseIf qqtype = 5 Then 'purchase & memorandum
            If qr3 <> "" Then
                qry = "select doctype,sdate,sum(sgross) as fgross from " &
                    " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr1 & " union all " & qr3 &
                      ") as dd group by doctype,sdate,sno) as mr group by doctype,sdate order by  sdate"
            Else
                qry = "select doctype,sdate,sum(sgross) as fgross from " &
                    " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr1 &
                      ") as dd group by doctype,sdate," &
                      "val(purchase.sno) as mr group by doctype,sdate order by  sdate"
            End If

        ElseIf qqtype = 4 Then 'purchase
            qry = "select doctype,sdate,sum(sgross) as fgross from " &
                    " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr1 & ") as dd group by doctype," &
                      "sdate,val(purchase.sno) as mr group by doctype,sdate order by  sdate"

        ElseIf qqtype = 3 Then 'voucher & memorandum
            If qr2 <> "" And qr3 <> "" Then
                qry = "select doctype,sdate,sum(sgross) as fgross from " &
                    " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr2 & " union all " & qr3 &
                      ") as dd group by doctype,sdate,sno) as mr group by doctype,sdate order by  sdate"
            End If

        ElseIf qqtype = 2 Then 'voucher
            If qr2 <> "" Then
                qry = "select doctype,sdate,sum(sgross) as fgross from " &
        " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr2 & ") as dd group by doctype," &
          "sdate,sno) as mr group by doctype,sdate order by  sdate"
            End If

        ElseIf qqtype = 1 Then 'memorandum
            If qr3 <> "" Then
                qry = "select doctype,sdate,sum(sgross) as fgross from " &
        " (select doctype,sdate,sno,sum(gross) as sgross from (" & qr3 & ") as dd group by doctype," &
          "sdate,sno) as mr group by doctype,sdate order by  sdate"
            End If

        End If
        ' The filter is all or nothing: every day row is kept only when the sum of fgross over the
        ' whole result exceeds revlimit. With a limit of 5000, days of 3000 and 1500 (total 4500)
        ' return nothing, while adding a 1000 day (total 5500) returns all three.
        qry = "select doctype,sdate,fgross from ( " & qry & ") as mr2 where (select sum(fgross)as gross " &
            " from ( " & qry & ")as mr3) > " & revlimit
        dt15 = pmsFillTable(qry, cn)
        ' temp is a work table shared through the database. It is emptied and refilled with one
        ' row per qualifying type and day: type in dstring1, date text in dstring, daily gross in
        ' ddouble. The second pass joins on it to restrict documents to those days.
        qry = "delete * from temp"
        dt8 = pmsFillTable(qry, cn)
        For gc = 0 To dt15.Rows.Count - 1
            ' CDate parses the fetched date's text and it is written back as a #MM/dd/yy# literal;
            ' the second pass turns dstring back into a date with cdate when joining.
            qry = "insert into temp(dstring1,dstring,ddouble) values ('" & dt15.Rows(gc)(0).ToString & "',#" & Format(CDate(dt15.Rows(gc)(1).ToString), "MM\/dd\/yy") & "#," & Val(dt15.Rows(gc)(2).ToString) & ")"
            dt4 = pmsFillTable(qry, cn)
        Next
        dt8.Dispose()
        dt4.Dispose()
        ' Both start as Nothing, the minimum Date, so the first document always counts as a new
        ' day.
        Dim currentDate, prevDate As Date
        Dim tempi As Integer
        tempi = 0
        gdoctype = ""
        currentDate = Nothing
        prevDate = Nothing
        ' Column keys run 1 to 16, but cells are addressed by zero-based index: 4 GROSS, 5 SELF
        ' INV APPLIED, 6 NEED TO APPLY, 7 REV GROSS, 8 TAXABLE AMT, 9 TAX AMT, 10 TAX, 11 RATE, 12
        ' IGST, 13 CGST, 14 SGST, 15 CESS.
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
        ' An empty row is added first so row j exists before the first document writes to it;
        ' later writes are each preceded by a Rows.Add that keeps a row available at j.
        dg.Rows.Add()
        DayTaxableTotal = 0
        ptoitax = 0
        ptoctax = 0
        ptotsgst = 0
        ptotcess = 0
        ptottaxable = 0
        toitax = 0
        gtot = 0
        qr1 = ""
        qr2 = ""
        qr3 = ""

        ' The second pass lists individual documents whose date and type appear in temp. Purchases
        ' here also need ReverseChargeBasis 0 or null. Vouchers supply their csno column and
        ' journals their autoinc as csno, and tax comes from purchasedetail.tax or the header
        ' Revprodtax.
        qr1 = "select distinct  'P' as doctype,purchase.sno,purchase.sno as csno,purchase.sdate,purchase.pcode,party.pname," &
            "purchase.ReverseChargeBasis,purchase.GROSS,purchasedetail.tax" &
            " from (((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join " &
            "party on purchase.pcode=party.pcode)left join product on purchasedetail.pno1=product.pno1)left join temp on" &
            " purchase.sdate=cdate(temp.dstring) where  temp.dstring1='P' and (purchase.ReverseChargeBasis=0 or purchase.ReverseChargeBasis IS NULL) and " &
            " purchase.prodtax=0  and (party.bstno='' or party.bstno is null) "
        qr2 = "select distinct  'V' as doctype,voucher.mno as sno,voucher.csno,voucher.mdate as sdate,voucherdetail.pcode,party.pname," &
            "voucher.ReverseChargeBasis,voucherdetail.dramount as gross,voucher.Revprodtax as tax" &
            " from ((((voucher left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)left join " &
            "voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)" &
            "left join productServe on voucherrevchargedetail.pno1=ProductServe.itemno)left join temp on" &
            " voucher.mdate=cdate(temp.dstring) where  temp.dstring1='V'  " &
            " and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or " &
            " ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and voucherdetail.acctype='Dr' and voucher.voucherstate=2 "
        qr3 = "select distinct  'M' as doctype,mjournal.mno as sno,mjournal.autoinc as csno,mjournal.mdate as sdate,mjournaldetail.pcode,party.pname," &
            "mjournal.ReverseChargeBasis,mjournaldetail.dramount as gross,mjournal.Revprodtax as tax" &
            " from ((((mjournal left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)left join " &
            "mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)" &
            "left join productServe on mjournalrevchargedetail.pno1=ProductServe.itemno)left join temp on" &
            " mjournal.mdate=cdate(temp.dstring) where  temp.dstring1='M' " &
            " and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or " &
            " ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and mjournaldetail.acctype='DR' "

        qry = ""

        ' The same qqtype mapping picks which lists to combine. Unions are ordered by the aliased
        ' sdate and sno, single sources by their own date and number columns, and purchases alone
        ' by the numeric value of sno.
        If qqtype = 7 Then 'both
            If qr2 <> "" And qr3 <> "" Then
                qry = qr1 & " union all " & qr2 & " union all " & qr3 & " order by  sdate,sno"
            Else
                qry = qr1 & " order by  purchase.sdate,val( purchase.sno)"
            End If

        ElseIf qqtype = 6 Then 'purchase & voucher
            If qr2 <> "" Then
                qry = qr1 & " union all  " & qr2 & " order by  sdate,sno"
            Else
                qry = qr1 & " order by  purchase.sdate,val( purchase.sno)"
            End If

        ElseIf qqtype = 5 Then 'purchase & memorandum
            If qr3 <> "" Then
                qry = qr1 & " union all " & qr3 & " order by  sdate,sno"
            Else
                qry = qr1 & " order by  purchase.sdate,val( purchase.sno)"
            End If

        ElseIf qqtype = 4 Then 'purchase
            qry = qr1 & " order by  purchase.sdate,val( purchase.sno)"

        ElseIf qqtype = 3 Then 'voucher & memorandum
            If qr2 <> "" And qr3 <> "" Then
                qry = qr2 & " union all " & qr3 & " order by  sdate,sno"
            End If

        ElseIf qqtype = 2 Then 'voucher
            If qr2 <> "" Then
                qry = qr2 & " order by  voucher.mdate,voucher.csno"
            End If

        ElseIf qqtype = 1 Then 'memorandum
            If qr3 <> "" Then
                qry = qr3 & " order by  mjournal.mdate,mjournal.autoinc"
            End If
        End If
        ' dt5 drives the main loop in date order, which the day-break logic depends on because it
        ' only compares each row's date with the previous row's.
        dt5 = pmsFillTable(qry, cn)
        tqty = 0
        pindex = 0
        j = 0
        qstring = ""
        k = 0
        tcount = 0
        Dim cgst As String
        Dim taxable, igst, csno As Double
        For i1 = 0 To dt5.Rows.Count - 1
            qr1 = ""
            qr2 = ""
            currentDate = dt5.Rows(i1)("sdate")
            ' A date change closes the previous day. Its subtotal row is written only when i, the
            ' count of documents on that day, is above 1, so a day with a single document gets no
            ' Day Total row; the day sums are then reset.
            If currentDate <> prevDate Then
                If i1 > 0 And k <= dt14.Rows.Count - 1 Then
                    k = k + 1
                End If
                If i > 1 Then
                    ' The subtotal lands on the empty row j that follows the last document; cells
                    ' 2 and 3 carry the date and label, and the amount columns take the day sums.
                    dg.Rows.Item(j).Cells(2).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(2).Value = (Format(prevDate, "dd/MM/yy"))
                    dg.Rows.Item(j).Cells(3).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(3).Value = ("Day Total")
                    dg.Rows.Item(j).Cells(4).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(4).Value = Format(Val(dayGross), "########0.00")
                    dg.Rows.Item(j).Cells(7).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(7).Value = Format(Val(ptottaxable), "########0.00")
                    dg.Rows.Item(j).Cells(8).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(8).Value = Format(Val(DayTaxableTotal), "########0.00")
                    dg.Rows.Item(j).Cells(9).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(9).Value = Format(Val(toitax), "########0.00")
                    dg.Rows.Item(j).Cells(14).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(14).Value = Format(Val(ptoitax), "########0.00")
                    dg.Rows.Item(j).Cells(13).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(13).Value = Format(Val(ptoctax), "########0.00")
                    dg.Rows.Item(j).Cells(12).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(12).Value = Format(Val(ptotsgst), "########0.00")
                    dg.Rows.Item(j).Cells(15).Style.BackColor = Color.Yellow
                    dg.Rows.Item(j).Cells(15).Value = Format(Val(ptotcess), "########0.00")
                    dg.Rows.Add()
                    j = j + 1
                End If
                i = 0
                dayGross = 0
                DayTaxableTotal = 0
                ptoitax = 0
                ptoctax = 0
                ptotsgst = 0
                ptotcess = 0
                ptottaxable = 0
                toitax = 0
                staxtot = 0
            End If
            ' Each document starts on row j with its date, and INVNO gets a PUR, VHR or MJRL
            ' prefix with the document number.
            dg.Rows.Item(j).Cells(0).Value = Format(dt5.Rows(i1)("sdate"), "dd/MM/yy")
            If dt5.Rows(i1)("doctype") = "P" Then
                dg.Rows.Item(j).Cells(1).Value = "PUR" & "-" & dt5.Rows(i1)("sno")
                ' Product names and prodpack (shown under HSN) come from the document's lines
                ' under the same category filter; single quotes in the number are doubled to keep
                ' the SQL string intact.
                qr1 = "select product.pname,product.pno1,product.prodpack from product " &
                    "left join purchasedetail on product.pno1=purchasedetail.pno1 where " &
                    "purchasedetail.sno='" & dt5.Rows(i1)("sno").ToString.Replace("'", "''") & "' and (product.gstProdCategory=0 or " &
                    "product.gstProdCategory=1 or  product.gstProdCategory is null)"
                qry = qr1
            ElseIf dt5.Rows(i1)("doctype") = "V" Then
                dg.Rows.Item(j).Cells(1).Value = "VHR" & "-" & dt5.Rows(i1)("sno")
                qr2 = "select ProductServe.itemname as pname,ProductServe.itemno as pno1," &
                    "ProductServe.prodpack from ProductServe " &
                    "left join voucherrevchargedetail on ProductServe.itemno=voucherrevchargedetail.pno1 where " &
                    "voucherrevchargedetail.sno='" & dt5.Rows(i1)("sno").ToString.Replace("'", "''") & "'  and (ProductServe.gstProdCategory=0 or " &
                    "ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null)"
                qry = qr2
            ElseIf dt5.Rows(i1)("doctype") = "M" Then
                dg.Rows.Item(j).Cells(1).Value = "MJRL" & "-" & dt5.Rows(i1)("sno")
                qr3 = "select ProductServe.itemname as pname,ProductServe.itemno as pno1," &
                    "ProductServe.prodpack from ProductServe " &
                    "left join mjournalrevchargedetail on ProductServe.itemno=mjournalrevchargedetail.pno1 where " &
                    "mjournalrevchargedetail.sno='" & dt5.Rows(i1)("sno").ToString.Replace("'", "''") & "'  and (ProductServe.gstProdCategory=0 or " &
                    "ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null)"
                qry = qr3
            End If
            dt8 = pmsFillTable(qry, cn)
            tqty = 0
            ' tqty saves the document's first row and pindex the row after the last one used; each
            ' product fills a row, and a document with no products still takes one. Example: three
            ' products from row 10 use rows 10 to 12 and leave pindex at 13, then j returns to 10.
            pindex = j
            tqty = j
            If dt8.Rows.Count > 0 Then
                For tempi = 0 To dt8.Rows.Count - 1
                    dg.Rows.Item(j).Cells(2).Value = dt8.Rows(tempi)("pname")
                    dg.Rows.Item(j).Cells(3).Value = IIf(IsDBNull(dt8.Rows(tempi)("PRODPACK")), "", dt8.Rows(tempi)("PRODPACK"))
                    dg.Rows.Add()
                    j = j + 1
                    pindex = j
                Next
            Else
                dg.Rows.Add()
                j = j + 1
                pindex = j
            End If
            j = tqty
            ' Gross and the NEED TO APPLY flag go on the document's first row.
            dg.Rows.Item(j).Cells(4).Value = Format(Val(dt5.Rows(i1)("gross").ToString), "########0.00")
            dg.Rows.Item(j).Cells(6).Value = "Y"
            str = ""
            If currentDate = prevDate Then
                If str = "" Then
                    DayTotal = DayTotal + Val(dt5.Rows(i1 - 1)("gross").ToString)
                End If
                str = currentDate
                DayTotal = DayTotal + Val(dt5.Rows(i1)("gross").ToString)
            ElseIf currentDate <> prevDate Then

                str = ""
                DayTotal = 0
            End If
            ' prevDate moves forward only after the day-break check, and dayGross and Ghead1 then
            ' add this document's gross to the day and grand gross.
            prevDate = CDate(dt5.Rows(i1)("sdate"))
            dayGross = dayGross + Val(dt5.Rows(i1)("gross").ToString)
            Ghead1 = Ghead1 + Val(dt5.Rows(i1)("gross").ToString)
            qr1 = ""
            qr2 = ""
            If dt5.Rows(i1)("doctype") = "P" Then
                ' Reverse-charge lines come back only when the header has ReverseChargeBasis 1 and
                ' lines with a qualifying product exist. gross here is the header
                ' ReverseChargeBasisAmount, and discountrs and DisForNet are selected as constant
                ' 0.
                qr1 = "select purrevchargedetail.sno,purchase.Revprodtax,purchase.ReverseChargeBasisAmount as gross,purrevchargedetail.quantity as qtybilled," &
                    "purrevchargedetail.freequantity as qtyfree,purrevchargedetail.purchaserate,purrevchargedetail.mrp,purrevchargedetail.discountper, 0 as discountrs, " &
                    "0 as DisForNet, purrevchargedetail.taxplan as taxper " &
                    "from (purchase left join purrevchargedetail on purchase.sno=purrevchargedetail.sno)left join " &
                    "product on purrevchargedetail.pno1=Product.pno1 where purchase.ReverseChargeBasis=1  and " &
                    "(product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null) and purrevchargedetail.sno='" & dt5.Rows(i1)("sno").ToString.Replace("'", "''") &
                    "'"
                qry = qr1
            ElseIf dt5.Rows(i1)("doctype") = "V" Then
                qr2 = "select voucherrevchargedetail.sno,voucher.Revprodtax,voucher.ReverseChargeBasisAmount as gross,voucherrevchargedetail.quantity as qtybilled," &
                    "voucherrevchargedetail.freequantity as qtyfree,voucherrevchargedetail.purchaserate,voucherrevchargedetail.mrp,voucherrevchargedetail.discountper, " &
                    "0 as discountrs, 0 as DisForNet, voucherrevchargedetail.taxplan as taxper from (voucher left join " &
                    "voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)left join " &
                    "productServe on voucherrevchargedetail.pno1=ProductServe.itemno " &
                    " where voucher.ReverseChargeBasis=1 and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or " &
                    " ProductServe.gstProdCategory is null) and voucherrevchargedetail.sno='" & dt5.Rows(i1)("sno").ToString.Replace("'", "''") &
                    "' "
                qry = qr2
            ElseIf dt5.Rows(i1)("doctype") = "M" Then
                qr3 = "select mjournalrevchargedetail.sno,mjournal.Revprodtax,mjournal.ReverseChargeBasisAmount as gross,mjournalrevchargedetail.quantity as qtybilled," &
                    "mjournalrevchargedetail.freequantity as qtyfree,mjournalrevchargedetail.purchaserate,mjournalrevchargedetail.mrp,mjournalrevchargedetail.discountper, " &
                    "0 as discountrs, 0 as DisForNet, mjournalrevchargedetail.taxplan as taxper from (mjournal left join " &
                    "mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)left join " &
                    "productServe on mjournalrevchargedetail.pno1=ProductServe.itemno" &
                    " where mjournal.ReverseChargeBasis=1 and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or " &
                    " ProductServe.gstProdCategory is null) and mjournalrevchargedetail.sno='" & dt5.Rows(i1)("sno").ToString.Replace("'", "''") &
                    "' "
                qry = qr3
            End If
            dt8 = pmsFillTable(qry, cn)
            ' Any returned line marks the self invoice as applied (Y), otherwise N; with no lines
            ' the tax cells stay empty and nothing is added to the day tax sums.
            If dt8.Rows.Count > 0 Then
                dg.Rows.Item(j).Cells(5).Value = "Y"
            Else
                dg.Rows.Item(j).Cells(5).Value = "N"
            End If
            If dt8.Rows.Count > 0 Then
                ' REV GROSS and its day and grand sums use the first line's value only, since it
                ' comes from the header and repeats on each line.
                dg.Rows.Item(j).Cells(7).Value = Format(Val(dt8.Rows(0)("gross").ToString), "########0.00")
                ptottaxable = ptottaxable + Val(dt8.Rows(0)("gross").ToString)
                ghead2 = ghead2 + Val(dt8.Rows(0)("gross").ToString)
                ctax12 = 0
                itax = 0
                sgstAmt = 0
                cgstAmt = 0
                igstAmt = 0
                cessAmt = 0
                Dim DisQty12 As Double
                ' Each reverse-charge line writes its tax on row j and moves down one, starting at
                ' the document's first row, so tax figures sit beside the product rows until j is
                ' set back to pindex.
                tqty = j
                For ti = 0 To dt8.Rows.Count - 1
                    itax = 0
                    gtot = 0
                    cgst = ""
                    DisQty12 = 0
                    ' Both discount columns are the constant 0 selected above, so DisQty12 is 0
                    ' here.
                    DisQty12 = dt8.Rows(ti)("discountrs") + dt8.Rows(ti)("DisForNet")
                    ' pmsCalTaxAmt gets the line's tax plan, billed and free quantity, rate, MRP
                    ' and discount percent with the tax tables. The breakdown used below is read
                    ' from cgst after the call; the returned taxable is not placed in the grid.
                    taxable = pmsCalTaxAmt(cn, dt8.Rows(ti)("taxper"), dt8.Rows(ti)("qtybilled"),
                        dt8.Rows(ti)("purchaserate"), dt8.Rows(ti)("mrp"),
                        dt8.Rows(ti)("qtyfree"), dt8.Rows(ti)("discountper"), 0, 0, 0, DisQty12, cgst, dt11, dt12, "PMS", 0, Nothing)
                    igst = 0
                    csno = 0
                    ctax12 = 0
                    itax = 0
                    sgstAmt = 0
                    cgstAmt = 0
                    igstAmt = 0
                    cessAmt = 0
                    ' cgst holds segments split by |PMS|, each a semicolon list read by position.
                    ' Field 0 feeds TAXABLE AMT, 1 is summed into RATE, 2 is the amount, 3 goes to
                    ' asFilterParty and 5 picks the column. An empty cgst leaves the line's tax
                    ' cells blank and TAX AMT at 0.
                    If cgst <> "" Then
                        Dim sP() As String = Split(cgst, "|PMS|")
                        For si As Integer = 0 To sP.Length - 1
                            Dim sTAX As String() = Split(sP(si), ";")
                            Dim pname1 As String = ""
                            pname1 = asFilterParty(dt13, Val(sTAX(3)))
                            igst = igst + Val(sTAX(1))
                            ' Only the first nonzero field 0 is kept, so the taxable value counts
                            ' once per line even when several segments repeat it.
                            If csno = 0 Then
                                csno = Val(sTAX(0))
                            End If
                            ' Type 0 goes to the SGST column (index 14). The extra test stops an
                            ' empty type field, which Val turns into 0, from landing here.
                            ' Example: segments of type 0 and 2 at rate 9 each show RATE 18 and
                            ' put their amounts under SGST and CGST.
                            If Val(sTAX(5)) = 0 And sTAX(5) <> "" Then
                                ctax12 = ctax12 + Val(sTAX(1))
                                dg.Rows.Item(j).Cells(10).Value = dt8.Rows(ti)("taxper")
                                dg.Rows.Item(j).Cells(11).Value = Format(ctax12, "#######0.00")

                                ptoitax = ptoitax + Val(sTAX(2))
                                sgstAmt = sgstAmt + Val(sTAX(2))
                                ghead5 = ghead5 + Val(sTAX(2))
                                dg.Rows.Item(j).Cells(14).Value = Format(sgstAmt, "#######0.00")

                                gtot = gtot + Val(sgstAmt)
                                toitax = toitax + Val(sgstAmt)
                                ghead4 = ghead4 + Val(sgstAmt)
                            ElseIf Val(sTAX(5)) = 1 Then
                                ctax12 = ctax12 + Val(sTAX(1))
                                dg.Rows.Item(j).Cells(10).Value = dt8.Rows(ti)("taxper")
                                dg.Rows.Item(j).Cells(11).Value = Format(ctax12, "#######0.00")

                                ptotsgst = ptotsgst + Val(sTAX(2))
                                igstAmt = igstAmt + Val(sTAX(2))
                                ghead7 = ghead7 + Val(sTAX(2))
                                dg.Rows.Item(j).Cells(12).Value = Format(igstAmt, "#######0.00")

                                gtot = gtot + Val(igstAmt)
                                toitax = toitax + Val(igstAmt)
                                ghead4 = ghead4 + Val(igstAmt)
                            ElseIf Val(sTAX(5)) = 2 Then
                                ctax12 = ctax12 + Val(sTAX(1))
                                dg.Rows.Item(j).Cells(10).Value = dt8.Rows(ti)("taxper")
                                dg.Rows.Item(j).Cells(11).Value = Format(ctax12, "#######0.00")

                                ptoctax = ptoctax + Val(sTAX(2))
                                cgstAmt = cgstAmt + Val(sTAX(2))
                                ghead6 = ghead6 + Val(sTAX(2))
                                dg.Rows.Item(j).Cells(13).Value = Format(cgstAmt, "#######0.00")

                                gtot = gtot + Val(cgstAmt)
                                toitax = toitax + Val(cgstAmt)
                                ghead4 = ghead4 + Val(cgstAmt)
                            ElseIf Val(sTAX(5)) = 4 Then
                                ptotcess = ptotcess + Val(sTAX(2))
                                cessAmt = cessAmt + Val(sTAX(2))
                                ghead8 = ghead8 + Val(sTAX(2))
                                dg.Rows.Item(j).Cells(15).Value = Format(cessAmt, "#######0.00")

                                gtot = gtot + Val(sTAX(2))
                                toitax = toitax + Val(sTAX(2))
                                ghead4 = ghead4 + Val(sTAX(2))
                            End If
                        Next
                        ' The line's taxable value feeds the day and grand taxable sums and
                        ' TAXABLE AMT on this row; itax was reset for the line, so the cell shows
                        ' this line's value alone.
                        DayTaxableTotal = DayTaxableTotal + Val(csno)
                        itax = itax + Val(csno)
                        ghead3 = ghead3 + Val(csno)
                        dg.Rows.Item(j).Cells(8).Value = Format(itax, "#######0.0")
                    End If
                    ' TAX AMT shows gtot, the tax gathered for this line, with one decimal place
                    ' where other amounts use two.
                    dg.Rows.Item(j).Cells(9).Value = Format(gtot, "#######0.0")
                    j = j + 1
                Next
            End If
            ' Returning to pindex places the next document below this one's product rows.
            j = pindex
            i = i + 1
            ' tcount counts every listed document and decides whether the grand total row appears.
            tcount = tcount + 1
        Next
        ' After the loop the last day is still open, so its subtotal is written here under the
        ' same more-than-one-document rule.
        If i > 1 Then
            dg.Rows.Item(j).Cells(2).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(2).Value = (Format(prevDate, "dd/MM/yy"))
            dg.Rows.Item(j).Cells(3).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(3).Value = ("Day Total")
            dg.Rows.Item(j).Cells(4).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(4).Value = Format(Val(dayGross), "########0.00")
            dg.Rows.Item(j).Cells(7).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(7).Value = Format(Val(ptottaxable), "########0.00")
            dg.Rows.Item(j).Cells(8).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(8).Value = Format(Val(DayTaxableTotal), "########0.00")
            dg.Rows.Item(j).Cells(9).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(9).Value = Format(Val(toitax), "########0.00")
            dg.Rows.Item(j).Cells(14).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(14).Value = Format(Val(ptoitax), "########0.00")
            dg.Rows.Item(j).Cells(13).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(13).Value = Format(Val(ptoctax), "########0.00")
            dg.Rows.Item(j).Cells(12).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(12).Value = Format(Val(ptotsgst), "########0.00")
            dg.Rows.Item(j).Cells(15).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(15).Value = Format(Val(ptotcess), "########0.00")
            dg.Rows.Add()
            j = j + 1
        End If
        ' A blank separator row precedes the grand total, which appears only when more than one
        ' document was listed and uses the same column layout as the day rows.
        dg.Rows.Add()
        j = j + 1
        If tcount > 1 Then
            dg.Rows.Item(j).Cells(3).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(3).Value = ("GDay Total")
            dg.Rows.Item(j).Cells(4).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(4).Value = Format(Val(Ghead1), "########0.00")
            dg.Rows.Item(j).Cells(7).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(7).Value = Format(Val(ghead2), "########0.00")
            dg.Rows.Item(j).Cells(8).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(8).Value = Format(Val(ghead3), "########0.00")
            dg.Rows.Item(j).Cells(9).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(9).Value = Format(Val(ghead4), "########0.00")
            dg.Rows.Item(j).Cells(14).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(14).Value = Format(Val(ghead5), "########0.00")
            dg.Rows.Item(j).Cells(13).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(13).Value = Format(Val(ghead6), "########0.00")
            dg.Rows.Item(j).Cells(12).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(12).Value = Format(Val(ghead7), "########0.00")
            dg.Rows.Item(j).Cells(15).Style.BackColor = Color.Yellow
            dg.Rows.Item(j).Cells(15).Value = Format(Val(ghead8), "########0.00")

        End If
        ' Columns 0 to 6 are left aligned and 7 onward right aligned; GROSS (4) and TAX (10) are
        ' then overridden, so these statements must stay in this order.
        For c As Integer = 0 To 6
            dg.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        Next
        For c2 As Integer = 7 To dg.ColumnCount - 1
            dg.Columns.Item(c2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        dg.Columns(10).DefaultCellStyle.Alignment =
            DataGridViewContentAlignment.MiddleLeft

        ' Widths are half the written pixel values; columns not listed keep their default width.
        dg.Columns(0).Width = 140 / 2
        dg.Columns(1).Width = 140 / 2
        dg.Columns(2).Width = 300 / 2
        dg.Columns(3).Width = 160 / 2
        dg.Columns(5).Width = 140 / 2
        dg.Columns(6).Width = 140 / 2
        dg.Columns(10).Width = 140 / 2
        dg.Columns(11).Width = 120 / 2
    End Sub
End Module
