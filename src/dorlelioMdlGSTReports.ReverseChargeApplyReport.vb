' Builds a reverse-charge report in the grid for the period between JK_ModCommonForAll.cdt1 and
' cdt2. It covers purchases, vouchers and multi-journals whose party has no bstno and whose items
' fall in gstProdCategory 0, 1 or null. One query lists the qualifying documents, and a second
' sums their gross per date and type; an index into the second set follows each change of date in
' the first. Each document gets a block of product rows, and its gross, reverse-charge gross and
' tax split go on the first row of that block. Yellow rows mark each document-type header and each
' "Day Total" for a date that has more than one document. A document or a day whose gross exceeds
' revlimit is marked as needing reverse charge.
Imports System.Data.OleDb

Partial Module dorlelioMdlGSTReports
    'reverse charge REPORT'
    Friend Sub MR_RCMAPPGROUPBY(ByVal dg As DataGridView, ByVal qqtype As Integer, ByVal revlimit As Double, ByVal lbl As Label)
        ' Any failing statement is skipped and the loop carries on. A failed query or an
        ' out-of-range row index therefore leaves cells blank or unchanged instead of stopping the
        ' report.
        On Error Resume Next
        Dim dc As New OleDbConnection
        ' The same open connection serves every query below and is also passed to
        ' dorlelioCalTaxAmt for each reverse-charge detail line.
        dorlelioOpenConnection(dc)
        Dim qq As String
        Dim qqtot As String
        Dim qqtotetax As String
        Dim qq1 As String
        Dim dt As New DataTable
        Dim dtrev As New DataTable
        Dim dtet As New DataTable
        Dim dtets As New DataTable
        Dim dt1 As New DataTable
        Dim dt1s As New DataTable
        Dim dt1st As New DataTable
        Dim dt1stgr As New DataTable
        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Dim dt4 As New DataTable
        Dim dtinvsno As New DataTable
        Dim tax As Double = 0
        Dim cess As Double = 0
        Dim igst As Double = 0
        Dim cgst As Double
        Dim sgst As Double
        Dim stax As Double = 0
        Dim gtotal As Double = 0
        Dim gtotal1 As Double = 0
        Dim gtotal2 As Double = 0
        Dim taxamt As Double = 0
        Dim cr As Integer = 0
        Dim cinv As Integer = 0
        Dim igstAmt As Double
        Dim cgstamt As Double
        Dim sgstamt As Double
        Dim cessamt As Double
        Dim qsno As String
        Dim tempqsno As String
        Dim acname As String
        Dim tempacname As String
        Dim tempacno As Double
        Dim revqq As String
        Dim productname As String
        Dim hsncode As String
        Dim sdate As String
        Dim edate As String
        Dim mdoctype As String
        Dim tempmdoctype As String
        Dim xdate As Date
        Dim tempdate As Date
        Dim childnode As String
        Dim pi As Integer = 0
        Dim qq6 As String = ""
        Dim dt6 As New DataTable
        Dim pp, pp2 As Integer
        Dim cc As Integer
        Dim dv As Double
        Dim tempmno As String
        Dim dx As Integer
        Dim grdtax As String
        Dim dtset As New DataTable
        Dim totalrevvaluesum As Double = 0
        Dim taxplanstructure As New DataTable
        Dim maxtaxval As Double
        Dim dt7 As New DataTable
        Dim lrevtotal As Double
        Dim invopno As Double = 0
        Dim inwopno As Double = 0
        Dim ireopno As Double = 0
        Dim drsno As String
        Dim totalrevval As Double
        Dim gtotalrevval As Double = 0
        Dim rowcount As Integer = 0
        Dim dtparty As New DataTable
        Dim dtcompany As New DataTable
        Dim cappt As Double
        Dim tempcappt As Double
        Dim appt As Double
        Dim totalgross As Double = 0
        Dim appliedcheckflag As Integer
        Dim rcmpurqq As String
        Dim rcmvchqq As String
        Dim rcmmjrqq As String
        Dim childqq As String
        Dim rcmdate1 As String
        Dim rcmdate2 As String
        Dim totaltaxvalue As Double
        Dim tempsdate As Date
        Dim declay As DateTime
        Dim revrate As Double
        Dim revrate1 As Double
        Dim rcmpurset As New DataTable
        Dim Dt1Dl As New DataTable
        Dim Dt1CL As New DataTable
        Dim Dt1Xl As New DataTable
        Dim rnum As Integer
        Dim revrateigst As Double
        Dim revratecgst As Double
        Dim revratesgst As Double
        Dim revrateigstamt As Double
        Dim revratecgstamt As Double
        Dim revratesgstamt As Double
        Dim revrateigstrs As Double
        Dim revratecgstrs As Double
        Dim revratesgstrs As Double
        Dim revrateigstadvrs As Double
        Dim revratecgstadvrs As Double
        Dim revratesgstadvrs As Double
        Dim revrateigstitcrs As Double
        Dim revratecgstitcrs As Double
        Dim revratesgstitcrs As Double
        Dim slimit As Double
        Dim cessrs As Double
        Dim revratecessrs As Double
        Dim revratecessqty As Double
        Dim revratecessadvrs As Double
        Dim revratecessitcrs As Double
        Dim daysum As Double = 0
        Dim totaldaysum As Double = 0.0
        Dim daycount As Integer = 0
        Dim dtrevgro As New DataTable
        Dim fo As Integer
        Dim dtDayTotal As New DataTable
        Dim daygtotal As Double = 0
        Dim countdaytotal As Integer = 0
        Dim dtDaysubTotal As New DataTable
        Dim daygtotalrevval As Double = 0
        Dim tempdoctype As String
        Dim doctypeclr As Boolean
        Dim mmyy As String
        Dim inc As Double
        Dim gstitemname As String
        Dim tempif As Double = 0
        Dim netamt As Double
        Dim rwcount As Integer
        Dim a As Integer
        Dim a1 As Integer
        Dim k As Integer
        Dim discount As Double
        Dim trate As Double
        Dim taxname() As String
        Dim taxname1() As String
        rcmpurqq = ""
        rcmvchqq = ""
        rcmmjrqq = ""
        tempsdate = Nothing
        drsno = ""
        ' The tax plan tables are loaded once and handed to dorlelioCalTaxAmt for every detail
        ' line.
        dtet = dorlelioFillTable("Select * from taxplan", dc)
        dt3 = dorlelioFillTable("select * from taxplanstructure", dc)
        dtparty = dorlelioFillTable("select * from Party", dc)
        dtcompany = dorlelioFillTable("select * from Company", dc)
        ' The label text is the only output besides the grid. The grid is then emptied of its data
        ' source, rows and columns so the 16 columns below can be rebuilt from scratch on each
        ' call.
        lbl.Text = "Report: GSTR-1 >SELF INVOICE GROUP BY REPORT "
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' The slashes are escaped so they stay "/" whatever the regional settings are. Access
        ' reads #...# date literals month first, so both bounds must be in MM/dd/yyyy.
        sdate = Format(JK_ModCommonForAll.cdt1, "MM\/dd\/yyyy")
        edate = Format(JK_ModCommonForAll.cdt2, "MM\/dd\/yyyy")
        ' Column keys run "1" to "16", but every later Cells(n) uses a zero-based index, so
        ' Cells(4) is GROSS, Cells(6) is NEED TO APPLY and Cells(12) to Cells(15) are IGST, CGST,
        ' SGST and CESS.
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
        ' Two rows are created up front and rnum later starts at 1, so writing begins on the
        ' second row and row 0 stays blank.
        dg.Rows.Add()
        dg.Rows.Add()
        Dim taxtotal As Double = 0
        Dim igsttotal As Double = 0
        Dim cgsttotal As Double = 0
        Dim sgsttotal As Double = 0
        Dim taxablevaltotal As Double = 0
        Dim igsttax As Double = 0
        Dim cgsttax As Double = 0
        Dim sgsttax As Double = 0
        Dim cesstax As Double = 0
        Dim cesstotal As Double = 0
        Dim inda As Integer = 0
        Dim qq4 As String = ""
        Dim qq5 As String = ""
        Dim qq7 As String = ""
        Dim qq8 As String = ""
        Dim dtpu As New DataTable
        Dim ad As Integer
        Dim grossamt As Double
        Dim taxablevalue As Double
        Dim taxvalue As Double
        Dim ced As String = ""
        Dim dod As Double
        Dim advd As Double
        Dim itci As Double
        ' Purchase candidates have prodtax = 0, a party whose bstno is empty or null, and items in
        ' category 0, 1 or null. The query is DISTINCT over all selected columns, including
        ' purchasedetail.tax, so a purchase whose lines carry different tax values yields one row
        ' per value.
        rcmpurqq = "select distinct 'P' as doctype,1 AS type,purchase.sno,purchase.sno as csno,purchase.sdate,purchase.pcode,party.pname,purchase.ReverseChargeBasis,purchase.GROSS,purchasedetail.tax from ((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join party on purchase.pcode=party.pcode)left join product on purchasedetail.pno1=product.pno1 where sdate between #" & sdate & "# and #" & edate & "# and purchase.prodtax=0  and (product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null) and (party.bstno='' or party.bstno is null) "
        ' Voucher candidates take the debit side only (acctype 'Dr'), require voucherstate = 2,
        ' and use the debit amount as gross and Revprodtax as tax. The doctype and type literals
        ' let the three unioned sources be told apart and ordered.
        rcmvchqq = "select distinct 'V' as doctype,2 AS type,voucher.mno as sno,voucher.csno,voucher.mdate as sdate,voucherdetail.pcode,party.pname,voucher.ReverseChargeBasis,voucherdetail.dramount as gross,voucher.Revprodtax as tax from (((voucher left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join productServe on voucherrevchargedetail.pno1=ProductServe.itemno where voucher.mdate between #" & sdate & "# and #" & edate & "#  and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and voucherdetail.acctype='Dr' and voucher.voucherstate=2 "
        ' Multi-journal candidates use autoinc as csno and otherwise mirror the voucher query,
        ' without the voucherstate filter.
        rcmmjrqq = "select distinct 'M' as doctype,3 AS type,mjournal.mno as sno,mjournal.autoinc as csno,mjournal.mdate as sdate,mjournaldetail.pcode,party.pname,mjournal.ReverseChargeBasis,mjournaldetail.dramount as gross,mjournal.Revprodtax as tax from (((mjournal left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join productServe on mjournalrevchargedetail.pno1=ProductServe.itemno where mjournal.mdate between #" & sdate & "# and #" & edate & "#  and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and mjournaldetail.acctype='Dr' "
        childqq = ""
        ' qqtype picks the sources: 7 gives all three, 6 purchase and voucher, 5 purchase and
        ' multi-journal, 4 purchase only, 3 voucher and multi-journal, 2 voucher only, and 1
        ' multi-journal only. Any other value leaves childqq empty.
        If qqtype = 7 Then
            If rcmvchqq <> "" And rcmmjrqq <> "" Then
                ' Ordering by type first keeps all purchases, then all vouchers, then all
                ' multi-journals together. Within each type, rows are in date order, which the
                ' date-change logic in the loop relies on.
                childqq = rcmpurqq & " union all " & rcmvchqq & " union all " & rcmmjrqq & " order by  type,sdate,sno"
            Else
                childqq = rcmpurqq & " order by  type,purchase.sdate,val( purchase.sno)"
            End If
        Else
            If qqtype = 6 Then
                If rcmvchqq <> "" Then
                    childqq = rcmpurqq & " union all  " & rcmvchqq & " order by  type,sdate,sno"
                Else
                    childqq = rcmpurqq & " order by  type,purchase.sdate,val( purchase.sno)"
                End If
            Else
                If qqtype = 5 Then
                    If rcmmjrqq <> "" Then
                        childqq = rcmpurqq & " union all " & rcmmjrqq & " order by  type,sdate,sno"
                    Else
                        childqq = rcmpurqq & " order by  type,purchase.sdate,val( purchase.sno)"
                    End If
                Else
                    If qqtype = 4 Then
                        childqq = rcmpurqq & " order by  type,purchase.sdate,val( purchase.sno)"
                    Else
                        If qqtype = 3 Then
                            If rcmvchqq <> "" And rcmmjrqq <> "" Then
                                childqq = rcmvchqq & " union all " & rcmmjrqq & " order by  type,sdate,sno"
                            End If
                        Else
                            If qqtype = 2 Then
                                If rcmvchqq <> "" Then
                                    childqq = rcmvchqq & " order by  type,voucher.mdate,voucher.csno"
                                End If
                            Else
                                If qqtype = 1 Then
                                    If rcmmjrqq <> "" Then
                                        childqq = rcmmjrqq & " order by  type,mjournal.mdate,mjournal.autoinc"
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        End If
        ' dt1 drives the whole report: every one of its rows becomes one document block in the
        ' grid.
        dt1 = dorlelioFillTable(childqq, dc)
        ' These three queries feed the per-day totals. Purchases use the header GROSS. Vouchers
        ' and multi-journals use ReverseChargeBasisAmount when ReverseChargeBasis is 1 and the
        ' debit amount otherwise.
        rcmpurqq = "select distinct purchase.sdate,purchase.sno,1 AS type,purchase.GROSS from ((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join party on purchase.pcode=party.pcode)left join product on purchasedetail.pno1=product.pno1 where sdate between #" & sdate & "# and #" & edate & "# and purchase.prodtax=0  and (product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null) and (party.bstno='' or party.bstno is null) "
        rcmvchqq = "select distinct voucher.mdate as sdate,voucher.mno as sno,2 AS type,iif(voucher.ReverseChargeBasis=1,voucher.ReverseChargeBasisAmount,voucherdetail.dramount) as gross from (((voucher left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)left join voucherdetail on voucher.mno=voucherdetail.mno)left join party on voucherdetail.pcode=party.pcode)left join productServe on voucherrevchargedetail.pno1=ProductServe.itemno where voucher.mdate between #" & sdate & "# and #" & edate & "#  and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and voucherdetail.acctype='Dr' and voucher.voucherstate=2  group by voucher.mdate,voucher.mno,iif(voucher.ReverseChargeBasis=1,voucher.ReverseChargeBasisAmount,voucherdetail.dramount)"
        rcmmjrqq = "select distinct mjournal.mdate as sdate,mjournal.mno as sno,3 AS type,iif(mjournal.ReverseChargeBasis=1,mjournal.ReverseChargeBasisAmount,mjournaldetail.dramount) as gross from (((mjournal left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)left join mjournaldetail on mjournal.mno=mjournaldetail.mno)left join party on mjournaldetail.pcode=party.pcode)left join productServe on mjournalrevchargedetail.pno1=ProductServe.itemno where mjournal.mdate between #" & sdate & "# and #" & edate & "#  and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and (party.bstno='' or party.bstno is null) and mjournaldetail.acctype='Dr'  group by mjournal.mdate,mjournal.mno,iif(mjournal.ReverseChargeBasis=1,mjournal.ReverseChargeBasisAmount,mjournaldetail.dramount) "
        childqq = ""
        If qqtype = 7 Then
            If rcmvchqq <> "" And rcmmjrqq <> "" Then
                ' The inner query sums gross per document (sdate, sno, type), and the outer query
                ' sums those per date and type into fgross. Example: two vouchers dated the same
                ' day with gross 3000 and 4000 give one row with fgross 7000.
                childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmpurqq & " union all " & rcmvchqq & " union all " & rcmmjrqq & "  )as dd  group by sdate,sno,type) as mr group by sdate,type  order by  sdate"
            Else
                childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmpurqq & ") as dd group by sdate,val(purchase.sno),type as mr group by sdate,type order by  sdate"
            End If
        Else
            If qqtype = 6 Then
                If rcmvchqq <> "" Then
                    childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmpurqq & " union all  " & rcmvchqq & ") as dd group by sdate,sno,type) as mr group by sdate,type order by  sdate"
                Else
                    childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmpurqq & ") as dd group by sdate,val(purchase.sno),type as mr group by sdate,type order by  sdate"
                End If
            Else
                If qqtype = 5 Then
                    If rcmmjrqq <> "" Then
                        childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmpurqq & " union all " & rcmmjrqq & ") as dd group by sdate,sno,type) as mr group by sdate,type order by  sdate"
                    Else
                        childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmpurqq & ") as dd group by sdate,val(purchase.sno),type as mr group by sdate,type order by  sdate"
                    End If
                Else
                    If qqtype = 4 Then
                        childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmpurqq & ") as dd group by sdate,val(purchase.sno),type as mr group by sdate,type order by  sdate"
                    Else
                        If qqtype = 3 Then
                            If rcmvchqq <> "" And rcmmjrqq <> "" Then
                                childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmvchqq & " union all " & rcmmjrqq & ") as dd group by sdate,sno,type) as mr group by sdate,type order by  sdate"
                            End If
                        Else
                            If qqtype = 2 Then
                                If rcmvchqq <> "" Then
                                    childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmvchqq & ") as dd group by sdate,sno,type) as mr group by sdate,type order by  sdate"
                                End If
                            Else
                                If qqtype = 1 Then
                                    If rcmmjrqq <> "" Then
                                        childqq = "select sdate,type,sum(sgross) as fgross from  (select sdate,sno,type,sum(gross) as sgross from (" & rcmmjrqq & ") as dd group by sdate,sno,type) as mr group by sdate,type order by  sdate"
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        End If
        ' rcmpurset holds one fgross per date and type, ordered by date only. appliedcheckflag
        ' walks it in step with the date changes in dt1.
        rcmpurset = dorlelioFillTable(childqq, dc)
        tempif = 0
        tempacno = 0
        ' rnum is the grid row being written. Output starts at row 1 because of the two rows added
        ' earlier.
        rnum = 1
        tempacname = ""
        ' appliedcheckflag is the current row index into rcmpurset, starting at that set's first
        ' day.
        appliedcheckflag = 0
        For a = 0 To dt1.Rows.Count - 1
            rcmpurqq = ""
            rcmvchqq = ""
            ' declay starts as the default DateTime, so the first document always counts as a
            ' change of date.
            tempsdate = dt1.Rows(a).Item("sdate")
            If tempsdate <> declay Then
                ' The index moves one step per new date but never on the first row. Example: dt1
                ' dates of 01, 01 and 02 use rcmpurset rows 0, 0 and 1.
                If a > 0 And appliedcheckflag <= rcmpurset.Rows.Count - 1 Then
                    appliedcheckflag = appliedcheckflag + 1
                End If
                ' countdaytotal counts the documents of the day just finished. A "Day Total" row
                ' is written only when that day had two or more; a single-document day gets none.
                If countdaytotal > 1 Then
                    dg.Rows(rnum).Cells(3).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(3).Value = "Day Total"
                    dg.Rows(rnum).Cells(4).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(4).Value = Format(Val(daygtotal), "########0.00")
                    dg.Rows(rnum).Cells(7).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(7).Value = Format(Val(daygtotalrevval), "########0.00")
                    dg.Rows(rnum).Cells(8).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(8).Value = Format(Val(taxtotal), "########0.00")
                    dg.Rows(rnum).Cells(9).Style.BackColor = Color.Yellow
                    ' inda is an Integer, so each tax amount added to it is rounded to a whole
                    ' number. This TAX AMT day total can therefore differ from the sum of the
                    ' per-line values shown above it.
                    dg.Rows(rnum).Cells(9).Value = Format(Val(inda), "########0.00")
                    dg.Rows(rnum).Cells(14).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(14).Value = Format(Val(sgsttotal), "########0.00")
                    dg.Rows(rnum).Cells(13).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(13).Value = Format(Val(cgsttotal), "########0.00")
                    dg.Rows(rnum).Cells(12).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(12).Value = Format(Val(igsttotal), "########0.00")
                    ' The total takes the current row, and a fresh row is added so the next
                    ' document starts below it.
                    dg.Rows.Add()
                    rnum = rnum + 1
                End If
                ' All day accumulators restart for the new date, whether or not a total row was
                ' written.
                countdaytotal = 0
                daygtotal = 0
                taxtotal = 0
                sgsttotal = 0
                cgsttotal = 0
                igsttotal = 0
                cesstotal = 0
                daygtotalrevval = 0
                inda = 0
            End If
            tempdoctype = dt1.Rows(a).Item("doctype").ToString
            ' tempmdoctype is empty before the first row, so the first document always gets a
            ' header. After that, a header appears each time the doc type changes in the
            ' type-ordered list.
            doctypeclr = tempdoctype <> tempmdoctype
            If doctypeclr Then
                If dt1.Rows(a).Item("doctype") = "P" Then
                    dg.Rows(rnum).Cells(2).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(2).Value = "PURCHASE REVERSE"
                ElseIf dt1.Rows(a).Item("doctype") = "V" Then
                    dg.Rows(rnum).Cells(2).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(2).Value = "VOUCHER REVERSE"
                ElseIf dt1.Rows(a).Item("doctype") = "M" Then
                    dg.Rows(rnum).Cells(2).Style.BackColor = Color.Yellow
                    dg.Rows(rnum).Cells(2).Value = "MULTIVOUCHER REVERSE"

                End If
                ' A new doc-type section clears the tax and reverse-gross sums but keeps daygtotal
                ' and countdaytotal. A day that spans two doc types therefore mixes gross from
                ' both sections while its tax sums start over.
                taxtotal = 0
                sgsttotal = 0
                cgsttotal = 0
                igsttotal = 0
                cesstotal = 0
                daygtotalrevval = 0
                inda = 0
                taxamt = 0
                dg.Rows.Add()
                rnum = rnum + 1
            End If
            tempmdoctype = dt1.Rows(a).Item("doctype").ToString
            ' Each document block starts with its date in dd/MM/yy and a prefixed number (PUR-,
            ' VHR- or MJRL-) on its first row.
            dg.Rows(rnum).Cells(0).Value = Format(dt1.Rows(a).Item("sdate"), "dd/MM/yy")
            If dt1.Rows(a).Item("doctype") = "P" Then
                dg.Rows(rnum).Cells(1).Value = "PUR-" & dt1.Rows(a).Item("sno")
                ' The product list comes from the purchase lines for purchases, and from the
                ' reverse-charge detail tables for vouchers and multi-journals. Only items in
                ' category 0, 1 or null are listed.
                rcmpurqq = "select product.pname,product.pno1,product.prodpack from product left join purchasedetail on product.pno1=purchasedetail.pno1 where purchasedetail.sno='" & dt1.Rows(a).Item("sno") & "' and (product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null)"
                childqq = rcmpurqq
            ElseIf dt1.Rows(a).Item("doctype") = "V" Then
                dg.Rows(rnum).Cells(1).Value = "VHR-" & dt1.Rows(a).Item("sno")
                rcmvchqq = "select ProductServe.itemname as pname,ProductServe.itemno as pno1,ProductServe.prodpack from ProductServe left join voucherrevchargedetail on ProductServe.itemno=voucherrevchargedetail.pno1 where voucherrevchargedetail.sno='" & dt1.Rows(a).Item("sno") & "' and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null)"
                childqq = rcmvchqq
            ElseIf dt1.Rows(a).Item("doctype") = "M" Then
                dg.Rows(rnum).Cells(1).Value = "MJRL-" & dt1.Rows(a).Item("sno")
                rcmmjrqq = "select ProductServe.itemname as pname,ProductServe.itemno as pno1,ProductServe.prodpack from ProductServe left join mjournalrevchargedetail on ProductServe.itemno=mjournalrevchargedetail.pno1 where mjournalrevchargedetail.sno='" & dt1.Rows(a).Item("sno") & "' and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null)"
                childqq = rcmmjrqq
            End If
            dtpu = dorlelioFillTable(childqq, dc)
            tempif = 0
            ' tempif marks the block's first row, to which the figures below return. tempacno
            ' tracks the row just past the block, where the next document will start.
            tempacno = rnum
            tempif = rnum

            If dtpu.Rows.Count > 0 Then
                For ad = 0 To dtpu.Rows.Count - 1
                    ' Each product takes one row: its name goes under PRODUCT and its prodpack
                    ' under HSN, with an empty string when prodpack is null.
                    dg.Rows(rnum).Cells(2).Value = dtpu.Rows(ad).Item("pname")
                    dg.Rows(rnum).Cells(3).Value = IIf(IsDBNull(dtpu.Rows(ad).Item("PRODPACK")), "", dtpu.Rows(ad).Item("PRODPACK"))
                    dg.Rows.Add()
                    rnum = rnum + 1
                    tempacno = rnum
                Next
            Else

                ' A document without listed products still takes one row, so its gross and tax
                ' figures have somewhere to go.
                dg.Rows.Add()
                rnum = rnum + 1
                tempacno = rnum
            End If
            ' Writing returns to the block's first row, so gross, flags and tax sit beside the
            ' first product.
            rnum = tempif
            dg.Rows(rnum).Cells(4).Value = Format(Val(dt1.Rows(a).Item("gross").ToString), "########0.00")
            ' NEED TO APPLY here depends on the day's combined gross from rcmpurset, not on this
            ' document alone. A small document on a heavy day is therefore marked "Y".
            If Val(rcmpurset.Rows(appliedcheckflag).Item("fgross").ToString) > revlimit Then
                dg.Rows(rnum).Cells(6).Value = "Y"
            Else
                dg.Rows(rnum).Cells(6).Value = "N"
            End If
            tempacname = ""

            If tempsdate = declay Then
                If tempacname = "" Then
                    daysum = daysum + Val(dt1.Rows(a - 1).Item("gross").ToString)
                End If
                tempacname = tempsdate
                daysum = daysum + Val(dt1.Rows(a).Item("gross").ToString)

            ElseIf tempsdate <> declay Then

                tempacname = ""
                daysum = 0
            End If
            ' declay keeps this row's date so the next row can detect a change of day.
            declay = dt1.Rows(a).Item("sdate")
            daygtotal = daygtotal + Val(dt1.Rows(a).Item("gross").ToString)
            ' Reverse-charge detail is fetched when the document's own gross exceeds revlimit or
            ' when it is flagged ReverseChargeBasis = 1. Example: with revlimit 5000, a gross of
            ' 6000 qualifies even with the flag at 0, and a flagged gross of 2000 qualifies as
            ' well.
            If Val(dt1.Rows(a).Item("gross").ToString) > Val(revlimit) Or Val(dt1.Rows(a).Item("ReverseChargeBasis").ToString) = 1 Then
                If Val(dt1.Rows(a).Item("gross").ToString) > Val(revlimit) Then
                    dg.Rows(rnum).Cells(6).Value = "Y"
                End If
                rcmpurqq = ""
                rcmvchqq = ""
                If dt1.Rows(a).Item("doctype") = "P" Then
                    ' Detail rows come only from documents with ReverseChargeBasis = 1. Every row
                    ' repeats the header's ReverseChargeBasisAmount as gross, and discountrs and
                    ' DisForNet are fixed at 0.
                    rcmpurqq = "select purrevchargedetail.sno,purchase.Revprodtax,purchase.ReverseChargeBasisAmount as gross,purrevchargedetail.quantity as qtybilled,purrevchargedetail.freequantity as qtyfree,purrevchargedetail.purchaserate,purrevchargedetail.mrp,purrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, purrevchargedetail.taxplan as taxper from (purchase left join purrevchargedetail on purchase.sno=purrevchargedetail.sno) left join product on purrevchargedetail.pno1=product.pno1 where purchase.ReverseChargeBasis=1 and (product.gstProdCategory=0 or product.gstProdCategory=1 or  product.gstProdCategory is null) and purrevchargedetail.sno='" & dt1.Rows(a).Item("sno") & "'"
                    childqq = rcmpurqq
                ElseIf dt1.Rows(a).Item("doctype") = "V" Then
                    rcmvchqq = "select voucherrevchargedetail.sno,voucher.Revprodtax,voucher.ReverseChargeBasisAmount as gross,voucherrevchargedetail.quantity as qtybilled,voucherrevchargedetail.freequantity as qtyfree,voucherrevchargedetail.purchaserate,voucherrevchargedetail.mrp,voucherrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, voucherrevchargedetail.taxplan as taxper from (voucher left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno) left join ProductServe on voucherrevchargedetail.pno1=ProductServe.itemno where voucher.ReverseChargeBasis=1 and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and voucherrevchargedetail.sno='" & dt1.Rows(a).Item("sno") & "' "
                    childqq = rcmvchqq
                ElseIf dt1.Rows(a).Item("doctype") = "M" Then
                    rcmmjrqq = "select mjournalrevchargedetail.sno,mjournal.Revprodtax,mjournal.ReverseChargeBasisAmount as gross,mjournalrevchargedetail.quantity as qtybilled,mjournalrevchargedetail.freequantity as qtyfree,mjournalrevchargedetail.purchaserate,mjournalrevchargedetail.mrp,mjournalrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, mjournalrevchargedetail.taxplan as taxper from (mjournal left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno) left join ProductServe on mjournalrevchargedetail.pno1=ProductServe.itemno where mjournal.ReverseChargeBasis=1 and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and mjournalrevchargedetail.sno='" & dt1.Rows(a).Item("sno") & "' "
                    childqq = rcmmjrqq
                End If
                dtpu = dorlelioFillTable(childqq, dc)
                ' SELF INV APPLIED is "Y" exactly when at least one reverse-charge detail row
                ' exists. A document over the limit without such rows shows "N".
                If dtpu.Rows.Count > 0 Then
                    dg.Rows(rnum).Cells(5).Value = "Y"
                Else
                    dg.Rows(rnum).Cells(5).Value = "N"
                End If
                If dtpu.Rows.Count > 0 Then

                    ' The header amount is repeated on every detail row, so it is read once from
                    ' the first row for REV GROSS and the day's reverse-gross sum.
                    dg.Rows(rnum).Cells(7).Value = Format(Val(dtpu.Rows(0).Item("gross").ToString), "########0.00")
                    daygtotalrevval = daygtotalrevval + Val(dtpu.Rows(0).Item("gross").ToString)
                    stax = 0
                    tax = 0
                    sgst = 0
                    cgst = 0
                    igst = 0
                    cess = 0
                    tempif = rnum
                    For a1 = 0 To dtpu.Rows.Count - 1
                        tax = 0
                        taxamt = 0
                        grdtax = ""
                        discount = 0
                        ' Both discount columns are selected as the constant 0, so the rupee
                        ' discount handed to the tax routine is 0. Only discountper can reduce the
                        ' amount.
                        discount = dtpu.Rows(a1).Item("discountrs") + dtpu.Rows(a1).Item("DisForNet")
                        ' grdtax is cleared just before this call and read right after it, so the
                        ' call is expected to fill it with the tax breakdown string. It stays
                        ' empty when there is nothing to split.
                        trate = dorlelioCalTaxAmt(dc, dtpu.Rows(a1).Item("taxper"), dtpu.Rows(a1).Item("qtybilled"), dtpu.Rows(a1).Item("purchaserate"), dtpu.Rows(a1).Item("mrp"), dtpu.Rows(a1).Item("qtyfree"), dtpu.Rows(a1).Item("discountper"), 0, 0, 0, discount, grdtax, dtet, dt3, "DORLELIO", 0, Nothing)
                        totalrevvaluesum = 0
                        taxablevalue = 0
                        stax = 0
                        gtotal = 0
                        ' With an empty breakdown, only TAX AMT is written, as 0.0 from the reset
                        ' taxamt.
                        If grdtax <> "" Then
                            ' grdtax holds entries separated by "|DORLELIO|", each made of ";"
                            ' fields. Field 0 is shown as TAXABLE AMT, field 1 is summed into the
                            ' RATE column, field 2 is the component amount, field 3 is looked up
                            ' in dtparty, and field 5 picks the component. Example: two entries
                            ' with field 0 = 1000, field 1 = 9, field 2 = 90 and kinds 0 and 2
                            ' give TAXABLE AMT 1000.0, RATE 18.00, SGST 90.00, CGST 90.00 and TAX
                            ' AMT 180.0.
                            taxname = Split(grdtax, "|DORLELIO|")
                            tax = 0
                            sgst = 0
                            cgst = 0
                            igst = 0
                            cess = 0
                            For k = 0 To taxname.Length - 1
                                taxname1 = Split(taxname(k), ";")
                                acname = ""
                                acname = asFilterParty(dtparty, Val(taxname1(3)))
                                totalrevvaluesum = totalrevvaluesum + Val(taxname1(1))
                                ' TAXABLE AMT comes from the first entry alone. Later entries of
                                ' the same line are taken to share that base and are not added
                                ' again.
                                If taxablevalue = 0 Then
                                    taxablevalue = Val(taxname1(0))
                                End If
                                ' Val("") is 0, so the non-empty test stops a missing kind field
                                ' from being counted as SGST.
                                If Val(taxname1(5)) = 0 And taxname1(5) <> "" Then
                                    stax = stax + Val(taxname1(1))
                                    dg.Rows(rnum).Cells(10).Value = dtpu.Rows(a1).Item("taxper")
                                    dg.Rows(rnum).Cells(11).Value = Format(stax, "#######0.00")
                                    sgsttotal = sgsttotal + Val(taxname1(2))
                                    sgst = sgst + Val(taxname1(2))
                                    dg.Rows(rnum).Cells(14).Value = Format(sgst, "#######0.00")
                                    taxamt = taxamt + Val(sgst)
                                    inda = inda + Val(sgst)
                                ElseIf Val(taxname1(5)) = 1 Then
                                    ' Kinds 0, 1 and 2 add their field 1 into stax, shown under
                                    ' RATE. Cess, kind 4, does not change the rate, and any other
                                    ' kind is ignored entirely.
                                    stax = stax + Val(taxname1(1))
                                    dg.Rows(rnum).Cells(10).Value = dtpu.Rows(a1).Item("taxper")
                                    dg.Rows(rnum).Cells(11).Value = Format(stax, "#######0.00")
                                    igsttotal = igsttotal + Val(taxname1(2))
                                    igst = igst + Val(taxname1(2))
                                    dg.Rows(rnum).Cells(12).Value = Format(igst, "#######0.00")
                                    taxamt = taxamt + Val(igst)
                                    inda = inda + Val(igst)
                                ElseIf Val(taxname1(5)) = 2 Then
                                    stax = stax + Val(taxname1(1))
                                    dg.Rows(rnum).Cells(10).Value = dtpu.Rows(a1).Item("taxper")
                                    dg.Rows(rnum).Cells(11).Value = Format(stax, "#######0.00")
                                    cgsttotal = cgsttotal + Val(taxname1(2))
                                    cgst = cgst + Val(taxname1(2))
                                    dg.Rows(rnum).Cells(13).Value = Format(cgst, "#######0.00")
                                    taxamt = taxamt + Val(cgst)
                                    inda = inda + Val(cgst)
                                ElseIf Val(taxname1(5)) = 4 Then
                                    ' Cess is summed per line and per day, but the "Day Total" row
                                    ' has no CESS cell, so cesstotal never appears in the grid.
                                    cesstotal = cesstotal + Val(taxname1(2))
                                    cess = cess + Val(taxname1(2))
                                    dg.Rows(rnum).Cells(15).Value = Format(cess, "#######0.00")
                                    taxamt = taxamt + Val(cess)
                                    inda = inda + Val(cess)
                                End If
                            Next
                            ' taxtotal feeds the day's TAXABLE AMT total, one taxable base per
                            ' detail line.
                            taxtotal = taxtotal + Val(taxablevalue)
                            tax = tax + Val(taxablevalue)
                            dg.Rows(rnum).Cells(8).Value = Format(tax, "#######0.0")
                        End If
                        dg.Rows(rnum).Cells(9).Value = Format(taxamt, "#######0.0")
                        ' Each reverse-charge detail line moves one row down. Its tax figures sit
                        ' on the product rows of the block in order, and the block end stored in
                        ' tempacno still decides where the next document begins.
                        rnum = rnum + 1
                    Next
                End If

            Else


                If Val(dt1.Rows(a).Item("ReverseChargeBasis").ToString) = 1 Then
                    dg.Rows(rnum).Cells(5).Value = "Y"
                Else
                    dg.Rows(rnum).Cells(5).Value = "N"
                End If
                ' Documents under the limit and not flagged for reverse charge get no tax split.
                ' NEED TO APPLY is still decided by the day's combined gross from rcmpurset.
                dg.Rows(rnum).Cells(6).Value = "N"
                If Val(rcmpurset.Rows(appliedcheckflag).Item("fgross").ToString) > revlimit Then
                    dg.Rows(rnum).Cells(6).Value = "Y"
                Else
                    dg.Rows(rnum).Cells(6).Value = "N"
                End If
            End If
            ' Writing resumes after this document's product rows, whatever row the tax lines ended
            ' on.
            rnum = tempacno
            ' Each document counts toward the current day, so the next change of date knows
            ' whether a "Day Total" row is due.
            countdaytotal = countdaytotal + 1
            If daysum > revlimit Then
            End If
        Next
        ' After the loop, the last day is closed here, with the same more-than-one-document rule
        ' the loop uses on each change of date.
        If countdaytotal > 1 Then
            dg.Rows(rnum).Cells(3).Style.BackColor = Color.Yellow
            dg.Rows(rnum).Cells(3).Value = "Day Total"
            dg.Rows(rnum).Cells(4).Style.BackColor = Color.Yellow
            dg.Rows(rnum).Cells(4).Value = Format(Val(daygtotal), "########0.00")
            dg.Rows(rnum).Cells(7).Style.BackColor = Color.Yellow
            dg.Rows(rnum).Cells(7).Value = Format(Val(daygtotalrevval), "########0.00")
            dg.Rows(rnum).Cells(8).Style.BackColor = Color.Yellow
            dg.Rows(rnum).Cells(8).Value = Format(Val(taxtotal), "########0.00")
            dg.Rows(rnum).Cells(9).Style.BackColor = Color.Yellow
            dg.Rows(rnum).Cells(9).Value = Format(Val(inda), "########0.00")
            dg.Rows(rnum).Cells(14).Style.BackColor = Color.Yellow
            dg.Rows(rnum).Cells(14).Value = Format(Val(sgsttotal), "########0.00")
            dg.Rows(rnum).Cells(13).Style.BackColor = Color.Yellow
            dg.Rows(rnum).Cells(13).Value = Format(Val(cgsttotal), "########0.00")
            dg.Rows(rnum).Cells(12).Style.BackColor = Color.Yellow
            dg.Rows(rnum).Cells(12).Value = Format(Val(igsttotal), "########0.00")
            dg.Rows.Add()
            rnum = rnum + 1
        End If
        ' Columns 0 to 6 hold text and flags and align left, and the amount columns from 7 on
        ' align right. GROSS and TAX are then switched to right and left alignment respectively.
        For l = 0 To 6
            dg.Columns(l).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        Next
        For l = 7 To dg.ColumnCount - 1
            dg.Columns(l).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        ' Only these columns get fixed widths, and the rest keep the grid's default width.
        dg.Columns(0).Width = 70
        dg.Columns(1).Width = 70
        dg.Columns(2).Width = 150
        dg.Columns(3).Width = 80
        dg.Columns(5).Width = 70
        dg.Columns(6).Width = 70
        dg.Columns(10).Width = 70
        dg.Columns(11).Width = 60
    End Sub
End Module
