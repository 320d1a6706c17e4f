' Builds a GST summary in a DataGridView for the period from cdt1 to cdt2, with one row per
' document class and columns for taxable amount, IGST, CGST, SGST and cess. MR_INOUTSUMMARY first
' fills a scratch table named temp with tax names, rates and GST types, and with the adjusted sum
' of each advance. It then runs unions of SQL queries whose rows all carry a docs label, a tax
' plan name and pricing fields. Each row is sent to pmsCalTaxAmt, and the breakdown string that
' call fills is split and added into per-class and per-section totals. Output rows come from sales
' or hotel bills, advances, credit notes and reverse-charge entries, input rows from purchases,
' debit notes, refunds and paid advances, and a last row shows output minus input.
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' prjname selects the output query set. PMS and JMS (compared upper-cased) read sale, credit,
    ''' purchase and optional voucher and journal reverse-charge tables. HMS reads checkout,
    ''' restaurant, food and service bills. The input section is the same for both. The grid's
    ''' columns and rows are removed first, so earlier contents are replaced, and cn is opened here
    ''' and closed at the end.
    ''' </summary>
    Private Sub MR_INOUTSUMMARY(ByVal dg As DataGridView, ByVal prjname As String)
        ' With On Error Resume Next, a statement that raises an error is skipped and execution
        ' carries on, so a query that fails leaves its target variable holding what it held
        ' before.
        On Error Resume Next
        Dim cn As New OleDb.OleDbConnection
        pmsOpenConnection(cn)
        Dim xSTARTDATE As Date
        Dim concolumn As New DataTable
        Dim searchcolumn As New DataTable
        Dim taxplantemp As New DataTable
        Dim paramtable As New DataTable
        Dim tmptable As New DataTable
        Dim tmptable3 As New DataTable
        Dim tmptable1 As New DataTable
        Dim advpaymenttable As New DataTable
        Dim advpaymenttable1 As New DataTable
        Dim invtable As New DataTable
        ' cellcount accumulates the taxable amount of a whole section (output or input) and feeds
        ' the taxable cell of that section's Total row.
        Dim Credtotalamt, openamt, cellcount, ugross As Double
        Dim ipercol, invno, custinc, cx, p6, j, p1, p4, p5 As Integer
        Dim xsqlstr, xprint1, monthno, yearno, stq, tp, oq, nd, tq, std, st, stt, sti, xprint2, xprint3, xprint4, xprint5, mrcmstr, xprint6, xprint7, xprint8, xcomcode1, xcomcode2, xcomcode3, xcomcode4, xcomcode5, xcomcode6, xdocs, xfilterstr As String
        Dim taxplan As New DataTable
        Dim taxplanstructure As New DataTable
        Dim Partytable As New DataTable
        Dim companytable As New DataTable
        Dim partytable1 As New DataTable
        Credtotalamt = 0
        openamt = 0
        cellcount = 0
        '8.02.2016
        taxplan = pmsFillTable("Select * from taxplan", cn)
        ' The B2CL/B2CS threshold ugross is read from the GSTUNREGINVOICEVALUE entry of
        ' parameter2; the FieldName1 match is upper-cased, so the stored name's case does not
        ' matter.
        xsqlstr = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        paramtable = pmsFillTable(xsqlstr, cn)
        If paramtable.Rows.Count > 0 Then
            ' Val reads non-numeric text as 0, so a missing row, a zero, a negative value or
            ' non-numeric text all make ugross fall back to 250000.
            If Val(paramtable.Rows(0).Item("ugross")) > 0 Then
                ugross = paramtable.Rows(0).Item("ugross")
                paramtable.Dispose()
            Else
                ugross = 250000
            End If
        Else
            ugross = 250000
        End If
        taxplanstructure = pmsFillTable("select * from taxplanstructure", cn)
        ' Partytable is loaded once and handed to asFilterParty with field 3 of each tax entry in
        ' the loops below.
        Partytable = pmsFillTable("select * from Party", cn)
        ' Only the first Company row is read later, for its STATECODE, which decides the
        ' same-state and other-state tests in the B2CL and B2CS queries.
        companytable = pmsFillTable("select * from Company", cn)
        ' DataSource is cleared before Rows.Clear and Columns.Clear because a bound DataGridView
        ' does not let its rows be cleared directly.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' oq and nd are the period bounds as MM/dd/yyyy text for Access #...# date literals; the
        ' backslash makes the slash literal instead of the culture's date separator.
        oq = Format(cdt1, "MM\/dd\/yyyy")
        nd = Format(cdt2, "MM\/dd\/yyyy")
        Dim incgsttotal, insgsttotal, inigsttotal, incesstotal, cgstamt, sgstamt, igstamt, cessamt, outcgsttotal, outsgsttotal, outigsttotal, outcesstotal, outtaxabletotal, intaxabletotal As Double
        Dim restb2cl, foodb2cl, serviceb2cl, serviceb2cs, advreceipt, cdnrstr, prcmstr, vrcmstr, strtemp1, strtemp2, strtemp3 As String
        Dim zq, zw, za, ct As Double
        Dim prbarcode As Boolean = False
        ' temp is emptied first, so the later joins see only the tax rows and advance sums
        ' inserted in this run; the delete is sent through pmsFillTable and its returned table is
        ' not read.
        xsqlstr = "delete * from temp"
        tmptable3 = pmsFillTable(xsqlstr, cn)
        ' First half of the tax list: tax names of plans whose account has no GSTTYPE=1 row in
        ' taxplanstructure, at their full percent, leaving out gsttype 0.
        xsqlstr = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        ' Second half: plans whose account has a GSTTYPE=1 row are listed at half their percent,
        ' so a plan stored at 18 is entered at 9. The two halves are joined with union all.
        tq = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        tmptable3 = pmsFillTable(xsqlstr & " union all " & tq, cn)
        For i As Integer = 0 To tmptable3.Rows.Count - 1
            ' Each tax row becomes one temp row. dstring holds the tax name that detail lines join
            ' on through their taxper field, ddouble holds the percent and dinteger holds the
            ' gsttype. The name is quoted and the numbers are written unquoted into the SQL text.
            xsqlstr = "insert into temp(dstring,ddouble,dinteger) values ('" & tmptable3.Rows(i).Item(0).ToString & "'," & tmptable3.Rows(i).Item(1) & "," & tmptable3.Rows(i).Item(2) & ")"
            tmptable1 = pmsFillTable(xsqlstr, cn)
        Next i
        tmptable3.Dispose()
        tmptable1.Dispose()
        tq = ""
        std = ""
        tp = ""
        monthno = Month(cdt1)
        yearno = Year(cdt1)
        ' xSTARTDATE is built from the text 01/month/year of cdt1's month and year. It is the
        ' lower bound, and nd the upper bound, of the window used to add up advance adjustments.
        xSTARTDATE = Format(CDate("01/" & LTrim(RTrim(Str(monthno))) & "/" & LTrim(RTrim(Str(yearno)))), "dd/MM/yyyy")
        ' For each advance money entry (tono), this sums the adjustvalue amounts of type 11 where
        ' the money entry is an advance dated in the window and the linked sale is also dated in
        ' the window.
        xsqlstr = "select  tono,sum(adjustvalue.amount) as amt from adjustvalue left join sale on (adjustvalue.fromno=sale.invno and adjustvalue.type=11) where adjustvalue.tono in (select mno from [money] where isAdvancePayment=1 and [money].mdate between #" & Format(xSTARTDATE, "MM\/dd\/yyyy") & "# and #" & nd & "# ) and sale.invdate between #" & Format(xSTARTDATE, "MM\/dd\/yyyy") & "# and #" & nd & "# group by tono"
        ' Type 15 adjustments hold the advance in fromno instead, so fromno is renamed tono to
        ' line up with the previous query.
        tq = "select  fromno as tono,sum(adjustvalue.amount) as amt from adjustvalue left join sale on (adjustvalue.tono = sale.invno and adjustvalue.type=15) where adjustvalue.type=15 and adjustvalue.fromno in (select mno from [money] where isAdvancePayment=1 and [money].mdate between #" & Format(xSTARTDATE, "MM\/dd\/yyyy") & "# and #" & nd & "# )  group by fromno"
        ' std gives every advance money entry that appears in neither query a row with amount 0.
        ' The later LEFT JOIN on tmp1 then finds a number to compare against instead of Null,
        ' which would fail the > test and drop the advance.
        std = "select mno as tono, 0 as amt from [money]  where [money].mno not in (select distinct tono from (" + xsqlstr + " union " + tq + ")) and [money].isadvancepayment=1 "
        ' The three parts are summed per advance. For example, type-11 rows of 3000 and 2000 plus
        ' a type-15 row of 1000 give 6000, and an advance with no adjustment gives 0.
        xsqlstr = "select tono,sum(amt) as amt from (" + xsqlstr + " union all " + tq + " union all " + std + ") group by tono" + ""

        tmptable = pmsFillTable(xsqlstr, cn) : stq = ""
        For i As Integer = 0 To tmptable.Rows.Count - 1
            ' Each total is stored with the advance number as text in dstring1 and the sum in
            ' ddouble1. The ADVANCE RECEIPT query joins temp a second time as tmp1 on dstring1 to
            ' read it.
            xsqlstr = "insert into temp(dstring1,ddouble1) values ('" & tmptable.Rows(i).Item(0).ToString & "'," & tmptable.Rows(i).Item(1) & ")"
            tmptable1 = pmsFillTable(xsqlstr, cn)
        Next i

        ' The column names "1" to "6" are only keys. Cell indexes 0 to 5 are used below: 0 is the
        ' label, 1 the taxable amount, 2 IGST, 3 CGST, 4 SGST and 5 cess.
        dg.Columns.Add("1", "OUTPUT SUMMARY")
        dg.Columns.Add("2", "TAXABLE AMOUNT")
        dg.Columns.Add("3", "IGST")
        dg.Columns.Add("4", "CGST")
        dg.Columns.Add("5", "SGST")
        dg.Columns.Add("6", "CESS")
        For b As Integer = 0 To dg.Columns.Count - 1
            dg.Columns(b).Width = 100
        Next
        ' Columns 1 to 5 hold amounts formatted with two decimals and are right-aligned.
        dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        ' Row 0 exists before any data, so the first docs group, written at p1 = 0, has a row to
        ' land in. Each new group then adds one more row, which keeps a spare row just past p1.
        dg.Rows.Add()
        xprint1 = ""
        strtemp1 = ""
        strtemp2 = ""
        xprint5 = ""
        restb2cl = ""
        foodb2cl = ""
        xprint1 = ""
        mrcmstr = ""
        strtemp3 = ""
        xprint4 = ""
        xprint6 = ""
        xprint7 = ""
        xprint1 = ""
        st = ""
        stt = ""
        sti = ""
        xprint2 = ""
        xprint3 = ""
        ipercol = 3
        ' Only PMS, JMS and HMS build output queries; the branch picks which tables feed B2B, B2CL
        ' and B2CS.
        If (UCase(prjname) = "PMS") Or (UCase(prjname) = "JMS") Then
            ' B2B sales are lines from parties with a non-empty bstno, dated in the period, for
            ' products whose gstProdCategory is 0, 1 or Null. The test temp.dinteger <> 4 drops
            ' lines whose tax name maps to gsttype 4. It also drops lines with no matching temp
            ' row, because a comparison with Null is not true.
            st = "SELECT  'B2B' AS docs,1 as trp,'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " _
           & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity, " _
           & " saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax, " _
           & " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as " _
           & " ReverseChargeBasis, temp.ddouble, temp.dinteger" _
           & " FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " _
           & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON saledetail.taxper = temp.dstring where party.bstno <>'' and sale.invdate between #" & oq & "# and #" & nd & "# " _
           & " and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4"
            ' B2CL sales are lines from parties with a Null or empty bstno, a STATECODE different
            ' from the company's, and sale.gross above ugross. With ugross = 250000, an
            ' out-of-state invoice of 300000 lands here.
            sti = "SELECT  'B2CL' AS docs,2 as trp,'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " _
           & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity, " _
           & " saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax, " _
           & " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as " _
           & " ReverseChargeBasis, temp.ddouble, temp.dinteger" _
           & " FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " _
           & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON saledetail.taxper = temp.dstring where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & companytable.Rows(0).Item("STATECODE") & "' and sale.gross > " & ugross & " and sale.invdate between #" & oq & "# and #" & nd & "# " _
           & " and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) and temp.dinteger <> 4"
            ' B2CS takes the other unregistered invoices. A party in the company's state qualifies
            ' at any gross above 0, while a party in another state needs a gross of at most
            ' ugross. With ugross = 250000, an in-state invoice of 300000 and an out-of-state
            ' invoice of 200000 both land here. Lines with quantity 0 or less are left out.
            xprint3 = "SELECT  'B2CS' AS docs,3 as trp,'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " _
           & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity, " _
           & " saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax, " _
           & " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as " _
           & " ReverseChargeBasis, temp.ddouble, temp.dinteger" _
           & " FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " _
           & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON saledetail.taxper = temp.dstring where (party.bstno is null or party.bstno ='') and iif((Party.STATECODE = '" & companytable.Rows(0).Item("STATECODE") & "'),sale.gross > 0,sale.gross <= " & ugross & ") and saledetail.quantity > 0 " _
           & " and sale.invdate between #" & oq & "# and #" & nd & "# " _
           & " and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null) and temp.dinteger <> 4"
            '26.02.2016
            advreceipt = "SELECT  'ADVANCE RECEIPT' AS docs,4 as trp,'' as doctype,[money].mno as invno,'' as seriesname ,'' as csno, [money].mdate as invdate " _
       & " ,  moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno, StateMaster.STATECODE,  StateMaster.StateName, 0 as gross,'' as ProductCode, product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,'' as batchno,1 as quantity, " _
       & " 0 as freequantity,0 as repqty, [money].TaxPlanAdvance as taxper, " _
       & " [money].AdvanceTaxAmount as tax, '' as orderno, Null as orderdate, 0 as discountper, 0 as discountrs, 0 as DisForNet,[money].AdvanceTaxOnAmount AS RATE, [money].AdvanceTaxOnAmount AS MRP, '' as StateType,'' as RetInvno, Null as RetInvDate,0 as " _
       & " ReverseChargeBasis, temp.ddouble, temp.dinteger " _
       & " FROM ((((([money] LEFT JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN product ON [money].ProductCode = product.pno1) " _
       & " LEFT JOIN party ON moneydetail.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON  [money].TaxPlanAdvance = temp.dstring) LEFT JOIN temp as tmp1 ON [money].mno = tmp1.dstring1 " _
       & " where [money].isAdvancePayment=1 and moneydetail.acctype='Cr' and [money].AdvanceAmount > tmp1.ddouble1 and  [money].mdate between #" & oq & "# and #" & nd & "# and temp.dinteger <>4"

            '12.03.2015
            cdnrstr = " SELECT   'CDNR' AS docs,5 as trp,'C' as doctype,credit.creditno as invno,'' as seriesname ,credit.csno , credit.creditdate as invdate " _
                 & " , credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " _
                 & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " _
                 & " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax, " _
                 & " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,0 as " _
                 & " ReverseChargeBasis,temp.ddouble , temp.dinteger" _
                 & " FROM ((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " _
                 & " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON creditdetail.taxtype = temp.dstring " _
                 & " where  credit.creditdate between #" & oq & "# and #" & nd & "# and temp.dinteger <> 4 "
            '03.04.2017
            prcmstr = " SELECT  'PRCM' AS docs,6 as trp,'P' as doctype,purrevchargedetail.sno AS INVNO,'' as seriesname,purchase.autoinc as csno , Purchase.sdate as invdate, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, PARTY.STATECODE, " _
       & " StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode, " _
       & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purrevchargedetail.batchno, purrevchargedetail.quantity , " _
       & " purrevchargedetail.freequantity , 0 as repqty, purrevchargedetail.taxplan as taxper, purrevchargedetail.taxamt AS TAX, " _
       & " '' as orderno, Null as orderdate,purrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, purrevchargedetail.purchaserate AS RATE, purrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,Purchase.ReverseChargeBasis, temp.ddouble, temp.dinteger " _
       & " FROM ((((purchase left join purrevchargedetail on purchase.sno=purrevchargedetail.sno )LEFT JOIN product ON purrevchargedetail.pno1 = product.pno1) " _
       & " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON PARTY.STATECODE = StateMaster.StateCode)LEFT JOIN temp ON  purrevchargedetail.taxplan = temp.dstring" _
       & " where  (party.bstno IS NULL OR  party.bstno = '') and  purchase.ReverseChargeBasis=1 and purchase.sdate between #" & oq & "# and #" & nd & "# " _
       & " and  temp.dinteger <> 4  "
            '17.12.2020
            vrcmstr = ""
            ' The VRCM part is built only when asCheckTableExistance reports
            ' voucherrevchargedetail; otherwise vrcmstr stays empty. It reads Dr-side voucher
            ' lines with ReverseChargeBasis = 1 whose REVDATE falls in the period, with item names
            ' and HSN codes from ProductServe.
            If asCheckTableExistance("voucherrevchargedetail") = True Then
                ' producttype and gstProdCategory are returned as empty text so that this part has
                ' the same columns, in the same order, as the other parts; union all lines columns
                ' up by position.
                vrcmstr = " SELECT  'VRCM' AS docs,7 as trp,'V' as doctype,voucherrevchargedetail.sno AS INVNO,'' as seriesname,voucher.autoinc as csno , voucher.mdate as invdate, voucherdetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
                & " StateMaster.StateName, voucher.ReverseChargeBasisAmount as gross, ProductServe.itemno as ProductCode, " _
                & " ProductServe.itemname as ProductName, ProductServe.ProdPack as HSNCode, '' as producttype,'' as gstProdCategory, voucherrevchargedetail.batchno, voucherrevchargedetail.quantity , " _
                & " voucherrevchargedetail.freequantity , 0 as repqty, voucherrevchargedetail.taxplan as taxper, voucherrevchargedetail.taxamt AS TAX, " _
                & " '' as orderno, Null as orderdate, voucherrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, voucherrevchargedetail.purchaserate AS RATE, voucherrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,voucher.ReverseChargeBasis, temp.ddouble, temp.dinteger " _
                & " FROM (((((voucher LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)LEFT JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.itemno) " _
                & " LEFT JOIN party ON voucherdetail.pcode = party.pcode) left JOIN StateMaster ON PARTY.STATECODE = StateMaster.StateCode)LEFT JOIN temp ON voucherrevchargedetail.taxplan = temp.dstring where  VOUCHER.ReverseChargeBasis=1  AND voucherdetail.acctype='Dr'  and voucherrevchargedetail.REVDATE between #" & oq & "# and #" & nd & "# " _
                & " and  temp.dinteger <> 4 "
            End If
            'mjournalrevchargedetail
            mrcmstr = ""
            ' The MRCM part mirrors VRCM on the mjournal tables and is built only when
            ' mjournalrevchargedetail exists.
            If asCheckTableExistance("mjournalrevchargedetail") = True Then
                mrcmstr = " SELECT  'MRCM' AS docs,8 as trp,'M' as doctype,mjournalrevchargedetail.sno AS INVNO,'' as seriesname,mjournal.autoinc as csno , mjournal.mdate as invdate, mjournaldetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
                & " StateMaster.StateName, mjournal.ReverseChargeBasisAmount as gross, ProductServe.itemno as ProductCode, " _
                & " ProductServe.itemname as ProductName, ProductServe.ProdPack as HSNCode, '' as producttype,'' as gstProdCategory, mjournalrevchargedetail.batchno, mjournalrevchargedetail.quantity , " _
                & " mjournalrevchargedetail.freequantity , 0 as repqty, mjournalrevchargedetail.taxplan as taxper, mjournalrevchargedetail.taxamt AS TAX, " _
                & " '' as orderno, Null as orderdate, mjournalrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, mjournalrevchargedetail.purchaserate AS RATE , mjournalrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,mjournal.ReverseChargeBasis, temp.ddouble, temp.dinteger " _
                & " FROM (((((mjournal LEFT JOIN mjournaldetail ON mjournal.mno = mjournaldetail.mno) left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)LEFT JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.itemno) " _
                & " LEFT JOIN party ON mjournaldetail.pcode = party.pcode) left JOIN StateMaster ON PARTY.STATECODE = StateMaster.StateCode)LEFT JOIN temp ON mjournalrevchargedetail.taxplan = temp.dstring where  mjournal.ReverseChargeBasis=1  AND mjournaldetail.acctype='Dr'  and mjournalrevchargedetail.REVDATE between #" & oq & "# and #" & nd & "# " _
                & " and  temp.dinteger <> 4  "
            End If
            ' Both reverse-charge parts are appended only when both were built. If either table is
            ' missing, neither part is included.
            If vrcmstr <> "" And mrcmstr <> "" Then
                ' ADVANCE RECEIPT rows are advance money entries with a Cr detail line, dated in
                ' the period, whose AdvanceAmount is above the adjusted sum in tmp1. An advance of
                ' 10000 with 6000 adjusted is counted, while one adjusted by the full 10000 is
                ' not. Its AdvanceTaxOnAmount is passed as both rate and mrp with quantity 1.
                xprint1 = st & " union all " & sti & " union all " & xprint3 & " union all " & advreceipt & " union all " & cdnrstr & " union all " & prcmstr & " union all " & vrcmstr & " union all " & mrcmstr
            Else
                ' CDNR rows are credit-note lines dated in the period for any party. PRCM rows are
                ' reverse-charge purchase lines (ReverseChargeBasis = 1) from parties with a Null
                ' or empty bstno.
                xprint1 = st & " union all " & sti & " union all " & xprint3 & " union all " & advreceipt & " union all " & cdnrstr & " union all " & prcmstr
            End If
            ' Sorting by trp and then docs keeps each docs label in one unbroken run, so the loop
            ' below gives each label a single grid row. trp runs from 1 for B2B to 8 for MRCM.
            tmptable = pmsFillTable(xprint1 & " ORDER by trp,docs", cn)
        ElseIf UCase(prjname) = "HMS" Then
            'Room
            sti = "SELECT  'B2B' AS docs,1 as trp,'S' as doctype, Checkout.CheckOutNo as invno " _
          & ", Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, checkin.statecode AS STATECODE, " _
         & " StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity, " _
         & " 0 as freequantity, checkoutdetail.TaxPer, " _
         & " checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,temp.ddouble , temp.dinteger" _
         & " FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno) " _
         & " LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring where checkin.bstno <>'' and Checkout.CheckOutDate between #" & oq & "# and #" & nd & "# " _
         & " and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "
            'Restaurent
            xprint6 = " SELECT  'B2B' AS docs,1 as trp,'S' as doctype, val(IIF(ISNULL(BILLSERIES),RestaurentBill.BILLNO,MID(RestaurentBill.BILLNO,LEN(BILLSERIES)+1,LEN(RestaurentBill.BILLNO)))) as invno " _
         & ", restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE, " _
        & " StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity, " _
        & "  0  as freequantity, RestaurentBilldetail.taxper, " _
        & " RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger" _
        & " FROM ((((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno) " _
        & " left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring)LEFT JOIN RESTAURENT ON RestaurentBill.RestaurentNo=RESTAURENT.SNO " _
        & " where restaurentbill.bstno <>''  AND restaurentbill.Billdate between #" & oq & "# and #" & nd & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' xprint2 wraps the restaurant B2B query, which xprint6 holds at this point, as the
            ' derived table mr. It must be built before xprint6 is reused for the restaurant B2CS
            ' query. invno strips BILLSERIES from the front of BILLNO when a series is set, so
            ' series "R" and bill "R125" give 125.
            xprint2 = "SELECT  docs,trp,doctype, invno " _
      & ", invdate, bstno, STATECODE, " _
      & "StateName, gross, quantity, " _
      & "freequantity, taxper, " _
      & " discountper, discountrs, DisForNet, rate, mrp, ddouble , dinteger" _
      & " from (" & xprint6 & ")as mr"
            'Food Non Service
            xprint3 = " SELECT  'B2B' AS docs,1 as trp,'S' as doctype,val(FoodNServiceBill.Billno) as invno " _
     & ", FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,  " _
    & " 0  as freequantity, FoodBilldetail.taxper, " _
    & " Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
    & " FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno) " _
    & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring where FoodNServiceBill.bstno <>''  AND FoodNServiceBill.Billdate between #" & oq & "# and #" & nd & "#" _
    & " and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            'Service
            xprint8 = " SELECT  'B2B' AS docs,1 as trp,'S' as doctype, val(FoodNServiceBill.Billno) as invno " _
    & ", FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,  " _
   & " 0  as freequantity, ServiceBilldetail.taxper, " _
   & " ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
   & " FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno) " _
   & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring where FoodNServiceBill.bstno <>''  AND FoodNServiceBill.Billdate between #" & oq & "# and #" & nd & "#" _
   & " and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' Food lines and service lines of registered customers share one B2B part. Food items
            ' are filtered on items.gstProdCategory and services on services.gstProdCategory.
            xprint3 = xprint3 & " union all " & xprint8

            'Room
            xprint5 = "SELECT  'B2CL' AS docs,2 as trp,'S' as doctype,Checkout.CheckOutNo as invno " _
                    & ", Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, checkin.statecode AS STATECODE, " _
                  & " StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity, " _
                  & " 0 as freequantity, checkoutdetail.TaxPer, " _
                  & " checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,temp.ddouble , temp.dinteger" _
                  & " FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno) " _
                  & " LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring where (checkin.bstno IS NULL OR checkin.bstno='') and checkin.STATECODE <> '" & companytable.Rows(0).Item("STATECODE") & "' and Checkout.gross > " & ugross & " and Checkout.CheckOutDate between #" & oq & "# and #" & nd & "# " _
                  & " and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "
            'Restaurent 11.01.2018
            restb2cl = " SELECT  'B2CL' AS docs,2 as trp,'S' as doctype,val(IIF(ISNULL(BILLSERIES),RestaurentBill.BILLNO,MID(RestaurentBill.BILLNO,LEN(BILLSERIES)+1,LEN(RestaurentBill.BILLNO)))) as invno " _
                    & ", restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE, " _
                   & " StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity, " _
                   & "  0  as freequantity, RestaurentBilldetail.taxper, " _
                   & " RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger" _
                   & " FROM ((((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno) " _
                   & " left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring)LEFT JOIN RESTAURENT ON RestaurentBill.RestaurentNo=RESTAURENT.SNO " _
                   & " where (restaurentbill.bstno IS NULL OR restaurentbill.bstno='') and restaurentbill.STATECODE <> '" & companytable.Rows(0).Item("STATECODE") & "' and RestaurentBill.gross > " & ugross & " AND restaurentbill.Billdate between #" & oq & "# and #" & nd & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            'Food Non Service 11.01.2018
            foodb2cl = " SELECT  'B2CL' AS docs,2 as trp,'S' as doctype, val(FoodNServiceBill.Billno) as invno " _
                & ", FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,  " _
                & " 0  as freequantity, FoodBilldetail.taxper, " _
                & " Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
                & " FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno) " _
                & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and FoodNServiceBill.STATECODE <> '" & companytable.Rows(0).Item("STATECODE") & "' and FoodNServiceBill.gross > " & ugross & " AND FoodNServiceBill.Billdate between #" & oq & "# and #" & nd & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            '11.09.2018 for party service
            serviceb2cl = " SELECT  'B2CL' AS docs,2 as trp,'S' as doctype,val(FoodNServiceBill.Billno) as invno " _
               & ", FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,  " _
              & " 0  as freequantity, ServiceBilldetail.taxper, " _
              & " ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
              & " FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno) " _
              & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and FoodNServiceBill.STATECODE <> '" & companytable.Rows(0).Item("STATECODE") & "' and FoodNServiceBill.gross > " & ugross & " AND FoodNServiceBill.Billdate between #" & oq & "# and #" & nd & "# and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' The service B2CL part is appended to the food one. It uses the same test as the room
            ' and restaurant B2CL parts: unregistered customer, another state and gross above
            ' ugross.
            foodb2cl = foodb2cl & " union all " & serviceb2cl
            'Room
            xprint4 = "SELECT  'B2CS' AS docs,3 as trp,'S' as doctype, Checkout.CheckOutNo as invno " _
                          & ", Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, checkin.statecode AS STATECODE, " _
                        & " StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity, " _
                        & " 0 as freequantity, checkoutdetail.TaxPer, " _
                        & " checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,temp.ddouble , temp.dinteger" _
                        & " FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno) " _
                        & " LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring where (checkin.bstno IS NULL OR checkin.bstno='') and iif((checkin.STATECODE = '" & companytable.Rows(0).Item("STATECODE") & "'),Checkout.gross > 0,Checkout.gross <= " & ugross & ") and Checkout.CheckOutDate between #" & oq & "# and #" & nd & "# " _
                          & " and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "
            'Restaurent
            xprint6 = " SELECT  'B2CS' AS docs,3 as trp,'S' as doctype, restaurentbill.Billno as invno " _
               & ", restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE, " _
            & " StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity, " _
            & "  0  as freequantity, RestaurentBilldetail.taxper, " _
            & " RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger" _
            & " FROM (((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno) " _
            & " left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring where (restaurentbill.bstno IS NULL OR restaurentbill.bstno='') and iif((restaurentbill.STATECODE = '" & companytable.Rows(0).Item("STATECODE") & "'),RestaurentBill.gross > 0,RestaurentBill.gross <= " & ugross & ")  AND restaurentbill.Billdate between #" & oq & "# and #" & nd & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            'Food Non Service For cons
            xprint7 = " SELECT  'B2CS' AS docs,3 as trp,'S' as doctype, FoodNServiceBill.Billno as invno " _
            & ", FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,  " _
            & " 0  as freequantity, FoodBilldetail.taxper, " _
            & " Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
            & " FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno) " _
            & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" & companytable.Rows(0).Item("STATECODE") & "'),FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & ugross & ")  AND FoodNServiceBill.Billdate between #" & oq & "# and #" & nd & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' B2CS service lines follow the same iif rule as the sale B2CS query. Unlike the B2B
            ' and B2CL parts, the restaurant, food and service B2CS parts pass Billno through
            ' without val.
            serviceb2cs = " SELECT  'B2CS' AS docs,3 as trp,'S' as doctype, FoodNServiceBill.Billno as invno " _
            & ", FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,  " _
           & " 0  as freequantity, ServiceBilldetail.taxper, " _
           & " ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
           & " FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno) " _
           & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" & companytable.Rows(0).Item("STATECODE") & "'),FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & ugross & ")  AND FoodNServiceBill.Billdate between #" & oq & "# and #" & nd & "# and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "

            xprint7 = xprint7 & " union all " & serviceb2cs
            xsqlstr = ""
            ' Every HMS part is labelled B2B, B2CL or B2CS with a matching trp. doctype is 'S'
            ' throughout, so ordering by trp keeps each class in one run.
            xsqlstr = sti & " union all " & xprint2 & " union all " & xprint3 & " union all " & xprint5 & " union all " & restb2cl & " union all " & foodb2cl & " union all " & xprint4 & " union all " & xprint6 & " union all " & xprint7 _
             & " order by  trp,doctype"
            ' HMS rows carry only the columns the loop reads: docs, taxper, quantity, rate, mrp,
            ' freequantity, discountper, discountrs and DisForNet.
            tmptable = pmsFillTable(xsqlstr, cn)
        End If

        xcomcode1 = ""
        xcomcode2 = ""
        xcomcode3 = ""
        xcomcode4 = ""
        xcomcode5 = ""
        xcomcode6 = ""
        xdocs = ""
        xfilterstr = ""
        invno = 0
        custinc = 0
        cx = 0
        p6 = 0
        j = 0
        cgstamt = 0
        sgstamt = 0
        igstamt = 0
        cessamt = 0
        p6 = 0
        p4 = 3
        cx = 0
        p5 = 0
        outcgsttotal = 0
        outsgsttotal = 0
        outigsttotal = 0
        outcesstotal = 0
        outtaxabletotal = 0
        incgsttotal = 0
        insgsttotal = 0
        inigsttotal = 0
        incesstotal = 0
        intaxabletotal = 0
        ' zq, zw, za and ct collect CGST, SGST, IGST and cess over the whole output section for
        ' its Total row, while cgstamt and the like hold one class at a time.
        zq = 0
        zw = 0
        za = 0
        ct = 0
        cellcount = 0
        xdocs = ""
        xfilterstr = ""
        ' p1 starts at -1 so that the first docs label, after its increment, lands in row 0.
        p1 = -1

        ' Rows are read in sorted order. Whenever docs differs from the previous row's label in
        ' xfilterstr, a new grid row opens and the class sums restart from zero.
        For cx = 0 To tmptable.Rows.Count - 1
            xdocs = tmptable.Rows(cx).Item("docs")
            If xdocs <> xfilterstr Then
                p1 = p1 + 1
                dg.Rows(p1).Cells(0).Value = tmptable.Rows(cx).Item("docs")
                invno = 0
                custinc = 0
                p6 = 0
                j = 0
                cgstamt = 0
                sgstamt = 0
                igstamt = 0
                cessamt = 0
                p6 = 0
                p4 = 3
                p5 = 0
                ' Adding a row here keeps one spare row past p1 for the next class or for the
                ' Total row.
                dg.Rows.Add()
            End If
            xfilterstr = tmptable.Rows(cx).Item("docs")
            Dim xtaxstr As String
            Dim netamt, xtaxamt, Igstval, gross As Double
            xtaxstr = ""
            netamt = 0
            ' discountrs and DisForNet go through txcNum before they are added and passed to
            ' pmsCalTaxAmt as the net-amount argument; the HMS queries supply 0 for both.
            netamt = txcNum(tmptable.Rows(cx).Item("discountrs")) + txcNum(tmptable.Rows(cx).Item("DisForNet"))
            '09.02.2016
            xtaxamt = pmsCalTaxAmt(cn, tmptable.Rows(cx).Item("taxper"), tmptable.Rows(cx).Item("quantity"), tmptable.Rows(cx).Item("rate"), tmptable.Rows(cx).Item("mrp"), tmptable.Rows(cx).Item("freequantity"), tmptable.Rows(cx).Item("discountper"), 0, 0, 0, netamt, xtaxstr, taxplan, taxplanstructure, "PMS", 0, Nothing)
            Igstval = 0
            gross = 0
            ' An empty xtaxstr adds no tax and leaves gross at 0, so that row adds nothing to the
            ' taxable amount.
            If xtaxstr <> "" Then
                Dim arystr() As String
                Dim abc As Integer
                Dim arystr1() As String
                Dim invtotalamt As String
                ' xtaxstr holds entries separated by "|PMS|", each a ";"-separated record. The
                ' loop reads field 0 as a taxable base, field 2 as a tax amount and field 5 as the
                ' tax type.
                arystr = Split(xtaxstr, "|PMS|")
                For abc = 0 To arystr.Length - 1
                    arystr1 = Split(arystr(abc), ";")
                    invtotalamt = ""
                    invtotalamt = asFilterParty(Partytable, Val(arystr1(3)))
                    Igstval = Igstval + Val(arystr1(1))
                    ' Only the first non-zero field 0 is kept. A row whose breakdown holds two tax
                    ' entries therefore adds one base, not the sum of both.
                    If gross = 0 Then
                        gross = Val(arystr1(0))
                    End If
                    ' Type 0 goes to CGST (cell 3), 1 to SGST (cell 4), 2 to IGST (cell 2) and 4
                    ' to cess (cell 5); other types are ignored. The <> "" test keeps an empty
                    ' type field, which Val reads as 0, out of CGST.
                    If Val(arystr1(5)) = 0 And arystr1(5) <> "" Then
                        cgstamt = cgstamt + Val(arystr1(2))
                        ' The class cell is rewritten with the running class sum on every entry,
                        ' so CGST entries of 90 and 45 leave "135.00". zq collects the same
                        ' amounts for the section total.
                        dg.Rows(p1).Cells(3).Value = Format(Val(cgstamt), "#######0.00")
                        zq = zq + Val(arystr1(2))
                    ElseIf Val(arystr1(5)) = 1 Then
                        sgstamt = sgstamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(4).Value = Format(Val(sgstamt), "#######0.00")
                        zw = zw + Val(arystr1(2))
                    ElseIf Val(arystr1(5)) = 2 Then
                        igstamt = igstamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(2).Value = Format(Val(igstamt), "#######0.00")
                        za = za + Val(arystr1(2))
                    ElseIf Val(arystr1(5)) = 4 Then
                        cessamt = cessamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(5).Value = Format(Val(cessamt), "#######0.00")
                        ct = ct + Val(arystr1(2))
                    End If
                Next
            End If
            ' p6 carries the class's running taxable amount into cell 1, and cellcount carries the
            ' whole section's amount for the Total row.
            p6 = p6 + Val(gross)
            dg.Rows(p1).Cells(1).Value = Format(Val(p6), "#######0.00")
            cellcount = cellcount + Val(gross)
        Next cx
        ' The Total row takes the spare row after the last class. It shows the taxable sum and the
        ' IGST, CGST, SGST and cess totals on yellow, and the out* variables keep the same figures
        ' for the final difference.
        dg.Rows.Add()
        p1 = p1 + 1
        dg.Rows(p1).Cells(0).Value = "Total:"
        dg.Rows(p1).Cells(1).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(1).Value = Format(cellcount, "#######0.00")
        outtaxabletotal = outtaxabletotal + cellcount
        dg.Rows(p1).Cells(2).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(2).Value = Format(za, "#######0.00")
        outigsttotal = outigsttotal + za
        dg.Rows(p1).Cells(3).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(3).Value = Format(zq, "#######0.00")
        outcgsttotal = outcgsttotal + zq
        dg.Rows(p1).Cells(4).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(4).Value = Format(zw, "#######0.00")
        outsgsttotal = outsgsttotal + zw
        dg.Rows(p1).Cells(5).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(5).Value = Format(ct, "#######0.00")
        outcesstotal = outcesstotal + ct
        ' The next row becomes a pink, read-only header naming the input columns, because the
        ' grid's own column headers still read OUTPUT SUMMARY.
        dg.Rows.Add()
        p1 = p1 + 1
        ' The output rows are cleared before the variable is refilled by the input query.
        tmptable.Clear()
        dg.Rows(p1).ReadOnly = True
        dg.Rows(p1).Cells(0).Style.BackColor = Color.HotPink
        dg.Rows(p1).Cells(0).Value = "INPUT SUMMARY"
        dg.Rows(p1).Cells(1).Style.BackColor = Color.HotPink
        dg.Rows(p1).Cells(1).Value = "TAXABLE AMOUNT"
        dg.Rows(p1).Cells(2).Style.BackColor = Color.HotPink
        dg.Rows(p1).Cells(2).Value = "IGST"
        dg.Rows(p1).Cells(3).Style.BackColor = Color.HotPink
        dg.Rows(p1).Cells(3).Value = "CGST"
        dg.Rows(p1).Cells(4).Style.BackColor = Color.HotPink
        dg.Rows(p1).Cells(4).Value = "SGST"
        dg.Rows(p1).Cells(5).Style.BackColor = Color.HotPink
        dg.Rows(p1).Cells(5).Value = "CESS"
        st = ""
        stt = ""
        sti = ""
        'purchase summary
        st = "SELECT  'PURCHASE' AS docs,1 as trp,'P' as doctype,purchase.sno as invno,'' AS CSNO , purchase.sdate as invdate, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE, " _
           & " StateMaster.StateName, purchase.gross, product.pno1 as ProductCode, " _
           & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled AS quantity, " _
           & " purchasedetail.qtyfree as freequantity, purchasedetail.qtyrepl as repqty, purchasedetail.taxper, purchasedetail.tax, " _
           & " '' as orderno, Null as orderdate,purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp,0 as StateType, " _
           & " '' as RetInvno, Null as RetInvDate,0 as " _
           & " ReverseChargeBasis, temp.ddouble, temp.dinteger " _
           & " FROM ((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) " _
           & " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON PARTY.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON purchasedetail.taxper = temp.dstring " _
           & " where party.bstno <>'' and purchase.sdate between #" & oq & "# and #" & nd & "# " _
           & " and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 "

        'Debitnote summary
        stt = " SELECT   'DBNR' AS docs,2 as trp,'D' as doctype,debit.creditno as invno,debit.csno , debit.creditdate as invdate " _
                & " , debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, debit.gross, debitdetail.pno1 as ProductCode, " _
                & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, debitdetail.batchno, debitdetail.quantity, " _
                & " debitdetail.quantityfree as freequantity, 0 as repqty, debitdetail.taxtype as taxper, debitdetail.taxamount as tax, " _
                & " '' as orderno, Null as orderdate, debitdetail.discountper, 0 as discountrs, 0 as DisForNet, debitdetail.rate1 as rate, debitdetail.mrp,0 as StateType, " _
                & " debitdetail.RetInvno, Null as  RetInvDate,0 as " _
                & " ReverseChargeBasis,temp.ddouble , temp.dinteger " _
                & " FROM ((((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN product ON debitdetail.pno1 = product.pno1) " _
                & " LEFT JOIN party ON debit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON debitdetail.taxtype = temp.dstring " _
                & " where  debit.creditdate between #" & oq & "# and #" & nd & "# and temp.dinteger <> 4 "

        'refund Voucher summary
        '02.09.2018
        sti = " SELECT 'REFUND VOUCHER' AS docs,3 as trp,'R' as doctype,[mjournal].mno as invno,[mjournal].AutoInc as csno" _
                    & " ,  [mjournal].mdate as invdate " _
                    & " ,  moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
                    & " StateMaster.StateName, mjournaldetail.drAmount as gross, [money].ProductCode as ProductCode, " _
                    & " product.pname as ProductName, product.ProdPack as HSNCode, '' as producttype,product.gstProdCategory, '' as batchno,1 as quantity, " _
                    & " 0 as freequantity, 0 as repqty, [money].TaxPlanAdvance as taxper, " _
                    & " [money].AdvanceTaxAmount as tax, " _
                    & " '' as orderno, Null as orderdate,0 as discountper, 0 as discountrs, 0 as DisForNet, [mjournal].AdvanceTaxOnAmount as rate, [mjournal].AdvanceTaxOnAmount as mrp,0 as StateType, " _
                    & " [money].mno as Retinvno , " _
                    & " [money].mdate as Retinvdate,0 as " _
                    & " ReverseChargeBasis,temp.ddouble , temp.dinteger" _
                    & " FROM (((((((moneydetail LEFT JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) LEFT JOIN PARTY ON MONEYDETAIL.PCODE=PARTY.PCODE)" _
                    & " LEFT JOIN product ON [money].ProductCode = product.pno1) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" _
                    & "   left join adjustvalue on ((adjustvalue.tono = [money].mno and adjustvalue.type=11) or (adjustvalue.fromno = [money].mno and adjustvalue.type=15)))left join [mjournal]" _
                    & " on [money].mno=[mjournal].refundref)left join mjournaldetail on [mjournal].mno=mjournaldetail.mno)" _
                    & "LEFT JOIN temp ON  [money].TaxPlanAdvance = temp.dstring    where  [money].isAdvancePayment=1 and moneydetail.acctype='Cr' AND PARTY.ACCOUNTTYPE=1 and mjournaldetail.acctype='DR' and instr([mjournal].type,'REFUND')>0 and [mjournal].mdate between #" & oq & "# and #" & nd & "# and temp.dinteger <> 4 "

        ' PURCHASE rows are lines from registered parties dated in the period, and DBNR rows are
        ' debit-note lines of any party. REFUND VOUCHER rows are advance money entries linked
        ' through mjournal.refundref to a journal whose type contains REFUND and whose date is in
        ' the period, with the journal's AdvanceTaxOnAmount as rate. This union has no ORDER BY,
        ' and a new grid row opens whenever docs changes from the previous row.
        xprint1 = st & " union all " & stt & " union all " & sti

        tmptable = pmsFillTable(xprint1, cn)
        ' This reset sets zq, zw, za, ct and cellcount back to zero for the input section. They
        ' are not reset again before ADVANCE PAID, so that pass adds into the same input Total.
        xcomcode1 = ""
        xcomcode2 = ""
        xcomcode3 = ""
        xcomcode4 = ""
        xcomcode5 = ""
        xcomcode6 = ""
        xdocs = ""
        xfilterstr = ""
        invno = 0
        custinc = 0
        cx = 0
        p6 = 0
        j = 0
        cgstamt = 0
        sgstamt = 0
        igstamt = 0
        cessamt = 0
        p6 = 0
        p4 = 3
        cx = 0
        p5 = 0
        zq = 0
        zw = 0
        za = 0
        ct = 0
        cellcount = 0
        xdocs = ""
        xfilterstr = ""

        ' Same grouping and tax split as the output loop, here filling the input class rows.
        For cx = 0 To tmptable.Rows.Count - 1
            xdocs = tmptable.Rows(cx).Item("docs")
            If xdocs <> xfilterstr Then
                p1 = p1 + 1
                dg.Rows(p1).Cells(0).Value = tmptable.Rows(cx).Item("docs")
                invno = 0
                custinc = 0
                p6 = 0
                j = 0
                cgstamt = 0
                sgstamt = 0
                igstamt = 0
                cessamt = 0
                p6 = 0
                p4 = 3
                p5 = 0
                dg.Rows.Add()
            End If
            xfilterstr = tmptable.Rows(cx).Item("docs")
            Dim xtaxstr As String
            Dim netamt, xtaxamt, Igstval, gross As Double
            xtaxstr = ""
            netamt = 0
            ' Unlike the output loop, discountrs and DisForNet are added without txcNum; all three
            ' input queries return 0 for both.
            netamt = tmptable.Rows(cx).Item("discountrs") + tmptable.Rows(cx).Item("DisForNet")
            '09.02.2016
            xtaxamt = pmsCalTaxAmt(cn, tmptable.Rows(cx).Item("taxper"), tmptable.Rows(cx).Item("quantity"), tmptable.Rows(cx).Item("rate"), tmptable.Rows(cx).Item("mrp"), tmptable.Rows(cx).Item("freequantity"), tmptable.Rows(cx).Item("discountper"), 0, 0, 0, netamt, xtaxstr, taxplan, taxplanstructure, "PMS", 0, Nothing)
            Igstval = 0
            gross = 0
            If xtaxstr <> "" Then
                Dim arystr() As String
                Dim abc As Integer
                Dim arystr1() As String
                Dim invtotalamt As String
                arystr = Split(xtaxstr, "|PMS|")
                For abc = 0 To arystr.Length - 1
                    arystr1 = Split(arystr(abc), ";")
                    invtotalamt = ""
                    invtotalamt = asFilterParty(Partytable, Val(arystr1(3)))
                    Igstval = Igstval + Val(arystr1(1))
                    If gross = 0 Then
                        gross = Val(arystr1(0))
                    End If
                    ' Same mapping of type to column as the output pass: 0 CGST, 1 SGST, 2 IGST, 4
                    ' cess.
                    If Val(arystr1(5)) = 0 And arystr1(5) <> "" Then
                        cgstamt = cgstamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(3).Value = Format(Val(cgstamt), "#######0.00")
                        zq = zq + Val(arystr1(2))
                    ElseIf Val(arystr1(5)) = 1 Then  'sgst
                        sgstamt = sgstamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(4).Value = Format(Val(sgstamt), "#######0.00")
                        zw = zw + Val(arystr1(2))
                    ElseIf Val(arystr1(5)) = 2 Then
                        igstamt = igstamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(2).Value = Format(Val(igstamt), "#######0.00")
                        za = za + Val(arystr1(2))
                    ElseIf Val(arystr1(5)) = 4 Then
                        cessamt = cessamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(5).Value = Format(Val(cessamt), "#######0.00")
                        ct = ct + Val(arystr1(2))
                    End If
                Next
            End If
            p6 = p6 + Val(gross)
            dg.Rows(p1).Cells(1).Value = Format(Val(p6), "#######0.00")
            cellcount = cellcount + Val(gross)
        Next cx
        tmptable.Clear()
        '03.05.2016
        'Adjust Value
        xsqlstr = "update temp set dstring1=0,ddouble1=0"
        tmptable3 = pmsFillTable(xsqlstr, cn)
        tmptable3.Clear() : tmptable3.Dispose()
        tq = ""
        std = ""
        tp = ""
        monthno = Month(cdt1)
        yearno = Year(cdt1)
        ' The window start is rebuilt from cdt1 in the same way as on the sale side.
        xSTARTDATE = Format(CDate("01/" & LTrim(RTrim(Str(monthno))) & "/" & LTrim(RTrim(Str(yearno)))), "dd/MM/yyyy")
        ' Voucher-side version of the sale sums: type 7 adjustments where the advance voucher is
        ' in tono and the linked purchase is dated in the window.
        xsqlstr = "select  tono,sum(amount) as amt from adjustvalue left join purchase on (adjustvalue.fromno=purchase.sno and adjustvalue.type=7) where adjustvalue.tono in (select mno from voucher where isAdvancePayment=1 and voucher.mdate between #" & Format(xSTARTDATE, "MM\/dd\/yyyy") & "# and #" & nd & "# ) and purchase.sdate between #" & Format(xSTARTDATE, "MM\/dd\/yyyy") & "# and #" & nd & "# group by tono"
        ' Type 4 adjustments hold the advance voucher in fromno, which is renamed tono to line up
        ' with the previous query.
        tq = "select  fromno as tono,sum(amount) as amt from adjustvalue left join purchase on (adjustvalue.tono=purchase.sno and adjustvalue.type=4) where adjustvalue.fromno in (select mno from voucher where isAdvancePayment=1 and voucher.mdate between #" & Format(xSTARTDATE, "MM\/dd\/yyyy") & "# and #" & nd & "# )  group by fromno"
        ' Every advance voucher missing from both queries gets 0, so the > comparison in the
        ' ADVANCE PAID query has a number to test instead of Null.
        std = "select mno as tono, 0 as amt from voucher  where voucher.mno not in (select distinct tono from (" + xsqlstr + " union " + tq + ")) and voucher.isadvancepayment=1 "
        ' The three parts are summed per voucher, as on the sale side: adjustments of 4000 and
        ' 1000 against one voucher give 5000.
        xsqlstr = "select tono,sum(amt) as amt from (" + xsqlstr + " union all " + tq + " union all " + std + ") group by tono" + ""
        tmptable = pmsFillTable(xsqlstr, cn) : stq = ""
        For i As Integer = 0 To tmptable.Rows.Count - 1
            ' Each voucher total is stored as dstring1 and ddouble1, the pair the ADVANCE PAID
            ' query reads through tmp1.
            xsqlstr = "insert into temp(dstring1,ddouble1) values ('" & tmptable.Rows(i).Item(0).ToString & "'," & tmptable.Rows(i).Item(1) & ")"
            tmptable1 = pmsFillTable(xsqlstr, cn)
        Next i
        'Advance payment of Adjust Value
        st = "SELECT 'ADVANCE PAID' AS docs,1 as trp,'VHR' AS DocType, [VOUCHER].mno AS Invno,voucher.autoinc as csno, [VOUCHER].mdate as invdate, party.pcode as PartyCode, party.pname as PartyName,party.bstno,party.StateCode ,  " _
                 & " StateMaster.StateName , [VOUCHER].AdvanceAmount as gross, [VOUCHER].ProductCode, " _
                 & " product.pname as ProductName,product.prodpack as HSNCode, product.producttype as ProductType,Product.gstProdCategory,'' as batchno,1 as quantity , " _
                 & " 0 as freequantity, 0 as repqty,[VOUCHER].TaxPlanAdvance as TaxPER ,0 as tax, " _
                 & " '' as orderno, Null as orderdate, 0 as discountper, 0 as discountrs, 0 as DisForNet,[VOUCHER].AdvanceTaxOnAmount as rate,[VOUCHER].AdvanceTaxOnAmount as mrp ,0 as StateType, " _
                 & " '' as RetInvno, Null as RetInvDate,0 as " _
                 & " ReverseChargeBasis, temp.ddouble, temp.dinteger  FROM ((((([VOUCHER] LEFT JOIN VOUCHERdetail ON [VOUCHER].mno = VOUCHERdetail.mno)  LEFT JOIN party ON VOUCHERdetail.pcode = party.pcode) " _
                 & " LEFT JOIN product ON VOUCHER.ProductCode = product.pno1)  LEFT JOIN StateMaster ON party.statecode = StateMaster.StateCode)  LEFT JOIN temp ON voucher.taxplanAdvance = temp.dstring) LEFT JOIN temp as tmp1 ON voucher.mno = tmp1.dstring1 " _
                 & " where VOUCHERdetail.acctype='Dr' and (party.bstno IS NULL OR  party.bstno = '')  and [VOUCHER].mdate between #" & oq & "# and #" & nd & "# and [VOUCHER].isAdvancePayment=1 and [VOUCHER].AdvanceAmount > tmp1.ddouble1 and temp.dinteger <> 4 "
        ' ADVANCE PAID rows are advance vouchers dated in the period, with Dr detail lines of
        ' parties whose bstno is Null or empty, and with AdvanceAmount above the adjusted sum.
        ' AdvanceTaxOnAmount is passed as rate and mrp with quantity 1.
        tmptable = pmsFillTable(st, cn)

        ' Only the per-class counters restart here. The section totals carry on, so ADVANCE PAID
        ' adds to the purchase, debit-note and refund totals.
        xcomcode1 = ""
        xcomcode2 = ""
        xcomcode3 = ""
        xcomcode4 = ""
        xcomcode5 = ""
        xcomcode6 = ""
        xdocs = ""
        xfilterstr = ""
        invno = 0
        custinc = 0
        cx = 0
        p6 = 0
        j = 0
        cgstamt = 0
        sgstamt = 0
        igstamt = 0
        cessamt = 0
        p6 = 0
        p4 = 3
        cx = 0
        p5 = 0
        xdocs = ""
        xfilterstr = ""

        For cx = 0 To tmptable.Rows.Count - 1
            xdocs = tmptable.Rows(cx).Item("docs")
            If xdocs <> xfilterstr Then
                p1 = p1 + 1
                dg.Rows(p1).Cells(0).Value = tmptable.Rows(cx).Item("docs")
                invno = 0
                custinc = 0
                p6 = 0
                j = 0
                cgstamt = 0
                sgstamt = 0
                igstamt = 0
                cessamt = 0
                p6 = 0
                p4 = 3
                p5 = 0
                dg.Rows.Add()
            End If
            xfilterstr = tmptable.Rows(cx).Item("docs")

            Dim condtype As String = ""
            Dim xadvanceamt As Double = 0
            ' xadvanceamt takes the place of netamt in the earlier loops; both fields are 0 in
            ' this query, so it is always 0.
            xadvanceamt = tmptable.Rows(cx).Item("discountrs") + tmptable.Rows(cx).Item("DisForNet")
            Dim xadvancetax As Double = pmsCalTaxAmt(cn, tmptable.Rows(cx).Item("taxper"), tmptable.Rows(cx).Item("quantity"), tmptable.Rows(cx).Item("rate"), tmptable.Rows(cx).Item("mrp"), tmptable.Rows(cx).Item("freequantity"), tmptable.Rows(cx).Item("discountper"), 0, 0, 0, xadvanceamt, condtype, taxplan, taxplanstructure, "PMS", 0, Nothing)

            Dim gross1 As Double = 0
            Dim gross2 As Double = 0
            ' condtype receives the breakdown here, and gross2 takes the place of gross in the
            ' earlier loops: the first non-zero field 0 of the entries.
            If condtype <> "" Then
                Dim arystr() As String = Split(condtype, "|PMS|")
                For abc As Integer = 0 To arystr.Length - 1
                    Dim arystr1() As String = Split(arystr(abc), ";")
                    Dim grossamount As String = ""
                    grossamount = asFilterParty(Partytable, Val(arystr1(3)))
                    gross1 = gross1 + Val(arystr1(1))
                    If gross2 = 0 Then
                        gross2 = Val(arystr1(0))
                    End If
                    If Val(arystr1(5)) = 0 And arystr1(5) <> "" Then
                        cgstamt = cgstamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(3).Value = Format(Val(cgstamt), "#######0.00")
                        zq = zq + Val(arystr1(2))
                    ElseIf Val(arystr1(5)) = 1 Then 'sgst
                        sgstamt = sgstamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(4).Value = Format(Val(sgstamt), "#######0.00")
                        zw = zw + Val(arystr1(2))
                    ElseIf Val(arystr1(5)) = 2 Then
                        igstamt = igstamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(2).Value = Format(Val(igstamt), "#######0.00")
                        za = za + Val(arystr1(2))
                    ElseIf Val(arystr1(5)) = 4 Then
                        cessamt = cessamt + Val(arystr1(2))
                        dg.Rows(p1).Cells(5).Value = Format(Val(cessamt), "#######0.00")
                        ct = ct + Val(arystr1(2))
                    End If
                Next
            End If
            ' gross2 feeds both the class cell and the input section's cellcount.
            p6 = p6 + Val(gross2)
            dg.Rows(p1).Cells(1).Value = Format(Val(p6), "#######0.00")
            cellcount = cellcount + Val(gross2)
        Next cx
        ' The input Total row uses the same layout as the output one, and the in* variables keep
        ' its figures for the difference.
        dg.Rows.Add()
        p1 = p1 + 1
        dg.Rows(p1).Cells(0).Value = "Total:"
        dg.Rows(p1).Cells(1).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(1).Value = Format(cellcount, "#######0.00")
        intaxabletotal = intaxabletotal + cellcount
        dg.Rows(p1).Cells(2).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(2).Value = Format(za, "#######0.00")
        inigsttotal = inigsttotal + za
        dg.Rows(p1).Cells(3).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(3).Value = Format(zq, "#######0.00")
        incgsttotal = incgsttotal + zq
        dg.Rows(p1).Cells(4).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(4).Value = Format(zw, "#######0.00")
        insgsttotal = insgsttotal + zw
        dg.Rows(p1).Cells(5).Style.BackColor = Color.Yellow
        dg.Rows(p1).Cells(5).Value = Format(ct, "#######0.00")
        incesstotal = incesstotal + ct
        ' This row is left blank, separating the input Total from the difference row.
        dg.Rows.Add()
        p1 = p1 + 1
        tmptable.Clear()
        dg.Rows.Add()
        p1 = p1 + 1
        ' Each difference is output minus input and is stored back into the in* variable. Output
        ' CGST of 900 and input CGST of 600 show 300.00, and a negative figure means input
        ' exceeded output.
        dg.Rows(p1).Cells(0).Value = "Total Diff(Out-In):"
        dg.Rows(p1).Cells(1).Style.BackColor = Color.Yellow
        intaxabletotal = outtaxabletotal - intaxabletotal
        dg.Rows(p1).Cells(1).Value = Format(intaxabletotal, "#######0.00")
        dg.Rows(p1).Cells(2).Style.BackColor = Color.Yellow
        inigsttotal = outigsttotal - inigsttotal
        dg.Rows(p1).Cells(2).Value = Format(inigsttotal, "#######0.00")
        dg.Rows(p1).Cells(3).Style.BackColor = Color.Yellow
        incgsttotal = outcgsttotal - incgsttotal
        dg.Rows(p1).Cells(3).Value = Format(incgsttotal, "#######0.00")
        dg.Rows(p1).Cells(4).Style.BackColor = Color.Yellow
        insgsttotal = outsgsttotal - insgsttotal
        dg.Rows(p1).Cells(4).Value = Format(insgsttotal, "#######0.00")
        insgsttotal = outsgsttotal - insgsttotal
        dg.Rows(p1).Cells(5).Style.BackColor = Color.Yellow
        incesstotal = outcesstotal - incesstotal
        dg.Rows(p1).Cells(5).Value = Format(incesstotal, "#######0.00")
        ' Closes the connection opened by pmsOpenConnection at the start of the method.
        cn.Close()
    End Sub

End Module
