' Builds purchase-side tax register rows in dtMain for a date range by reading an Access database
' through OleDb. It first loads the tax plan, tax structure, party and company tables into
' module-level tables. It then builds up to five SQL queries that return the same column list:
' regular purchases, reverse-charge purchases, reverse-charge vouchers, reverse-charge journals
' and debit notes. TP picks which queries run and how they are combined. Each result row is copied
' into a new dtMain row, its rate is adjusted by its status, its tax is computed, and each tax
' component is spread into fixed column ranges by its head type.
Imports System.Data.OleDb

Partial Module mdlGSTR

    ''' <summary>
    ''' Fills dtMain, which must already have at least 72 columns in the order the loop writes them.
    ''' TP chooses the queries to run. With oninvdt True, the purchase and reverse-charge purchase
    ''' queries filter on the invoice date instead of sdate; the debit, voucher and journal queries
    ''' always use their own dates.
    ''' </summary>
    Private Sub asPrepairDataTableWithqueryGSTR2(dtMain As DataTable, TP As String, FromDate As Date, ToDate As Date, asCon As OleDbConnection, Optional oninvdt As Boolean = False)
        ' A failing statement, such as a missing column, ends the preparation with its message;
        ' the rows added before it stay in dtMain.
        On Error GoTo DataFailed
        ' These four tables are replaced on every call and must be loaded before the loop.
        ' dtTaxPlan and dtTaxStructure go to dorlelioCalTaxAmt, dtParty goes to asFilterParty, and
        ' row 0 of dtCompany is compared with each party's state.
        dtTaxPlan = dorlelioFillTable("Select * from taxplan", asCon)
        dtTaxStructure = dorlelioFillTable("select * from taxplanstructure", asCon)
        dtParty = dorlelioFillTable("select * from Party", asCon)
        dtCompany = dorlelioFillTable("select * from Company", asCon)
        Dim isql As String, sqlpur As String, sqlrvch As Object
        Dim sqlrpur As String, sqldeb As String
        Dim sqlmjnl As String, sqlvoucher As String
        isql = "" : sqlpur = "" : sqlrpur = "" : sqldeb = "" : sqlmjnl = "" : sqlvoucher = ""
        Dim tg As Object, orgrt As Object
        Dim tx As String

        Dim atPurdate As String, atRPurdate As String
        atPurdate = "" : atRPurdate = ""

        ' Only atPurdate is placed in the queries below, so this switch affects just the purchase
        ' and reverse-charge purchase date filters.
        If oninvdt = True Then
            atPurdate = "purchase.invdate" : atRPurdate = "Transferin.invdate"
        Else
            atPurdate = "purchase.sdate" : atRPurdate = "Transferin.sdate"
        End If

        ' Every query used with UNION ALL returns the same columns in the same order. The tp
        ' constant groups the sources for the ALL ordering: 1 purchase, 2 reverse-charge purchase,
        ' 3 voucher, 4 journal, 5 debit. Format with "MM\/dd\/yyyy" writes literal slashes inside
        ' the Access # delimiters whatever the culture's date separator is. BETWEEN includes both
        ' end dates. A null ReverseChargeBasis counts as 0 here.
        sqlpur = "SELECT product.ITC AS ITC, purchase.AutoInc as no1, 1 as tp, " &
                 "'PUR' AS DocType,purchase.INVMODE, purchase.sno, purchase.sdate, purchase.invno, " &
                 "purchase.invdate, Purchase.pcode as PartyCode,  party.pname as PartyName, party.bstno, party.STATECODE, " &
                " StateMaster.StateName, purchase.gross, product.pno1 as ProductCode, " &
                " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled as quantity, " &
                " purchasedetail.qtyfree as freequantity, purchasedetail.qtyrepl as repqty, purchasedetail.taxper, purchasedetail.tax, " &
               " purchase.orderno, null as orderdate, purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp, 0 as StateType, '' as RetInvno, Null as RetInvDate, " &
               " purchasedetail.mrp, purchasedetail.netrate, purchasedetail.netamount,party.partytype as partytaxnature," &
               "party.pancardno,party.Aadhaarno,unit.unitname,'' as UIDNO,'' as SeriesName, 0 as orgrate, '' as status, purchasedetail.scheme,0 as rate1,0 as rate2 " &
               " FROM (((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) " &
               " LEFT JOIN party ON purchase.pcode = party.pcode) " &
               "left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
               "LEFT JOIN UNIT ON product.unit=unit.unitno) " &
               "where " & atPurdate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" &
               " and iif(purchase.ReverseChargeBasis is null,0,purchase.ReverseChargeBasis) =0 "

        sqlrvch = "SELECT productserve.ITC AS ITC, voucher.AutoInc as no1, 1 as tp, " &
                  "'vchinv' AS DocType,'' as INVMODE, voucher.mno as sno, voucher.mdate as sdate, voucher.mno as invno, voucher.mdate as invdate, voucherdetail.pcode as PartyCode, " &
                  " party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, voucher.TotalAmt as gross, voucherrevchargedetail.pno1 as ProductCode, " &
                  " productserve.itemname as ProductName, productserve.ProdPack as HSNCode, '' as producttype,productserve.gstProdCategory, voucherrevchargedetail.batchno, sum(voucherrevchargedetail.quantity) as quantity, " &
                  " sum(voucherrevchargedetail.freequantity) as freequantity, 0 as repqty, voucherrevchargedetail.taxplan as taxper, sum(voucherrevchargedetail.taxamt) as tax, " &
                  " '' as orderno, null as orderdate, voucherrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, voucherrevchargedetail.purchaserate as rate, voucherrevchargedetail.mrp, 0 as StateType, '' as RetInvno, Null as RetInvDate, " &
                 " voucherrevchargedetail.mrp, 0 as netrate, 0 as netamount,party.partytype as partytaxnature," &
                 "party.pancardno,party.Aadhaarno,'' as unitname,'' as UIDNO,'' as SeriesName, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2 " &
                  " FROM (((((voucher LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) " &
                  "left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno )" &
                  "LEFT JOIN productserve ON productserve.itemno = voucherrevchargedetail.pno1) " &
                  " LEFT JOIN party ON voucherdetail.pcode = party.pcode) " &
                  "left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                  "where voucherdetail.acctype='Dr' and voucher.voucherstate=2 and iif(voucher.ReverseChargeBasis is null,0,voucher.ReverseChargeBasis)=0 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  " &
                  " group by productserve.ITC , voucher.AutoInc, voucher.mno , voucher.mdate , voucher.mno , voucher.mdate , voucherdetail.pcode , " &
                  " party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, voucher.TotalAmt , voucherrevchargedetail.pno1 , " &
                  " productserve.itemname , productserve.ProdPack ,productserve.gstProdCategory, voucherrevchargedetail.batchno, voucherrevchargedetail.taxplan, voucherrevchargedetail.discountper, voucherrevchargedetail.purchaserate, voucherrevchargedetail.mrp, " &
                  " voucherrevchargedetail.mrp,party.partytype ,party.pancardno,party.Aadhaarno"

        ' Takes only purchases with ReverseChargeBasis = 1, while sqlpur takes only 0 or null, so
        ' each purchase lands in at most one of the two. Gross here is the reverse-charge amount,
        ' and the lines come from purrevchargedetail.
        sqlrpur = " SELECT product.ITC AS ITC, purchase.AutoInc as no1, 2 as tp, " &
                  "'PURREVERCE' AS DocType,Purchase.INVMODE,Purchase.sno as sno, Purchase.sdate as sdate," &
                 " Purchase.invno, Purchase.invdate, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                " StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode, " &
                " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purrevchargedetail.batchno, purrevchargedetail.quantity as quantity, " &
                " purrevchargedetail.freequantity as freequantity, 0 as repqty, purrevchargedetail.taxplan as taxper, purrevchargedetail.taxamt as tax, " &
                " '' as orderno, Null as orderdate, purrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, purrevchargedetail.purchaserate as rate, purrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate, " &
                " purrevchargedetail.MRP, 0 as NetRate,0 as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname,purrevchargedetail.UIDNO,purrevchargedetail.SeriesName, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2 " &
                " FROM (((((purchase LEFT JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) LEFT JOIN product ON purrevchargedetail.pno1 = product.pno1) " &
                " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                "LEFT JOIN UNIT ON product.unit=unit.unitno) where purchase.ReverseChargeBasis=1 and  " & atPurdate & "" &
                " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

        ' For status 'P' the rate is rate2 - rate1; otherwise it is rate1. Net amount is
        ' quantity*rate1 - discount + tax; for example quantity 10, rate1 5, discount 2 and tax 4
        ' give 52. Only this query supplies real orgrate, status, scheme, rate1, rate2 and
        ' return-invoice columns; the others return 0 or blanks for them.
        sqldeb = " SELECT product.ITC AS ITC, debit.CSNO as no1, 5 as tp, 'DEBIT' AS DocType,DEBIT.INVMODE," &
                 " DEBIT.creditno as sno,DEBIT.creditdate as sdate, DEBIT.creditno as invno, DEBIT.creditdate as invdate, " &
                 "DEBIT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                 " StateMaster.StateName, DEBIT.gross, DEBITdetail.pno1 as ProductCode, " &
                 " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, DEBITdetail.batchno, DEBITdetail.quantity, " &
                 " DEBITdetail.quantityfree as freequantity, 0 as repqty, DEBITdetail.taxtype as taxper, DEBITdetail.taxamount as tax, " &
                 " '' as orderno, Null as orderdate, DEBITdetail.discountper, 0 as discountrs, 0 as DisForNet, iif(DEBITdetail.status='P',(DEBITdetail.rate2-DEBITdetail.rate1),DEBITdetail.rate1) as rate, DEBITdetail.mrp,0 as StateType, DEBITdetail.RetInvno, DEBITdetail.RetInvDate, " &
                 " debitdetail.mrp, 0 as netrate, (((DEBITdetail.quantity*DEBITdetail.rate1)-DEBITdetail.discount)+DEBITdetail.taxamount) as netamount,party.partytype as partytaxnature," &
                 "party.pancardno,party.Aadhaarno,unit.unitname,'' as UIDNO,'' as SeriesName, DEBITdetail.orgrate, DEBITdetail.status, DEBITdetail.scheme,DEBITdetail.rate1,DEBITdetail.rate2 " &
                 " FROM (((((DEBIT LEFT JOIN DEBITdetail ON DEBIT.creditno = DEBITdetail.creditno) LEFT JOIN product ON DEBITdetail.pno1 = product.pno1) " &
                 " LEFT JOIN party ON DEBIT.pcode = party.pcode) " &
                 "left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                 "LEFT JOIN UNIT ON product.unit=unit.unitno) " &
                 "where DEBIT.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

        ' Takes journal debit lines with ReverseChargeBasis = 1. It returns invno 0, producttype
        ' 'G' and gstProdCategory 0. In a UNION the result takes its column names from the first
        ' query, so the unaliased mno column is read as SNo.
        sqlmjnl = "SELECT ProductServe.ITC AS ITC, mjournal.AutoInc as no1, 4 as tp, 'MJRNLREVERCE' AS DocType, '' AS INVMODE,Mjournal.mno , Mjournal.mdate as sdate , " &
                  "0 AS invno, Mjournal.mdate AS invdate, Mjournaldetail.pcode AS PartyCode, party.pname AS PartyName, party.bstno, party.statecode, " &
                  "StateMaster.StateName, Mjournal.ReverseChargeBasisAmount AS gross, ProductServe.Itemno AS ProductCode, ProductServe.ItemName AS ProductName, " &
                  "ProductServe.ProdPack AS HSNCode,'G' as producttype, 0 as gstProdCategory, mjournalrevchargedetail.batchno,mjournalrevchargedetail.quantity, mjournalrevchargedetail.freequantity, 0 AS repqty, " &
                  "mjournalrevchargedetail.taxplan AS taxper, mjournalrevchargedetail.taxamt AS tax, '' AS orderno, NULL AS orderdate, mjournalrevchargedetail.discountper, 0 AS discountrs, " &
                  "0 AS DisForNet, mjournalrevchargedetail.purchaserate AS rate, mjournalrevchargedetail.mrp, 0 AS StateType, '' AS RetInvno, NULL AS RetInvDate, " &
                  "mjournalrevchargedetail.mrp AS MRP, 0 AS NetRate, 0 AS NetAmount, party.partytype AS partytaxnature, party.pancardno, party.Aadhaarno,'' as unitname,'' as UIDNO,'' as SeriesName, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2 " &
                  "FROM (((((Mjournal LEFT OUTER JOIN Mjournaldetail ON Mjournal.mno = Mjournaldetail.mno) LEFT OUTER JOIN " &
                  "mjournalrevchargedetail ON Mjournal.mno = mjournalrevchargedetail.sno) LEFT OUTER JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.Itemno)" &
                  " LEFT OUTER JOIN party ON Mjournaldetail.pcode = party.pcode) LEFT OUTER JOIN StateMaster ON party.statecode = StateMaster.StateCode) " &
                  "WHERE (Mjournal.ReverseChargeBasis = 1) AND (Mjournal.mdate BETWEEN #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) AND (Mjournaldetail.acctype = 'Dr')"


        ' Takes voucher debit lines with ReverseChargeBasis = 1, shaped like the journal query but
        ' with tp 3.
        sqlvoucher = "SELECT ProductServe.ITC AS ITC,voucher.AutoInc as no1, 3 as tp,'VHRREVERCE' AS DocType, '' AS INVMODE, voucher.mno , voucher.mdate as sdate,0 AS invno, voucher.mdate AS invdate, voucherdetail.pcode AS PartyCode, party.pname AS PartyName, party.bstno, party.statecode, StateMaster.StateName, voucher.ReverseChargeBasisAmount AS gross, ProductServe.Itemno AS ProductCode, ProductServe.ItemName AS ProductName,ProductServe.ProdPack AS HSNCode, 'G' as producttype,0 as gstProdCategory, voucherrevchargedetail.batchno, voucherrevchargedetail.quantity, voucherrevchargedetail.freequantity, 0 AS repqty, voucherrevchargedetail.taxplan AS taxper, voucherrevchargedetail.taxamt AS tax, " &
                    "'' AS orderno, NULL  AS orderdate, voucherrevchargedetail.discountper, 0 AS discountrs, 0 AS DisForNet, voucherrevchargedetail.purchaserate AS rate, voucherrevchargedetail.mrp, " &
                    " 0 AS StateType, '' AS RetInvno, NULL AS RetInvDate, voucherrevchargedetail.mrp AS MRP, 0 AS NetRate, 0 AS NetAmount, party.partytype AS partytaxnature, party.pancardno, party.Aadhaarno,'' as unitname,'' as UIDNO,'' as SeriesName, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2 " &
                    "FROM (((((voucher LEFT OUTER JOIN voucherdetail ON voucher.mno = voucherdetail.mno) LEFT OUTER JOIN " &
                    "voucherrevchargedetail ON voucher.mno = voucherrevchargedetail.sno) LEFT OUTER JOIN ProductServe " &
                    "ON voucherrevchargedetail.pno1 = ProductServe.Itemno) LEFT OUTER JOIN party ON voucherdetail.pcode = party.pcode) LEFT OUTER JOIN " &
                    "StateMaster ON party.statecode = StateMaster.StateCode) WHERE (voucher.ReverseChargeBasis = 1) AND (voucher.mdate BETWEEN #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) AND (voucherdetail.acctype = 'Dr')"


        Dim ordrstr As String
        ' The ORDER BY applies to the whole union and uses the output column names tp, invdate and
        ' no1.
        ordrstr = " order by tp,invdate,no1"

        ' ALL unions all five queries in tp order. INVOICES, DEBITCREDIT and RTI each run one
        ' query with its own order. INVOICES+DEBIT unions purchases and debit notes with no ORDER
        ' BY. Any other TP leaves isql empty.
        If TP = "ALL" Then
            isql = sqlpur & " UNION ALL " & vbCrLf & sqlrpur & " UNION ALL " & sqlvoucher & " UNION ALL " & sqlmjnl & " UNION ALL " & sqldeb & ordrstr
        Else
            If TP = "INVOICES" Then
                isql = sqlpur & " order by invdate,purchase.AutoInc"
            Else
                If TP = "DEBITCREDIT" Then
                    isql = sqldeb & " order by creditdate,debit.CSNO"
                Else
                    If TP = "RTI" Then
                        isql = sqlrpur & " order by sdate,purchase.AutoInc"
                    Else
                        If TP = "INVOICES+DEBIT" Then
                            isql = sqlpur & " UNION ALL  " & vbCrLf & sqldeb
                        End If
                    End If
                End If
            End If
        End If

        Dim dtTmp As New DataTable, dtTaxdtl As New DataTable
        dtTmp = dorlelioFillTable(isql, asCon)

        Dim X As Object, tmprate As Object
        Dim chkstr As Object, pplus As Object, tsstr As Object, Schdis As Object, schval As Object, tratesum As Object
        For I As Integer = 0 To dtTmp.Rows.Count - 1
            ' The row is added before it is filled, so a failure partway through leaves a partly
            ' filled row in dtMain.
            Dim dr As DataRow = dtMain.NewRow() : dtMain.Rows.Add(dr)
            dr(0) = dtTmp.Rows(I).Item("DocType")

            ' Column 2 is 1 only for reverse-charge purchases; voucher and journal reverse-charge
            ' rows get 2 like ordinary rows.
            dr(1) = 1
            If (dtTmp.Rows(I).Item("DocType") = "PURREVERCE") Then
                dr(2) = 1
            Else
                dr(2) = 2
            End If

            dr(3) = dtTmp.Rows(I).Item("InvMode")
            dr(4) = dtTmp.Rows(I).Item("SNo")
            dr(5) = dtTmp.Rows(I).Item("SDate")
            dr(6) = dtTmp.Rows(I).Item("InvNo")
            dr(7) = dtTmp.Rows(I).Item("InvDate")
            dr(8) = dtTmp.Rows(I).Item("PartyCode")
            dr(9) = dtTmp.Rows(I).Item("PartyName")
            dr(10) = dtTmp.Rows(I).Item("bstno").ToString
            ' A party with a non-blank bstno is B2B; a blank or null one is B2C.
            If dtTmp.Rows(I).Item("bstno").ToString <> "" Then
                dr(11) = "B2B"
            Else
                dr(11) = "B2C"
            End If

            dr(12) = dtTmp.Rows(I).Item("StateCode")
            dr(13) = dtTmp.Rows(I).Item("StateName")
            dr(14) = dtTmp.Rows(I).Item("Gross")
            dr(15) = dtTmp.Rows(I).Item("ProductCode")

            dr(16) = dtTmp.Rows(I).Item("ProductName")
            dr(17) = dtTmp.Rows(I).Item("HSNCode").ToString()

            dr(18) = dtTmp.Rows(I).Item("ProductType")

            dr(19) = dtTmp.Rows(I).Item("gstProdCategory")

            ' A null category counts as GST. Values other than 1 to 4 leave column 20 unset; this
            ' includes the 0 that the journal and voucher queries return.
            If IsDBNull(dtTmp.Rows(I).Item("gstProdCategory")) Then
                dr(20) = "GST"
            Else
                If dtTmp.Rows(I).Item("gstProdCategory") = 1 Then
                    dr(20) = "GST"
                Else
                    If dtTmp.Rows(I).Item("gstProdCategory") = 2 Then
                        dr(20) = "NIL RATED"
                    Else
                        If dtTmp.Rows(I).Item("gstProdCategory") = 3 Then
                            dr(20) = "EXEMPTED"
                        Else
                            If dtTmp.Rows(I).Item("gstProdCategory") = 4 Then
                                dr(20) = "NONE GST"
                            End If
                        End If
                    End If
                End If
            End If

            dr(21) = dtTmp.Rows(I).Item("BatchNo")
            dr(22) = dtTmp.Rows(I).Item("Quantity")
            dr(23) = dtTmp.Rows(I).Item("FreeQuantity")
            dr(24) = dtTmp.Rows(I).Item("repqty")
            dr(25) = dtTmp.Rows(I).Item("TaxPer")


            ' Runs one tax plan lookup per result row, matched on the trimmed taxper with single
            ' quotes doubled. The rows are ordered by orderby and joined to the party named as the
            ' tax account.
            tg = "select taxplan.* , party.* from  (taxplan left join party on party.pcode=taxplan.account) where taxname ='" & LTrim(RTrim(dtTmp.Rows(I).Item("taxper").ToString)).Replace("'", "''") & "' order by orderby"

            dtTaxdtl = dorlelioFillTable(tg, asCon)
            orgrt = 0
            ' A null orgrate stays 0; any other value goes through Val.
            If Not IsDBNull(dtTmp.Rows(I).Item("orgrate")) Then orgrt = Val(dtTmp.Rows(I).Item("orgrate"))
            ' X holds the value that MR_GetSaleRate returns. Statuses F, B, E and P below replace
            ' it; any other status keeps it.
            X = MR_GetSaleRate(orgrt, txcNum(dtTmp.Rows(I).Item("rate")), dtTaxdtl)
            If dtTmp.Rows(I).Item("status").ToString = "F" Or dtTmp.Rows(I).Item("status").ToString = "B" Or dtTmp.Rows(I).Item("status").ToString = "E" Then

                ' A scheme "a+b" charges only a/(a+b) of rate1. With scheme "10+2", rate1 60 and
                ' quantity 12: (10*60/12)*12 = 600, and X = 600/12 = 50. An empty scheme, or one
                ' with no plus sign, uses rate1 as is.
                chkstr = dtTmp.Rows(I).Item("scheme").ToString
                ' Val reads the leading number of each side of the plus sign. Mid with a length
                ' past the end of the string just returns the rest of it.
                If chkstr = "" Or InStr(chkstr, "+") = 0 Then
                    tmprate = dtTmp.Rows(I).Item("rate1") * dtTmp.Rows(I).Item("quantity")
                Else
                    pplus = InStr(chkstr, "+")
                    tsstr = Len(LTrim(RTrim(chkstr)))
                    Schdis = Val(Mid(chkstr, 1, pplus - 1))
                    schval = Val(Mid(chkstr, pplus + 1, tsstr))
                    tratesum = Schdis + schval
                    ' A scheme whose parts add up to zero, such as "0+0", gives a rate of 0 and
                    ' avoids dividing by zero.
                    If tratesum > 0 Then
                        tmprate = ((Schdis * dtTmp.Rows(I).Item("rate1")) / tratesum) * dtTmp.Rows(I).Item("quantity")
                    Else
                        tmprate = 0
                    End If
                End If
                ' With quantity 0 the division is skipped, and X keeps the MR_GetSaleRate value.
                If dtTmp.Rows(I).Item("quantity") <> 0 Then X = tmprate / dtTmp.Rows(I).Item("quantity")
            Else
                If (dtTmp.Rows(I).Item("status").ToString = "P") Then
                    ' For status P the rate is the difference; for example rate2 80 and rate1 60
                    ' give X = 20, the same value the debit query returns as rate.
                    X = dtTmp.Rows(I).Item("rate2") - dtTmp.Rows(I).Item("rate1")
                End If
            End If

            Dim TaxCol As String
            TaxCol = ""

            Dim ThisDiscount As Double
            ' discountrs and DisForNet are 0 in every query, so ThisDiscount is 0 for every row.
            ThisDiscount = dtTmp.Rows(I).Item("discountrs") + dtTmp.Rows(I).Item("DisForNet")
            Dim ThisTaxAmt1 As Double
            ' TaxCol starts empty and is read after this call, so the component block below
            ' depends on this call filling it. X is the adjusted rate, not the queried rate.
            ThisTaxAmt1 = dorlelioCalTaxAmt(asCon, dtTmp.Rows(I).Item("taxper"), dtTmp.Rows(I).Item("quantity"), X, dtTmp.Rows(I).Item("mrp"), dtTmp.Rows(I).Item("freequantity"), dtTmp.Rows(I).Item("discountper"), 0, 0, 0, ThisDiscount, TaxCol, dtTaxPlan, dtTaxStructure, "DORLELIO", 0, Nothing)


            Dim StTaxAmt1 As Double
            StTaxAmt1 = 0
            Dim TaxPercentage As Double
            TaxPercentage = 0

            ' Resets columns 27 to 52 by their data type: a space for String columns and 0 for the
            ' rest. A tax head that does not occur for a row then shows blank or zero instead of
            ' DBNull.
            For m As Integer = 27 To 52
                Dim Str As String
                Str = dtMain.Columns(m).DataType.ToString
                If Str = "System.String" Then
                    dr(m) = " "
                Else
                    dr(m) = 0
                End If
            Next

            ' TaxCol holds one entry per tax component, separated by "|DORLELIO|", with ";"
            ' fields. A(0) is the percent, A(1) the tax amount, A(2) a value shown to two
            ' decimals, A(3) the account code used for the party lookup, A(4) the name and A(5)
            ' the head type. Head 1 fills columns 29-34, head 2 fills 35-40, head 0 fills 41-46,
            ' and heads 3 or 4 (reverse charge) fill 47-52.
            If TaxCol <> "" Then
                Dim Arrtax() As String
                Arrtax = Split(TaxCol, "|DORLELIO|")
                Dim PName As String
                For k As Integer = 0 To Arrtax.Length - 1
                    ' An entry with fewer than six ";" fields makes an index error, which ends the
                    ' whole preparation through the handler.
                    Dim A() As String = Split(Arrtax(k), ";")
                    PName = ""
                    PName = asFilterParty(dtParty, Val(A(3)))
                    ' Only non-reverse-charge components count toward column 27. For example,
                    ' heads 1 and 2 at 9 each plus a head-3 component of 5 give 18.
                    If Not Val(A(5)) = 4 And Not Val(A(5)) = 3 Then
                        StTaxAmt1 = StTaxAmt1 + Val(A(1))
                    End If

                    ' Keeps the first non-zero percent, so a leading component with 0 percent does
                    ' not block a later one.
                    If TaxPercentage = 0 Then TaxPercentage = Val(A(0))

                    ' The empty-text check is needed because Val of an empty head is also 0. An
                    ' entry with an empty head writes no columns but still adds its amount to
                    ' StTaxAmt1.
                    If Not A(5) = "" And Val(A(5)) = 0 Then

                        ' If two components share a head, the later one overwrites these columns.
                        dr(41) = A(4)
                        dr(42) = Val(A(3))
                        dr(43) = PName
                        dr(44) = Val(A(1))
                        dr(45) = Val(A(0))
                        dr(46) = Format(Val(A(2)), "#######0.00")


                    Else
                        If Val(A(5)) = 1 Then

                            dr(29) = A(4)
                            dr(30) = Val(A(3))
                            dr(31) = PName
                            dr(32) = Val(A(1))
                            dr(33) = Val(A(0))
                            dr(34) = Format(Val(A(2)), "#######0.00")
                        Else
                            If Val(A(5)) = 2 Then
                                dr(35) = A(4)
                                dr(36) = Val(A(3))
                                dr(37) = PName
                                dr(38) = Val(A(1))
                                dr(39) = Val(A(0))
                                dr(40) = Format(Val(A(2)), "#######0.00")
                            Else
                                If Val(A(5)) = 4 Or Val(A(5)) = 3 Then

                                    'RCM
                                    dr(47) = A(4)
                                    dr(48) = Val(A(3))
                                    dr(49) = PName
                                    dr(50) = Val(A(1))
                                    dr(51) = Val(A(0))
                                    ' Unlike the other ranges, column 52 adds up across every
                                    ' head-3 and head-4 component, while columns 47 to 51 keep the
                                    ' last one. For example, 2.50 and then 1.25 give "3.75".
                                    dr(52) = Format(Val(dr(52)) + Val(A(2)), "#######0.00")
                                End If
                            End If
                        End If

                    End If


                Next
            End If

            ' Stored after the loop so that it holds the sum over all non-reverse-charge
            ' components.
            dr(27) = StTaxAmt1
            dr(28) = TaxPercentage

            ' Only debit notes return real return-invoice values; the other sources give an empty
            ' string and null.
            dr(53) = dtTmp.Rows(I).Item("RetInvno") : dr(54) = dtTmp.Rows(I).Item("RetInvdate")
            dr(55) = dtTmp.Rows(I).Item("PartyCode") : dr(56) = dtTmp.Rows(I).Item("PartyName")
            dr(57) = dtTmp.Rows(I).Item("bstno")

            dr(58) = dtTmp.Rows(I).Item("OrderNo")
            dr(59) = dtTmp.Rows(I).Item("OrderDate")

            tx = ""
            If Not IsDBNull(dtTmp.Rows(I).Item("StateCode")) Then tx = dtTmp.Rows(I).Item("StateCode")
            ' StateType is 0 in every query, so column 60 always comes from the company check: 2
            ' when the party's state code differs from the state code in row 0 of dtCompany, and 1
            ' when they match. A null party state code is compared as tx left empty.
            If IsDBNull(dtTmp.Rows(I).Item("StateType")) Then

                If dtCompany.Rows(0).Item("Statecode") <> tx Then
                    dr(60) = 2
                Else
                    dr(60) = 1
                End If
            Else
                If dtTmp.Rows(I).Item("StateType") = 0 Then
                    If dtCompany.Rows(0).Item("Statecode") <> tx Then
                        dr(60) = 2
                    Else
                        dr(60) = 1
                    End If
                Else
                    dr(60) = dtTmp.Rows(I).Item("StateType")
                End If

            End If

            dr(61) = dtTmp.Rows(I).Item("Rate")
            dr(62) = dtTmp.Rows(I).Item("MRP")

            dr(63) = dtTmp.Rows(I).Item("NetRate")
            dr(64) = dtTmp.Rows(I).Item("NetAmount")
            dr(65) = dtTmp.Rows(I).Item("partytaxnature")
            dr(66) = dtTmp.Rows(I).Item("pancardno")

            dr(67) = dtTmp.Rows(I).Item("Aadhaarno")
            dr(68) = findstr(dtTmp.Rows(I).Item("unitname").ToString)
            dr(69) = dtTmp.Rows(I).Item("UIDNO").ToString
            dr(70) = dtTmp.Rows(I).Item("SeriesName").ToString
            ' A blank or null ITC is stored as 0.
            If dtTmp.Rows(I).Item("ITC").ToString = "" Then
                dr(71) = 0
            Else
                dr(71) = dtTmp.Rows(I).Item("ITC")
            End If

        Next
        ' Stops here so a successful run does not fall into the error handler.
        Exit Sub
DataFailed:
        ' Shows the error and returns normally. The caller is not told about the failure, and
        ' dtMain keeps the rows added so far.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Module
