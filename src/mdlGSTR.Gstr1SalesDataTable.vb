' Fills the caller's dtMain with one row per document line dated between FromDate and ToDate,
' drawn from sales, reverse-charge purchases, credit notes, reverse-charge vouchers and
' reverse-charge journals. It builds one SQL SELECT per source, each with the same column list,
' and picks or unions them by TP. Each fetched line gets a net rate and a tax split from
' pmsCalTaxAmt, which is spread into fixed column positions of dtMain. dtCompany is set here and
' its first row's state code is used for filtering and for the state-type flag. dtParty, dtTaxPlan
' and dtTaxStructure are read but not set here, and dtMain must already have every column index
' written below, up to 67.
Imports System.Data.OleDb

Partial Module mdlGSTR
    ''' <summary>
    ''' lesscrdr picks the credit-note query: 0 or 2 take every note in the range, 1 applies the
    ''' registration and value filter, and any other value leaves strsqlC empty.
    ''' </summary>
    Private Sub asPrepairDataTableWithqueryGSTR1(ByVal dtMain As DataTable, ByVal TP As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal lesscrdr As Integer = 0)
        ' A failing statement ends the preparation with its message; the rows added before it
        ' stay in dtMain.
        On Error GoTo DataFailed
        ' These are late-bound Objects reused for different kinds of values, and dt holds SQL text
        ' at more than one point.
        Dim dt, rsSale, uregval, strsqlV, ds, fltAmount, k1, k2, fltSchm1, fltSchm2, fltTtl As Object
        Dim rsDetail As New DataTable
        Dim strSubReport As String = ""
        Dim strsql As String = ""
        Dim strsqlS As String = ""
        Dim strsqlP As String = ""
        Dim strsqlC As String = ""
        Dim NetRate As Double = 0
        Dim rsrgst As New DataTable
        ' The unregistered-invoice threshold defaults to 250000. A parameter2 row overrides it
        ' only when its value is positive, so a zero or missing value keeps the default.
        uregval = 250000
        ' The value is matched on an upper-cased field name, so the stored name may be in any
        ' letter case.
        dt = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        rsrgst = pmsFillTable(dt, asCon)
        If rsrgst.Rows.Count > 0 Then
            If Val(rsrgst.Rows(0)("ugross")) > 0 Then
                uregval = rsrgst.Rows(0)("ugross")
                rsrgst.Dispose()
            Else
                uregval = 250000
            End If
        Else
            uregval = 250000
        End If
        ' dtCompany is reloaded on every call and its first row is read below, so the Company
        ' table must hold at least one row.
        dtCompany = pmsFillTable("select * from Company", asCon)

        ' Every source SELECT lists the same columns in the same order, because TP = "ALL" joins
        ' them with UNION ALL. Adding or moving a column means changing all five. Dates are
        ' written as #MM/dd/yyyy# literals, and the escaped slashes stay literal whatever the
        ' culture.
        strsqlS = "SELECT product.ITC AS ITC, CSNO as no1,  1 as tp, 'SALE' AS DocType,sale.INVMODE, sale.invno, sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
            " StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " &
                " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity, " &
                " saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax, " &
                " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate, " &
                " Saledetail.MRP, SaleDetail.NetRate,SaleDetail.NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
                " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " &
                " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno)" &
                " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

        '* reverse charge purchase
        strsqlP = " SELECT product.ITC AS ITC, autoinc as no1, 1 as tp, " &
            " 'PURREVERCE' AS DocType,Purchase.INVMODE, Purchase.invno, Purchase.invdate, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
            " StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode, " &
            " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purrevchargedetail.batchno, purrevchargedetail.quantity as quantity, " &
            " purrevchargedetail.freequantity as freequantity, 0 as repqty, purrevchargedetail.taxplan as taxper, purrevchargedetail.taxamt as tax, " &
            " '' as orderno, Null as orderdate, purrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, purrevchargedetail.purchaserate as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, purrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate, " &
            " purrevchargedetail.MRP, 0 as NetRate,0 as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
            " FROM (((((purchase LEFT JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) LEFT JOIN product ON purrevchargedetail.pno1 = product.pno1) " &
            " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno)" &
            " where purchase.ReverseChargeBasis=1 and  purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

        '* credit / debit notes
        If (lesscrdr = 2 Or lesscrdr = 0) Then
            ' For lesscrdr 0 or 2, NetAmount is computed as quantity*rate1 - discount + taxamount.
            ' For example, 10 * 20 - 15 + 9 = 194.
            strsqlC = " SELECT product.ITC AS ITC, CSNO as no1, 1 as tp, 'CREDIT' AS DocType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " &
                " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " &
                " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax, " &
                " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate, " &
                " creditdetail.MRP, 0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
                " FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
                " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno)" &
                " where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "
        ElseIf (lesscrdr = 1) Then
            ' For lesscrdr 1, each note is joined to its sale through RetInvno. A prefix of
            ' "SALE-" or "TOUT-" is stripped with Mid from the sixth character, so "SALE-123"
            ' matches invno "123". Otherwise the whole text must equal invno.
            strsqlC = " SELECT product.ITC AS ITC, credit.CSNO as no1, 1 as tp, 'CREDIT' AS DocType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " &
                " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " &
                " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax, " &
                " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate, " &
                " creditdetail.MRP, 0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
                " FROM ((((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
                " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) " &
                " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))" &
                " where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtCompany.Rows(0)("STATECODE").ToString, "'", "''") & "',sale.gross >" & uregval & ",party.bstno <> '') and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

        End If

        ' Voucher lines use inner joins, so a line with no matching ProductServe item is left out.
        ' Only categories 0 or 1, voucherstate 2 and reverse-charge vouchers are kept, and party
        ' columns come back as empty constants.
        strsqlV = "SELECT ProductServe.ITC AS ITC, voucher.CSNO as no1, 1 AS tp,'PURREVERCE' AS DocType,'' as INVMODE, voucher.mno as invno, voucher.mdate as invdate, 0 as PartyCode, '' as PartyName, '' as bstno, '' as STATECODE, '' as StateName, " &
            "ReverseChargeBasisAmount as gross, ITEMNO as ProductCode,ITEMNAME as ProductName, voucherrevchargedetail.PRODPACK as HSNCode, 0 as producttype,voucherrevchargedetail.gstProdCategory, '' as batchno, voucherrevchargedetail.quantity,voucherrevchargedetail.freequantity , " &
                      "0 as repqty, voucherrevchargedetail.taxplan as taxper, voucherrevchargedetail.taxamt as tax, " &
                      "'' as orderno, Null as orderdate, voucherrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, voucherrevchargedetail.purchaserate as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, voucherrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate," &
                      "voucherrevchargedetail.MRP, 0 as NetRate,0 as NetAmount,Null as partytaxnature,'' as pancardno,'' as Aadhaarno,'' as unitname " &
                      "FROM (voucher INNER JOIN voucherrevchargedetail ON voucher.mno = voucherrevchargedetail.sno) INNER JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.ITEMNO " &
                      "WHERE (((ProductServe.gstProdCategory) In (0,1))) and voucherstate=2 and voucher.ReverseChargeBasis=1  and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

        ' The journal query uses the same filters and shape as the voucher query, but reads
        ' Mjournal and its reverse-charge detail table.
        strSubReport = "SELECT ProductServe.ITC AS ITC, AutoInc as no1, 1 AS tp,'PURREVERCE' AS DocType,'' as INVMODE, Mjournal.mno as invno, Mjournal.mdate as invdate, 0 as PartyCode, '' as PartyName, '' as bstno, '' as STATECODE, '' as StateName, " &
            "ReverseChargeBasisAmount as gross, ITEMNO as ProductCode,ITEMNAME as ProductName, mjournalrevchargedetail.PRODPACK as HSNCode, 0 as producttype,ProductServe.gstProdCategory, '' as batchno, mjournalrevchargedetail.quantity,mjournalrevchargedetail.freequantity , " &
                      "0 as repqty, mjournalrevchargedetail.taxplan as taxper, mjournalrevchargedetail.taxamt as tax, " &
                      "'' as orderno, Null as orderdate, mjournalrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, mjournalrevchargedetail.purchaserate as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, mjournalrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate," &
                      "mjournalrevchargedetail.MRP, 0 as NetRate,0 as NetAmount,Null as partytaxnature,'' as pancardno,'' as Aadhaarno,'' as unitname " &
                      "FROM (Mjournal INNER JOIN mjournalrevchargedetail ON Mjournal.mno = mjournalrevchargedetail.sno) INNER JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.ITEMNO " &
                      "WHERE (((ProductServe.gstProdCategory) In (0,1))) and voucherstate=2 and Mjournal.ReverseChargeBasis=1 and Mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

        ' Only "ALL", "INVOICES", "DEBITCREDIT" and "RTI" build a query, and any other TP leaves
        ' strsql empty. Under "ALL", tp is the constant 1 in every part, so the order is
        ' effectively by invdate and then no1.
        If TP = "ALL" Then
            strsql = strsqlS & " UNION ALL " & vbCrLf & strsqlP & " UNION ALL " & strsqlC & " UNION ALL " & strsqlV & " union all " & strSubReport & " order by tp,invdate,no1"
        ElseIf TP = "INVOICES" Then
            ' Single-source queries sort by their own table's columns, which is possible because
            ' no union is involved.
            strsql = strsqlS & "  order by invdate,CSNO"
        ElseIf TP = "DEBITCREDIT" Then
            strsql = strsqlC & "  order by credit.creditdate,credit.CSNO"
        ElseIf TP = "RTI" Then
            strsql = strsqlP & "  order by invdate,autoinc"
        End If

        Dim dtb As New DataTable
        dtb = pmsFillTable(strsql, asCon)
        ' Each fetched line adds exactly one row to dtMain, so the output row count equals dtb's
        ' row count.
        For I As Integer = 0 To dtb.Rows.Count - 1 Step 1

            ' The row is added before its fields are set, so an error partway through leaves it in
            ' dtMain partly filled.
            Dim rowa As DataRow = dtMain.NewRow
            dtMain.Rows.Add(rowa)
            rowa(0) = dtb.Rows(I)("DocType") 'doctype
            ' Columns 1 and 2 are written as constants for every row, whatever the source.
            rowa(1) = 1 'tp
            rowa(2) = 2                                 'csno
            rowa(3) = dtb.Rows(I)("InvMode")
            rowa(4) = dtb.Rows(I)("InvNo")  'invno
            rowa(5) = dtb.Rows(I)("InvDate") 'invdate
            rowa(6) = dtb.Rows(I)("PartyCode")  'pcode
            rowa(7) = dtb.Rows(I)("PartyName") 'pname
            rowa(8) = dtb.Rows(I)("bstno").ToString  'bstno
            ' A non-empty bstno marks the row B2B and an empty or null one B2C, since ToString
            ' turns DBNull into "".
            If dtb.Rows(I)("bstno").ToString <> "" Then         'invtype
                rowa(9) = "B2B"
            Else
                rowa(9) = "B2C"
            End If
            rowa(10) = dtb.Rows(I)("StateCode")
            rowa(11) = dtb.Rows(I)("StateName")
            rowa(12) = dtb.Rows(I)("Gross")
            rowa(13) = dtb.Rows(I)("ProductCode") 'pno1
            rowa(14) = dtb.Rows(I)("ProductName").ToString  'pname
            rowa(15) = dtb.Rows(I)("HSNCode").ToString
            rowa(16) = dtb.Rows(I)("ProductType")
            rowa(17) = dtb.Rows(I)("gstProdCategory")
            ' A null category is treated as category 1 with label "GST". Categories outside 1 to 4
            ' leave column 18 without a label.
            If IsDBNull(dtb.Rows(I)("gstProdCategory")) Then
                rowa(18) = "GST"
                rowa(17) = 1
            Else
                If dtb.Rows(I)("gstProdCategory") = 1 Then
                    rowa(18) = "GST"
                ElseIf dtb.Rows(I)("gstProdCategory") = 2 Then
                    rowa(18) = "NIL RATED"
                ElseIf dtb.Rows(I)("gstProdCategory") = 3 Then
                    rowa(18) = "EXEMPTED"
                ElseIf dtb.Rows(I)("gstProdCategory") = 4 Then
                    rowa(18) = "NONE GST"
                End If
            End If
            rowa(19) = dtb.Rows(I)("BatchNo")             'batchno
            rowa(20) = dtb.Rows(I)("Quantity")                    'quantity
            rowa(21) = dtb.Rows(I)("FreeQuantity")    'freequantity
            rowa(22) = dtb.Rows(I)("repqty")                 'repqty
            rowa(23) = dtb.Rows(I)("TaxPer")                'taxper

            ' The tax plan rows for the trimmed taxper name, joined to their account party and
            ' ordered by orderby, are fetched once per line and passed to the rate calculation.
            dt = "select taxplan.* , party.* from  (taxplan left join party on party.pcode=taxplan.account) where taxname ='" & Replace(LTrim(RTrim(dtb.Rows(I)("taxper").ToString)), "'", "''") & "' order by orderby"
            rsDetail = pmsFillTable(dt, asCon)
            ' rsSale is reset for every line, so a null orgrate gives 0 rather than the previous
            ' line's value.
            rsSale = 0
            If Not IsDBNull(dtb.Rows(I)("orgrate")) Then
                rsSale = Val(dtb.Rows(I)("orgrate"))
            End If

            ' The net rate from MR_GetSaleRate is the default, and the status branches below can
            ' replace it for credit-note lines only.
            NetRate = MR_GetSaleRate(rsSale, txcNum(dtb.Rows(I)("rate")), rsDetail)        'rate

            ' Only credit notes carry status and scheme, because the other sources select '' for
            ' both, so this branch never runs for them.
            If dtb.Rows(I)("status").ToString = "F" Or dtb.Rows(I)("status").ToString = "B" Or dtb.Rows(I)("status").ToString = "E" Then
                ds = dtb.Rows(I)("scheme").ToString
                ' With no scheme, or one with no plus sign, the amount is rate1 * quantity,
                ' which makes NetRate equal to rate1.
                If ds = "" Or InStr(ds, "+") = 0 Then
                    fltAmount = dtb.Rows(I)("rate1") * dtb.Rows(I)("quantity")
                Else
                    ' For a scheme "10+2" with rate1 60, fltTtl is 12 and the amount is 10 * 60 /
                    ' 12 * quantity. That gives a NetRate of 50. A total of zero gives an amount
                    ' of 0.
                    k1 = InStr(ds, "+")
                    k2 = Len(LTrim(RTrim(ds)))
                    fltSchm1 = Val(Mid(ds, 1, k1 - 1))
                    ' k2 is the whole trimmed length, so Mid takes everything after the plus sign.
                    fltSchm2 = Val(Mid(ds, k1 + 1, k2))
                    fltTtl = fltSchm1 + fltSchm2
                    fltAmount = 0
                    If fltTtl > 0 Then
                        fltAmount = fltSchm1 * dtb.Rows(I)("rate1") / fltTtl * dtb.Rows(I)("quantity")
                    End If
                End If
                ' With zero quantity, NetRate keeps the value from MR_GetSaleRate, which avoids a
                ' division by zero.
                If dtb.Rows(I)("quantity") <> 0 Then
                    NetRate = fltAmount / dtb.Rows(I)("quantity")
                End If
            ElseIf dtb.Rows(I)("status").ToString = "P" Then
                ' Status "P" sets NetRate to rate2 minus rate1.
                NetRate = dtb.Rows(I)("rate2") - dtb.Rows(I)("rate1")
            End If

            Dim asBillType As String = ""
            Dim xdiscountrs As Double = 0
            ' Both amounts are added and passed together as one rupee discount. For sources other
            ' than sales, both are selected as 0.
            xdiscountrs = txcNum(dtb.Rows(I)("discountrs")) + txcNum(dtb.Rows(I)("DisForNet"))
            ' asBillType starts empty, and the split code below runs only if it is non-empty after
            ' this call. The returned amount is not used in this method.
            Dim xDisamount As Double = pmsCalTaxAmt(asCon, dtb.Rows(I)("taxper"), dtb.Rows(I)("quantity"),
                                      NetRate, dtb.Rows(I)("mrp"), dtb.Rows(I)("freequantity"),
                                      dtb.Rows(I)("discountper"), 0,
                                      0, 0, xdiscountrs, asBillType, dtTaxPlan, dtTaxStructure, "PMS", 0, Nothing)
            Dim asItemDiscount As Double = 0
            Dim asReference As Double = 0
            Dim Tno As String

            ' Columns 27 to 50 are reset to " " or 0 by type, so tax slots missing from asBillType
            ' still get a value. The cess total in column 50 also starts from 0.
            For colum As Integer = 27 To 50 Step 1
                Dim y As String = dtMain.Columns(colum).DataType.ToString()
                If y = "System.String" Then
                    rowa(colum) = " "
                Else
                    rowa(colum) = 0
                End If
            Next
            If asBillType <> "" Then
                Dim dt1 As String()
                ' asBillType holds entries separated by "|PMS|", each with at least six
                ' ";"-separated fields. Field 5 selects the slot, field 3 is an account code
                ' looked up in dtParty, and field 2 is written with two decimals.
                dt1 = Split(asBillType, "|PMS|")
                For k As Integer = 0 To dt1.Length - 1 Step 1
                    Dim dtt As String()
                    dtt = Split(dt1(k), ";")
                    Dim asAccountName As String = ""
                    asAccountName = asFilterParty(dtParty, CLng(Val(dtt(3))))
                    ' Field 1 is summed into column 25 for every entry except types 3 and 4.
                    If Val(dtt(5)) <> 4 And Val(dtt(5)) <> 3 Then
                        asItemDiscount = asItemDiscount + Val(dtt(1))
                    End If
                    ' Only the first non-zero field 0 is kept for column 26. If every entry has 0
                    ' there, column 26 is "0.00".
                    If asReference = 0 Then
                        asReference = Val(dtt(0))
                    End If

                    ' The non-empty test is needed because Val("") is 0. Without it, an entry with
                    ' no type would land in slot 39–44.
                    If dtt(5) <> "" And Val(dtt(5)) = 0 Then
                        rowa(39) = dtt(4)
                        rowa(40) = Val(dtt(3))
                        rowa(41) = asAccountName
                        rowa(42) = Val(dtt(1))
                        rowa(43) = Val(dtt(0))
                        rowa(44) = Format(Val(dtt(2)), "#######0.00")
                    ElseIf Val(dtt(5)) = 1 Then                              'cgst
                        rowa(27) = dtt(4)
                        rowa(28) = Val(dtt(3))
                        rowa(29) = asAccountName
                        rowa(30) = Val(dtt(1))
                        rowa(31) = Val(dtt(0))
                        rowa(32) = Format(Val(dtt(2)), "#######0.00")
                    ElseIf Val(dtt(5)) = 2 Then                            'sgst
                        rowa(33) = dtt(4)
                        rowa(34) = Val(dtt(3))
                        rowa(35) = asAccountName
                        rowa(36) = Val(dtt(1))
                        rowa(37) = Val(dtt(0))
                        rowa(38) = Format(Val(dtt(2)), "#######0.00")
                    ElseIf Val(dtt(5)) = 4 Or Val(dtt(5)) = 3 Then                            'cess
                        rowa(45) = dtt(4)
                        rowa(46) = Val(dtt(3))
                        rowa(47) = asAccountName
                        rowa(48) = Val(dtt(1))
                        rowa(49) = Val(dtt(0))
                        rowa(50) = Format(Val(rowa(50)) + Val(dtt(2)), "#######0.00")
                    End If
                Next

            End If
            rowa(25) = asItemDiscount
            rowa(26) = Format(asReference, "#######0.00")

            ' Columns 53 to 55 repeat the party code, name and bstno already written to columns 6
            ' to 8, and here bstno is not converted to a string.
            rowa(51) = dtb.Rows(I)("RetInvno")
            rowa(52) = dtb.Rows(I)("RetInvdate")
            rowa(53) = dtb.Rows(I)("PartyCode") 'pcode
            rowa(54) = dtb.Rows(I)("PartyName") 'pname
            rowa(55) = dtb.Rows(I)("bstno")
            rowa(56) = dtb.Rows(I)("OrderNo")
            rowa(57) = dtb.Rows(I)("OrderDate")

            ' Tno is "" for a null state code, so a line without one counts as a different state
            ' unless the company's own code is empty.
            Tno = ""
            If Not IsDBNull(dtb.Rows(I)("StateCode")) Then
                Tno = dtb.Rows(I)("StateCode")
            End If
            ' A null or zero StateType is derived: a state code different from the company's gives
            ' 2 and an equal one gives 1. Only sales select a real invtype, so every other source
            ' is always derived.
            If IsDBNull(dtb.Rows(I)("StateType")) Then
                If dtCompany.Rows(0)("Statecode") <> Tno Then
                    rowa(58) = 2
                Else
                    rowa(58) = 1
                End If
            Else
                If dtb.Rows(I)("StateType") = 0 Then
                    If dtCompany.Rows(0)("Statecode") <> Tno Then
                        rowa(58) = 2
                    Else
                        rowa(58) = 1
                    End If
                Else
                    rowa(58) = dtb.Rows(I)("StateType")
                End If
            End If
            rowa(59) = dtb.Rows(I)("Rate")
            rowa(60) = dtb.Rows(I)("MRP")
            rowa(61) = dtb.Rows(I)("NetRate")
            rowa(62) = dtb.Rows(I)("NetAmount")
            rowa(63) = dtb.Rows(I)("partytaxnature")
            rowa(64) = dtb.Rows(I)("pancardno")
            rowa(65) = dtb.Rows(I)("Aadhaarno")
            ' The unit name goes through findstr as text, so a null unit becomes "" first.
            rowa(66) = findstr(dtb.Rows(I)("unitname").ToString)

            ' A null or empty ITC is stored as 0.
            If dtb.Rows(I)("ITC").ToString = "" Then
                rowa(67) = 0
            Else
                rowa(67) = dtb.Rows(I)("ITC")
            End If
        Next
        ' Exit Sub keeps a successful run from falling into the error handler.
        Exit Sub
DataFailed:
        ' The error is only shown in a message box and not passed on, so the caller cannot tell a
        ' failed run from a complete one.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
