' Builds an HSN bill-wise GST report in dtMain for the sale or purchase side chosen by the user,
' over the period held in P_Dt1 and P_Dt2. Selection forms set the side and the source: main
' bills, transfers, or both. Queries then find the tax accounts, product packs and tax plans in
' use, and the shared temp table is used twice: once to dedupe the pack list, then to carry each
' plan's rate and GST type into the main grouped query. Two passes over that result follow. The
' first only adds empty rows to dtMain, and the second fills them by index, one block per pack and
' tax plan. It calls pmsCalTaxAmt for each line to split the tax into columns, then writes group
' totals and a grand total.
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' dtMain needs writable columns 0 to 8. k is an output: it gets a comma list of the dtMain row
    ''' indices that hold group headers and the grand total. lbl gets the report title. Passing
    ''' useCusParty as False skips the second selection form and reports only main bills.
    ''' </summary>
    Private Sub MR_HSNWISE(dtMain As System.Data.DataTable, FromDate As Date, ToDate As Date,
    asCon As OleDbConnection, ByRef k As String, lbl As Label, Optional useCusParty As Boolean = True)
        ' Any runtime error below sends execution on to the following statement instead of ending
        ' the method.
        On Error Resume Next
        Dim dt1 As DataTable = New DataTable
        Dim dt2 As DataTable = New DataTable
        Dim dt3 As DataTable = New DataTable
        Dim dt4 As DataTable = New DataTable
        Dim dt5 As DataTable = New DataTable
        Dim row As DataRow
        Dim dt As DataTable = New DataTable
        Dim arrs9 As DataTable = New DataTable
        Dim dtIns As DataTable = New DataTable
        Dim dt7 As DataTable = New DataTable
        Dim dt8 As DataTable = New DataTable
        Dim dt9 As DataTable = New DataTable
        Dim cessTot, taxTot, sA, rowAmt, rowCess, chk4, saleRate, orgRate As Double
        Dim i10, i4, g13, i7, jk, ok3, i6 As Integer
        Dim str, cuscod, caption, stx, a1, s1, stp, sLen1, sLen2, s2, s3, s4, strNew As String
        Dim dtPlan As DataTable = New DataTable
        Dim dtPlanStr As DataTable = New DataTable
        Dim dtParty As DataTable = New DataTable
        Dim dtcom As DataTable = New DataTable
        ' The lookup tables are loaded once and reused for every line. dtPlan and dtPlanStr go to
        ' pmsCalTaxAmt and dtParty goes to asFilterParty, so no query is run per line for them.
        dtPlan = pmsFillTable("Select * from taxplan", asCon)
        dtPlanStr = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtcom = pmsFillTable("select * from Company", asCon)
        Dim sagr, qtyagr, disAmt, kk, qtyTot, cesss, camts, cov, csv, cessAmtFree, grpQty, grandTaxable, qtyTot1,
            grpAmt5, grpAmt6, grpAmt7, grpCess, totAmt5, totAmt6, totAmt7, totCess As Double
        Dim i9, LenS, kj As Integer
        Dim strF, str2 As String
        Dim dqtyB(), dqtyFREE(), dqtyRepl(), dDis(), dTOT(), SSTot(), disst(), pqty(), pqtyfree(), pqtyRepl(),
            basicrate(), rateFree(), intDIS(), rateWD(), qtyFree(), amtFree(), camtfree(), rateOld(), cess(), cessFree() As Object
        Dim oldstr As String = ""
        ' The dates passed in are replaced here, so every query below uses P_Dt1 and P_Dt2
        ' whatever the caller supplied.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)
        Dim chk1, chk2, chk3, qtyFreeTot, amtFreeTot, g12, kj1 As Double
        Dim str11 As String
        Dim kkk, a As Double
        Dim dtc As DataTable = New DataTable
        Dim dtd As DataTable = New DataTable
        Dim dte As DataTable = New DataTable
        kj = 0
        LenS = 0
        Dim saletype As Integer = 1
        Dim str9 As String
        ' The form lists the two choices named in cuscod. The code reads grid row 0 as sale and
        ' row 1 as purchase, using the check box in cell 0.
        cuscod = "|SL|SALE,PURCHASE" : caption = "Select All" : stx = "1000" : a1 = "1"
        JK_LoadCusparty(cuscod, 1, caption, stx, a1, 2, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
        ' JK_Close means the user dismissed the form. The method then ends with dtMain, lbl and k
        ' untouched.
        If JK_FrmCusparty.JK_Close Then Exit Sub
        ' Row 0 is tested first, so checking both boxes gives sale, and checking neither also
        ' falls back to sale.
        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
            saletype = 1
        ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
            saletype = 2
        Else
            saletype = 1
        End If
        If saletype = 1 Then
            lbl.Text = "HSN BILL WISE:SALE [" & Format(FromDate, "dd/MM/yyyy") & " To " & Format(ToDate, "dd/MM/yyyy") & "]"
        ElseIf saletype = 2 Then
            lbl.Text = "HSN BILL WISE:PURCHASE [" & Format(FromDate, "dd/MM/yyyy") & " To " & Format(ToDate, "dd/MM/yyyy") & "]"
        End If
        ' i10 selects the source: 1 is main bills only, 2 is transfers only, 3 is both. It starts
        ' at 1, so that value stands when useCusParty is False or when the second form has no box
        ' checked.
        i10 = 1
        If useCusParty Then
            If saletype = 1 Then
                cuscod = "|SL|SALE,TRANSFEROUT" : caption = "Select All" : stx = "1000" : a1 = "1"
                JK_LoadCusparty(cuscod, 1, caption, stx, a1, 2, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' Both rows checked means both sources (3). Otherwise the first checked row wins.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True _
                    And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    i10 = 3 ' BOTH
                ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    i10 = 1 ' SALE
                ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    i10 = 2 ' TRANSFER OUT
                End If
                JK_FrmCusparty.Close()
            ElseIf saletype = 2 Then
                cuscod = "|SL|PURCHASE,TRANSFERIN" : caption = "Select All" : stx = "1000" : a1 = "1"
                JK_LoadCusparty(cuscod, 1, caption, stx, a1, 2, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True _
                    And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    i10 = 3 ' BOTH
                ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    i10 = 1 ' purchase
                ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    i10 = 2 ' TRANSFER IN
                End If
                JK_FrmCusparty.Close()
            End If
        Else
            i10 = 1
        End If
        ' strF collects the distinct tax-plan account codes used by detail lines dated inside the
        ' range. For both sources the two selects are joined with UNION, which also drops codes
        ' present in both.
        strF = ""
        Dim dt_accno As DataTable = New DataTable
        If saletype = 1 Then
            If i10 = 1 Then
                ' Dates are written as Jet/Access #...# literals with month first. The escaped
                ' slash keeps the separator a literal slash whatever the machine's date separator
                ' is.
                strF = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan " _
                & "on saledetail.taxper=taxplan.taxname " _
                & "where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ElseIf i10 = 2 Then
                strF = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan " _
                & "on transferoutdetail.taxper=taxplan.taxname " _
                & "where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ElseIf i10 = 3 Then
                str = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan " _
                & "on saledetail.taxper=taxplan.taxname " _
                & "where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                str9 = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan " _
                & "on transferoutdetail.taxper=taxplan.taxname " _
                & "where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strF = str & " UNION " & str9
            End If
        ElseIf saletype = 2 Then
            If i10 = 1 Then
                ' The purchase side links header to detail on sno and filters on sdate, where the
                ' sale side uses invno and invdate.
                strF = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan " _
                & "on purchasedetail.taxper=taxplan.taxname " _
                & "where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ElseIf i10 = 2 Then
                strF = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan " _
                & "on transferindetail.taxper=taxplan.taxname " _
                & "where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ElseIf i10 = 3 Then
                str = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan " _
                & "on purchasedetail.taxper=taxplan.taxname " _
                & "where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                str9 = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan " _
                & "on transferindetail.taxper=taxplan.taxname " _
                & "where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strF = str & " UNION " & str9
            End If
        End If

        dt_accno = pmsFillTable(strF, asCon)
        Dim str1 As String = ""
        Dim dtHsn As DataTable
        Dim strp As String
        Dim rs, dt6, rshp, dtb, dt10, dt11 As DataTable
        Dim strarry2() As String
        Dim chkFlag As Boolean
        ' The codes are joined without quotes, e.g. 12 and 15 become "12,15", because the string
        ' is placed straight into numeric IN lists below.
        For i7 = 0 To dt_accno.Rows.Count - 1
            If str1 = "" Then
                str1 = CStr(dt_accno.Rows(i7)("acc_cd"))
            Else
                str1 = str1 & "," & CStr(dt_accno.Rows(i7)("acc_cd"))
            End If
        Next
        ' No account codes means no taxed lines in the period. The user is told and the method
        ' leaves before dtMain or k is changed.
        If str1 = "" Then
            MsgBox("No Transaction Exist")
            Exit Sub
        End If
        ' LenS is three times the number of parties with accounttype 20 among those account codes,
        ' and it sizes the arrays below.
        dtd = pmsFillTable("select count(*) as qq from party where accounttype=20 and pcode in (" & str1 & ")", asCon)
        LenS = dtd.Rows(0)("qq")
        LenS = LenS * 3
        dtd.Dispose()
        dtd = pmsFillTable("select party.* from party where accounttype=20 and pcode in (" & str1 & ") order by pcode", asCon)
        kkk = 0 : a = 0 : qtyTot = 0 : cesss = 0
        camts = 0 : cov = 0 : csv = 0 : cessAmtFree = 0

        ' ReDim takes an upper bound, so each array gets LenS + 1 elements.
        ReDim dqtyB(LenS)
        ReDim dqtyFREE(LenS)
        ReDim dqtyRepl(LenS)
        ReDim dDis(LenS)
        ReDim dTOT(LenS)
        ReDim SSTot(LenS)
        ReDim disst(LenS)
        ReDim pqty(LenS)
        ReDim pqtyfree(LenS)
        ReDim pqtyRepl(LenS)
        ReDim basicrate(LenS)
        ReDim rateFree(LenS)
        ReDim intDIS(LenS)
        ReDim rateWD(LenS)
        ReDim qtyFree(LenS)
        ReDim amtFree(LenS)
        ReDim camtfree(LenS)
        ReDim rateOld(LenS)
        ReDim cess(LenS)
        ReDim cessFree(LenS)
        i9 = 1
        g12 = 0
        kj1 = 0
        qtyFreeTot = 0
        amtFreeTot = 0
        sagr = 0
        qtyagr = 0
        chk1 = 0
        chk2 = 0
        chk3 = 0
        sA = 0

        dtHsn = New DataTable
        rs = New DataTable
        dt6 = New DataTable
        rshp = New DataTable
        dtb = New DataTable
        dt10 = New DataTable
        dt11 = New DataTable
        If saletype = 1 Then
            str = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            If i10 = 1 Then
                str = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            ElseIf i10 = 2 Then
                str = "select pno1 from transferoutdetail where invno in (select invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            ElseIf i10 = 3 Then
                str = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#)  Union " &
                    "select pno1 from transferoutdetail where invno in (select invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            End If
        ElseIf saletype = 2 Then
            str = "select pno1 from purchasedetail where sno in (select sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            If i10 = 1 Then
                str = "select pno1 from purchasedetail where sno in (select sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            ElseIf i10 = 2 Then
                str = "select pno1 from transferindetail where sno in (select sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            ElseIf i10 = 3 Then
                str = "select pno1 from purchasedetail where sno in (select sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#)  Union " &
                    "select pno1 from transferindetail where sno in (select sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            End If
        End If
        ' When lines exist, strp is the product-number query text itself, embedded as a subquery
        ' in the next IN. When none exist it is "0", so the IN list stays valid SQL.
        strp = ""
        dtHsn = pmsFillTable(str, asCon)
        If Val(dtHsn.Rows.Count) > 0 Then
            strp = str
        Else
            strp = "0"
        End If
        ' Only products with gstProdCategory 0, 1 or null are kept. A null or empty ProdPack is
        ' read as the word Blank so it survives the staging below.
        str = "SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','Blank',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" _
      & strp _
      & ") and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) order by product.ProdPack "
        rs = pmsFillTable(str, asCon)
        str = ""
        ' pmsFillTable is also used for action statements, and the table it returns is ignored.
        ' Clearing temp first keeps rows from earlier runs out of the distinct list.
        str = "delete * from temp"
        rshp = pmsFillTable(str, asCon)
        For i7 = 0 To rs.Rows.Count - 1
            ' Apostrophes are doubled so a pack name can sit inside a SQL string literal.
            str = "insert into temp(dstring1) values('" & rs.Rows(i7)("ProdPack").ToString.Replace("'", "''") & "')"
            rshp = pmsFillTable(str, asCon)
        Next
        ' Reading temp back with DISTINCT gives one sorted row per pack, however many products
        ' share it.
        str = "select distinct dstring1 as ProdPack from temp order by dstring1"
        rs = pmsFillTable(str, asCon)
        kk = 0
        str11 = ""
        ' str11 becomes the quoted IN list of packs for the main query. Blank is turned back into
        ' an empty string, so packs X and Blank give "'X',''" in sorted order.
        For i7 = 0 To rs.Rows.Count - 1
            If str11 = "" Then
                str11 = "'" & IIf(rs.Rows(i7)("ProdPack") = "Blank", "", rs.Rows(i7)("ProdPack").ToString.Replace("'", "''")) & "'"
            Else
                str11 = str11 & ",'" & IIf(rs.Rows(i7)("ProdPack") = "Blank", "", rs.Rows(i7)("ProdPack").ToString.Replace("'", "''")) & "'"
            End If
        Next
        ' temp is emptied again because it is about to be reused for tax plans.
        str = "delete * from temp"
        arrs9 = pmsFillTable(str, asCon)
        Dim gstrTrue As String
        ' Plans on accounts outside GSTTYPE 1 keep their full percent, but only where gsttype is
        ' not 0.
        str = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        ' Plans on GSTTYPE 1 accounts get half their percent as ddouble, so 18 becomes 9.
        gstrTrue = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        ' The two plan sets are joined with UNION ALL, so a plan found by both selects gives two
        ' rows.
        arrs9 = pmsFillTable(str & " union all " & gstrTrue, asCon)
        For i9 = 0 To arrs9.Rows.Count - 1
            ' Each plan goes into temp as dstring (plan name), ddouble (the percent from above)
            ' and dinteger (GST type). The main query left-joins detail taxper to dstring to pick
            ' these up, and lines whose plan is not in temp get nulls there.
            str = "insert into temp(dstring,ddouble,dinteger) values ('" & arrs9.Rows(i9).Item(0).ToString.Replace("'", "''") & "'," & arrs9.Rows(i9).Item(1) & "," & arrs9.Rows(i9).Item(2) & ")"
            dtIns = pmsFillTable(str, asCon)
        Next
        arrs9.Dispose()
        dtIns.Dispose()
        str = ""
        ' Each result row is one pack, bill, tax plan, discount percent, rate, MRP, original rate
        ' and party. Quantities, amounts and discounts are summed over the matching detail lines,
        ' and esssfree is free quantity times rate.
        If i10 = 3 Then
            If saletype = 1 Then
                str = "select Product.prodpack,sale.invdate,sale.SeriesName,sale.csno,sale.invno, saledetail.taxper,saledetail.discountper,  saledetail.rate, saledetail.mrp,saledetail.orgrate,party.pname, temp.ddouble , temp.dinteger,  sum(saledetail.discountrs) as drss, sum(saledetail.DisForNet) as disfr,sum(saledetail.quantity) as qqty,sum(saledetail.freequantity) as  qfree,sum(saledetail.repqty) as qrpl,sum(saledetail.amount) as sss, sum(saledetail.discount) as sdis,sum(saledetail.freequantity*saledetail.rate) as esssfree from (((sale left join saledetail on sale.invno=saledetail.invno) left join product on saledetail.pno1=product.pno1) LEFT JOIN temp ON saledetail.taxper = temp.dstring)left join party on sale.pcode=party.pcode where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and prodpack in (" & str11 & ") GROUP BY  Product.prodpack,sale.invdate,sale.SeriesName,sale.csno,sale.invno, saledetail.taxper,saledetail.discountper, saledetail.rate, saledetail.mrp,saledetail.orgrate,party.pname, temp.ddouble , temp.dinteger "
                str9 = "select Product.prodpack,transferout.invdate,transferout.SeriesName,transferout.csno,transferout.invno, transferoutdetail.taxper,transferoutdetail.discountper,  transferoutdetail.rate, transferoutdetail.mrp,transferoutdetail.orgrate,party.pname, temp.ddouble , temp.dinteger,  sum(transferoutdetail.discountrs) as drss, sum(transferoutdetail.DisForNet) as disfr,sum(transferoutdetail.quantity) as qqty,sum(transferoutdetail.freequantity) as  qfree,sum(transferoutdetail.repqty) as qrpl,sum(transferoutdetail.amount) as sss, sum(transferoutdetail.discount) as sdis,sum(transferoutdetail.freequantity*transferoutdetail.rate) as esssfree from (((transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) left join product on transferoutdetail.pno1=product.pno1) LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring)left join party on transferout.pcode=party.pcode where invdate between #" &
                    Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and prodpack in (" & str11 & ") GROUP BY  Product.prodpack,transferout.invdate,transferout.SeriesName,transferout.csno,transferout.invno, transferoutdetail.taxper,transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferoutdetail.orgrate,party.pname, temp.ddouble , temp.dinteger "
                ' The outer query regroups the union, so a sale row and a transfer row with equal
                ' keys become one row. The ordering by pack, ddouble, tax plan, date and bill
                ' number is what both passes below rely on, since they find group breaks by
                ' comparing each row with the one before.
                str = "select prodpack,invdate,SeriesName,csno,invno, taxper,discountper,  rate, mrp,orgrate,pname, ddouble ,dinteger,  sum(drss) as drss, sum(disfr) as disfr,sum(qqty) as qqty,sum(qfree) as  qfree,sum(qrpl) as qrpl,sum(sss) as sss, sum(sdis) as sdis,sum(esssfree) as esssfree from (" & str & "union all " & str9 & ") as jk  group by prodpack,invdate,SeriesName,csno,invno, taxper,discountper,  rate, mrp,orgrate,pname, ddouble ,dinteger  order by prodpack,ddouble,taxper,invdate,csno"
                dt = pmsFillTable(str, asCon)
            ElseIf saletype = 2 Then
                ' Purchase columns are renamed to the sale names: sdate becomes invdate, autoinc
                ' becomes csno, and purchaserate becomes rate. SeriesName, orgrate, drss and disfr
                ' are fixed as empty or 0, so the loops below read the same columns on either
                ' side.
                str = "select Product.prodpack,purchase.sdate as invdate,'' as SeriesName,purchase.autoinc as csno,purchase.invno, purchasedetail.taxper,purchasedetail.discountper,  purchasedetail.purchaserate as rate, purchasedetail.mrp,0 as orgrate,party.pname, temp.ddouble , temp.dinteger,  0 as drss, 0 as disfr,sum(purchasedetail.qtybilled) as qqty,sum(purchasedetail.qtyfree) as  qfree,sum(purchasedetail.qtyrepl) as qrpl,sum(purchasedetail.total) as sss, sum(purchasedetail.discountamount) as sdis,sum(purchasedetail.qtyfree*purchasedetail.purchaserate) as esssfree from (((purchase left join purchasedetail on purchase.sno=purchasedetail.sno) left join product on purchasedetail.pno1=product.pno1) LEFT JOIN temp ON purchasedetail.taxper = temp.dstring)left join party on purchase.pcode=party.pcode where sdate between #" &
                    Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and prodpack in (" & str11 & ") GROUP BY  Product.prodpack,purchase.sdate,invdate,purchase.autoinc,purchase.invno, purchasedetail.taxper,purchasedetail.discountper,purchasedetail.purchaserate,purchasedetail.mrp,party.pname, temp.ddouble , temp.dinteger "
                str9 = "select Product.prodpack,transferin.sdate as invdate,'' as SeriesName,transferin.autoinc as csno,transferin.invno, transferindetail.taxper,transferindetail.discountper,  transferindetail.purchaserate as rate, transferindetail.mrp,0 as orgrate,party.pname, temp.ddouble , temp.dinteger, 0 as drss, 0 as disfr,sum(transferindetail.qtybilled) as qqty,sum(transferindetail.qtyfree) as  qfree,sum(transferindetail.qtyrepl) as qrpl,sum(transferindetail.total) as sss, sum(transferindetail.discountamount) as sdis,sum(transferindetail.qtyfree*transferindetail.purchaserate) as esssfree from (((transferin left join transferindetail on transferin.sno=transferindetail.sno) left join product on transferindetail.pno1=product.pno1) LEFT JOIN temp ON transferindetail.taxper = temp.dstring)left join party on transferin.pcode=party.pcode where sdate between #" &
                    Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and prodpack in (" & str11 & ") GROUP BY  Product.prodpack,transferin.sdate,invdate,transferin.autoinc,transferin.invno, transferindetail.taxper,transferindetail.discountper, transferindetail.purchaserate, transferindetail.mrp,party.pname, temp.ddouble , temp.dinteger "
                str = "select prodpack,invdate,SeriesName,csno,invno, taxper,discountper,  rate, mrp,orgrate,pname, ddouble ,dinteger,  sum(drss) as drss, sum(disfr) as disfr,sum(qqty) as qqty,sum(qfree) as  qfree,sum(qrpl) as qrpl,sum(sss) as sss, sum(sdis) as sdis,sum(esssfree) as esssfree from (" & str & "union all " & str9 & ") as jk  group by prodpack,invdate,SeriesName,csno,invno, taxper,discountper,  rate, mrp,orgrate,pname, ddouble ,dinteger  order by prodpack,ddouble,taxper,invdate,csno"
                dt = pmsFillTable(str, asCon)
            End If
        ElseIf i10 = 1 Then
            If saletype = 1 Then
                ' With a single source no outer regroup is needed, and the ORDER BY is placed on
                ' the grouped query directly.
                str = "select Product.prodpack,sale.invdate,sale.SeriesName,sale.csno,sale.invno, saledetail.taxper,saledetail.discountper,  saledetail.rate, saledetail.mrp,saledetail.orgrate,party.pname, temp.ddouble , temp.dinteger,  sum(saledetail.discountrs) as drss, sum(saledetail.DisForNet) as disfr,sum(saledetail.quantity) as qqty,sum(saledetail.freequantity) as  qfree,sum(saledetail.repqty) as qrpl,sum(saledetail.amount) as sss, sum(saledetail.discount) as sdis,sum(saledetail.freequantity*saledetail.rate) as esssfree from (((sale left join saledetail on sale.invno=saledetail.invno) left join product on saledetail.pno1=product.pno1) LEFT JOIN temp ON saledetail.taxper = temp.dstring)left join party on sale.pcode=party.pcode where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and prodpack in (" & str11 & ") GROUP BY  Product.prodpack,sale.invdate,sale.SeriesName,sale.csno,sale.invno, saledetail.taxper,saledetail.discountper, saledetail.rate, saledetail.mrp,saledetail.orgrate,party.pname, temp.ddouble , temp.dinteger order by prodpack, temp.ddouble,taxper,invdate,csno"
                dt = pmsFillTable(str, asCon)
            ElseIf saletype = 2 Then
                str = "select Product.prodpack,purchase.sdate as invdate,'' as SeriesName,purchase.autoinc as csno,purchase.invno, purchasedetail.taxper,purchasedetail.discountper,  purchasedetail.purchaserate as rate, purchasedetail.mrp,0 as orgrate,party.pname, temp.ddouble , temp.dinteger,  0 as drss, 0 as disfr,sum(purchasedetail.qtybilled) as qqty,sum(purchasedetail.qtyfree) as  qfree,sum(purchasedetail.qtyrepl) as qrpl,sum(purchasedetail.total) as sss, sum(purchasedetail.discountamount) as sdis,sum(purchasedetail.qtyfree*purchasedetail.purchaserate) as esssfree from (((purchase left join purchasedetail on purchase.sno=purchasedetail.sno) left join product on purchasedetail.pno1=product.pno1) LEFT JOIN temp ON purchasedetail.taxper = temp.dstring)left join party on purchase.pcode=party.pcode where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and prodpack in (" & str11 & ") GROUP BY  Product.prodpack,purchase.sdate,invdate,purchase.autoinc,purchase.invno, purchasedetail.taxper,purchasedetail.discountper,purchasedetail.purchaserate,purchasedetail.mrp,party.pname, temp.ddouble , temp.dinteger order by prodpack, temp.ddouble,taxper,invdate,purchase.autoinc"
                dt = pmsFillTable(str, asCon)
            End If
        ElseIf i10 = 2 Then
            If saletype = 1 Then
                str = "select Product.prodpack,transferout.invdate,transferout.SeriesName,transferout.csno,transferout.invno, transferoutdetail.taxper,transferoutdetail.discountper,  transferoutdetail.rate, transferoutdetail.mrp,transferoutdetail.orgrate,party.pname, temp.ddouble , temp.dinteger,  sum(transferoutdetail.discountrs) as drss, sum(transferoutdetail.DisForNet) as disfr,sum(transferoutdetail.quantity) as qqty,sum(transferoutdetail.freequantity) as  qfree,sum(transferoutdetail.repqty) as qrpl,sum(transferoutdetail.amount) as sss, sum(transferoutdetail.discount) as sdis,sum(transferoutdetail.freequantity*transferoutdetail.rate) as esssfree from (((transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) left join product on transferoutdetail.pno1=product.pno1) LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring)left join party on transferout.pcode=party.pcode where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and prodpack in (" & str11 & ") GROUP BY  Product.prodpack,transferout.invdate,transferout.SeriesName,transferout.csno,transferout.invno, transferoutdetail.taxper,transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferoutdetail.orgrate,party.pname, temp.ddouble , temp.dinteger order by prodpack, temp.ddouble,taxper,invdate,csno"
                dt = pmsFillTable(str, asCon)
            ElseIf saletype = 2 Then
                str = "select Product.prodpack,transferin.sdate as invdate,'' as SeriesName,transferin.autoinc as csno,transferin.invno, transferindetail.taxper,transferindetail.discountper,  transferindetail.purchaserate as rate, transferindetail.mrp,0 as orgrate,party.pname, temp.ddouble , temp.dinteger,  0 as drss, 0 as disfr,sum(transferindetail.qtybilled) as qqty,sum(transferindetail.qtyfree) as  qfree,sum(transferindetail.qtyrepl) as qrpl,sum(transferindetail.total) as sss, sum(transferindetail.discountamount) as sdis,sum(transferindetail.qtyfree*transferindetail.purchaserate) as esssfree from (((transferin left join transferindetail on transferin.sno=transferindetail.sno) left join product on transferindetail.pno1=product.pno1) LEFT JOIN temp ON transferindetail.taxper = temp.dstring)left join party on transferin.pcode=party.pcode where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and prodpack in (" & str11 & ") GROUP BY  Product.prodpack,transferin.sdate,invdate,transferin.autoinc,transferin.invno, transferindetail.taxper,transferindetail.discountper, transferindetail.purchaserate, transferindetail.mrp,party.pname, temp.ddouble , temp.dinteger order by prodpack, temp.ddouble,taxper,invdate,transferin.autoinc"
                dt = pmsFillTable(str, asCon)
            End If
        End If
        ' The key strings start empty, so the first data row always counts as both a new line and
        ' a new group.
        s1 = ""
        stp = ""
        sLen1 = ""
        sLen2 = ""
        s2 = ""
        s3 = ""
        s4 = ""
        strNew = ""
        i4 = 0
        g13 = 0
        i7 = 0
        rowAmt = 0
        rowCess = 0
        ' Row 0 is added and left blank, because the second pass first writes at index 1.
        row = dtMain.NewRow
        dtMain.Rows.Add(row)
        ' The first pass only reserves rows. It adds one for each change of line key (pack, bill,
        ' plan, ddouble, rate, MRP) and one for each change of pack plus plan, so the second pass
        ' can write by index. The first data row, for example, adds two rows, leaving rows 0 to 2.
        For i7 = 0 To dt.Rows.Count - 1
            s4 = dt.Rows(i7)("prodpack").ToString & " " & dt.Rows(i7)("InvNo").ToString & " " & dt.Rows(i7)("taxper").ToString & " " & dt.Rows(i7)("ddouble").ToString & " " & dt.Rows(i7)("rate").ToString & " " & dt.Rows(i7)("mrp").ToString
            ' Keys are compared in upper case, so values differing only in letter case count as
            ' the same line.
            If UCase(s4) <> UCase(strNew) Then
                row = dtMain.NewRow
                dtMain.Rows.Add(row)
            End If
            s1 = dt.Rows(i7)("prodpack") & " " & dt.Rows(i7)("taxper").ToString
            If s1 <> stp Then
                row = dtMain.NewRow
                dtMain.Rows.Add(row)
            End If
            stp = dt.Rows(i7)("prodpack") & " " & dt.Rows(i7)("taxper").ToString
            strNew = dt.Rows(i7)("prodpack").ToString & " " & dt.Rows(i7)("InvNo").ToString & " " & dt.Rows(i7)("taxper").ToString & " " & dt.Rows(i7)("ddouble").ToString & " " & dt.Rows(i7)("rate").ToString & " " & dt.Rows(i7)("mrp").ToString
        Next
        s4 = ""
        strNew = ""
        jk = 0
        s1 = ""
        stp = ""
        sLen1 = ""
        sLen2 = ""
        grpQty = 0 : grandTaxable = 0 : qtyTot1 = 0 : grpAmt5 = 0 : grpAmt6 = 0 : grpAmt7 = 0
        grpCess = 0 : totAmt5 = 0 : totAmt6 = 0 : totAmt7 = 0 : totCess = 0
        chkFlag = False
        ok3 = 3
        i7 = 0
        i6 = 0
        k = ""
        ' The second pass walks the same rows in the same order and fills the reserved rows. jk is
        ' the dtMain index being written.
        For i7 = 0 To dt.Rows.Count - 1
            s4 = dt.Rows(i7)("prodpack").ToString & " " & dt.Rows(i7)("InvNo").ToString & " " & dt.Rows(i7)("taxper").ToString & " " & dt.Rows(i7)("ddouble").ToString & " " & dt.Rows(i7)("rate").ToString & " " & dt.Rows(i7)("mrp").ToString
            ' A new line key moves to the next row and resets rowCess and rowAmt, so those two
            ' hold values for the current line key only.
            If UCase(s4) <> UCase(strNew) Then
                jk = jk + 1
                rowCess = 0
                rowAmt = 0
            End If
            strNew = dt.Rows(i7)("prodpack").ToString & " " & dt.Rows(i7)("InvNo").ToString & " " & dt.Rows(i7)("taxper").ToString & " " & dt.Rows(i7)("ddouble").ToString & " " & dt.Rows(i7)("rate").ToString & " " & dt.Rows(i7)("mrp").ToString
            chk4 = 0
            s1 = dt.Rows(i7)("prodpack") & " " & dt.Rows(i7)("taxper")
            ' A change of pack or tax plan closes the previous group and opens a header for the
            ' new one.
            If s1 <> stp Then
                ' g13 is the number of data rows in the group just closed, and a subtotal is
                ' written only when it is more than one. The subtotal lands on the row the
                ' line-key step just moved to. One extra row is then added, because the first pass
                ' reserved none for subtotals.
                If g13 > 1 Then
                    dtMain.Rows(jk).Item(0) = "Total:"
                    dtMain.Rows(jk).Item(3) = grpQty
                    dtMain.Rows(jk).Item(4) = Format(taxTot, "########0.00")
                    dtMain.Rows(jk).Item(5) = Format(grpAmt5, "########0.00")
                    dtMain.Rows(jk).Item(6) = Format(grpAmt6, "########0.00")
                    dtMain.Rows(jk).Item(7) = Format(grpAmt7, "########0.00")
                    dtMain.Rows(jk).Item(8) = Format(grpCess, "########0.00")
                    row = dtMain.NewRow
                    dtMain.Rows.Add(row)
                    jk = jk + 1
                End If
                'end rate wise total
                dtMain.Rows(jk).Item(0) = IIf(IsDBNull(dt.Rows(i7)("prodpack").ToString) Or dt.Rows(i7)("prodpack").ToString = "", "Blank", dt.Rows(i7)("prodpack"))
                dtMain.Rows(jk).Item(1) = dt.Rows(i7)("taxper")
                ' The closed group's taxable total is added to the grand total. For the very first
                ' group taxTot is still 0.
                grandTaxable = grandTaxable + taxTot
                ' Header indices are collected in k. Tracing the first data row: jk goes 0 to 1 on
                ' the key change, the header is written at 1, k becomes "1", and the bill line
                ' goes to row 2.
                If k = "" Then
                    k = jk
                Else
                    k = k & "," & jk
                End If
                ' The group counters and subtotals restart for the new group.
                jk = jk + 1
                g13 = 0
                grpQty = 0
                taxTot = 0
                grpAmt5 = 0
                grpAmt6 = 0
                grpAmt7 = 0
                grpCess = 0
            End If
            stp = dt.Rows(i7)("prodpack") & " " & dt.Rows(i7)("taxper")
            sLen1 = dt.Rows(i7)("prodpack").ToString & " " & dt.Rows(i7)("taxper") & " " & dt.Rows(i7)("Invdate").ToString & " " & dt.Rows(i7)("invno").ToString & " " & dt.Rows(i7)("pname").ToString
            ' sLen1 matches the previous row when pack, plan, date, bill and party are all the
            ' same. jk then steps back onto the previous output row, so lines of one bill that
            ' differ only in rate, MRP or ddouble fold into a single row whose cells are added to.
            If sLen1 = sLen2 Then
                jk = jk - 1
            End If
            sLen2 = dt.Rows(i7)("prodpack").ToString & " " & dt.Rows(i7)("taxper") & " " & dt.Rows(i7)("Invdate").ToString & " " & dt.Rows(i7)("invno").ToString & " " & dt.Rows(i7)("pname").ToString
            ' Each bill row shows the date as dd-MMM-yyyy in column 0, the bill number in column 1
            ' and the party in column 2.
            dtMain.Rows(jk).Item(0) = Format(dt.Rows(i7)("InvDate"), "dd-MMM-yyyy")
            dtMain.Rows(jk).Item(1) = dt.Rows(i7)("invno")
            dtMain.Rows(jk).Item(2) = dt.Rows(i7)("pname")
            ' Quantity is added to whatever the cell holds. A fresh cell reads as 0 through Val,
            ' which also makes the fold-back above sum correctly.
            dtMain.Rows(jk).Item(3) = Val(dtMain.Rows(jk).Item(3).ToString) + dt.Rows(i7)("qqty")
            grpQty = grpQty + Val(dt.Rows(i7)("qqty").ToString)
            qtyTot1 = qtyTot1 + Val(dt.Rows(i7)("qqty").ToString)
            Dim strTax As String = ""

            ' The discount sent to the tax calculation is the rupee discount plus DisForNet.
            ' Purchase queries supply 0 for both.
            disAmt = dt.Rows(i7)("drss") + dt.Rows(i7)("DisFr")
            orgRate = 0
            ' A null original rate is read as 0, and purchase rows always give 0. RG_GetSaleRate
            ' turns this and the line rate into the rate used for tax.
            If IsDBNull(dt.Rows(i7)("orgrate")) = False Then
                orgRate = Val(dt.Rows(i7)("orgrate"))
            End If
            saleRate = RG_GetSaleRate(asCon, orgRate, dt.Rows(i7)("rate"), dte)
            ' pmsCalTaxAmt fills strTax with the tax breakdown for this line, using quantity, free
            ' quantity, rate, MRP, discount percent, discount amount and the plan tables loaded at
            ' the start.
            Dim taxAmt As Double = pmsCalTaxAmt(asCon, dt.Rows(i7)("taxper"), dt.Rows(i7)("qqty"), saleRate, dt.Rows(i7)("mrp"), dt.Rows(i7)("qfree"), dt.Rows(i7)("discountper"), 0, 0, 0, disAmt, strTax, dtPlan, dtPlanStr, str2, 0, Nothing)
            Dim chk5 As Double = 0
            Dim strs As Double = 0
            chk4 = 0
            ' strTax holds entries separated by "|PMS|", each with fields separated by ";". Field
            ' 0 is the value later added to column 4 and the group taxable total, field 2 is the
            ' tax amount, field 3 is an account code and field 5 is the tax type.
            If strTax <> "" Then
                Dim strarry() As String = Split(strTax, "|PMS|")
                For i8 As Integer = 0 To strarry.Length - 1
                    strarry2 = Split(strarry(i8), ";")
                    Dim cname As String = ""
                    ' The account code in field 3 is looked up by number in the party table loaded
                    ' at the start.
                    cname = asFilterParty(dtParty, CLng(Val(strarry2(3))))
                    chk5 = chk5 + Val(strarry2(1))
                    ' Only the first entry's field 0 is kept in strs, so later entries of the same
                    ' line do not add to the taxable value again.
                    If strs = 0 Then
                        strs = Val(strarry2(0))
                    End If
                    ' Field 5 decides the column: type 0 goes to 7, type 1 to 5, type 2 to 6. Val
                    ' of an empty string is 0, so the emptiness check stops blank types landing in
                    ' column 7. Cells get each amount rounded to two places, e.g. 10.456 adds
                    ' 10.46, while group and grand totals add the unrounded amount.
                    If Val(strarry2(5)) = 0 And strarry2(5) <> "" Then
                        dtMain.Rows(jk).Item(7) = Val(dtMain.Rows(jk).Item(7).ToString) + CDbl(Format(Val(strarry2(2)), "#######0.00"))
                        grpAmt7 = grpAmt7 + Val(strarry2(2))
                        totAmt7 = totAmt7 + Val(strarry2(2))
                    ElseIf Val(strarry2(5)) = 1 Then
                        dtMain.Rows(jk).Item(5) = Val(dtMain.Rows(jk).Item(5).ToString) + CDbl(Format(Val(strarry2(2)), "#######0.00"))
                        grpAmt5 = grpAmt5 + Val(strarry2(2))
                        totAmt5 = totAmt5 + Val(strarry2(2))
                    ElseIf Val(strarry2(5)) = 2 Then
                        dtMain.Rows(jk).Item(6) = Val(dtMain.Rows(jk).Item(6).ToString) + CDbl(Format(Val(strarry2(2)), "#######0.00"))
                        grpAmt6 = grpAmt6 + Val(strarry2(2))
                        totAmt6 = totAmt6 + Val(strarry2(2))
                    End If
                    If strarry2(5) <> "" Then
                        If Val(strarry2(5)) = 4 Then
                            ' Type 4 amounts are cess. rowCess keeps the running cess for the
                            ' current line key, and column 8 receives it rounded.
                            rowCess = rowCess + Val(strarry2(2))
                            dtMain.Rows(jk).Item(8) = Val(dtMain.Rows(jk).Item(8).ToString) + CDbl(Format(rowCess, "#######0.00"))
                            cessTot = cessTot + Val(strarry2(2))
                            grpCess = grpCess + Val(strarry2(2))
                            totCess = totCess + Val(strarry2(2))
                            'end taxon=4 cess
                        End If
                    End If
                Next
            End If
            ' strarry2 here is whatever the loop left, that is, the last tax entry parsed. When
            ' its amount is positive, strs is added to rowAmt and rowAmt to column 4. taxTot grows
            ' only once the group has a positive type 1, type 2 or cess amount, so a group that so
            ' far has only type 0 tax adds nothing to its taxable total.
            If Val(strarry2(2)) > 0 Then
                rowAmt = rowAmt + Val(strs)
                dtMain.Rows(jk).Item(4) = Val(dtMain.Rows(jk).Item(4).ToString) + CDbl(Format(rowAmt, "#######0.00"))
                If grpAmt5 > 0 Or grpAmt6 > 0 Or grpCess > 0 Then
                    taxTot = taxTot + Val(strs)
                End If
            End If
            ' g13 counts the data rows read in the current group. The next group break tests it to
            ' decide on a subtotal.
            g13 = g13 + 1
        Next

        ' The last group never meets a break inside the loop, so its taxable total is added here.
        grandTaxable = grandTaxable + taxTot
        ' The last group's subtotal follows the same more-than-one-row rule. New rows are added
        ' for it because the first pass reserved none after the last line.
        If g13 > 1 Then
            row = dtMain.NewRow
            dtMain.Rows.Add(row)
            jk = jk + 1
            dtMain.Rows(jk).Item(0) = "Total:"
            dtMain.Rows(jk).Item(3) = grpQty
            dtMain.Rows(jk).Item(4) = Format(taxTot, "########0.00")
            dtMain.Rows(jk).Item(5) = Format(grpAmt5, "########0.00")
            dtMain.Rows(jk).Item(6) = Format(grpAmt6, "########0.00")
            dtMain.Rows(jk).Item(7) = Format(grpAmt7, "########0.00")
            dtMain.Rows(jk).Item(8) = Format(grpCess, "########0.00")
            row = dtMain.NewRow
            dtMain.Rows.Add(row)
            jk = jk + 1

        End If
        ' A grand total is written only when the main query returned rows. Its row index is
        ' appended to k after the header indices, and it carries the overall quantity, taxable
        ' value, the three tax-type totals and the cess total.
        If g13 > 0 Then
            row = dtMain.NewRow
            dtMain.Rows.Add(row)
            jk = jk + 1
            If k = "" Then
                k = jk
            Else
                k = k & "," & jk
            End If
            dtMain.Rows(jk).Item(0) = "GTotal:"
            dtMain.Rows(jk).Item(3) = qtyTot1
            dtMain.Rows(jk).Item(4) = Format(grandTaxable, "########0.00")
            dtMain.Rows(jk).Item(5) = Format(totAmt5, "########0.00")
            dtMain.Rows(jk).Item(6) = Format(totAmt6, "########0.00")
            dtMain.Rows(jk).Item(7) = Format(totAmt7, "########0.00")
            dtMain.Rows(jk).Item(8) = Format(totCess, "########0.00")
        End If
    End Sub

End Module
