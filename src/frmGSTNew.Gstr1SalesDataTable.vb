' Builds the GSTR-1 working table by appending rows to dtMain for sales, reverse-charge purchases,
' credit notes, and reverse-charge vouchers and journals in a date range. It first reads an
' invoice-value limit and the company row, then builds one SQL query per source with identically
' aliased columns and runs the one or ones chosen by TP. Each detail line that has a tax plan name
' becomes one dtMain row, filled by column position. pmsCalTaxAmt supplies a delimited tax
' breakdown that is spread over four column groups. The method relies on the form-level tables
' dtCompany (assigned here), dtParty, dtTaxPlan and dtTaxStructure, and on dtMain having at least
' 68 columns in the expected order.
Imports System.Data.OleDb
Imports System.IO.Compression
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Newtonsoft.Json
Imports brimeRa.clsGSTCommon
Imports brimeRa.mdlGSTFunctions
Imports brimeRa.mdlGSTR

Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' TP chooses the row sources: "ALL" unions every query, while "INVOICES", "DEBITCREDIT" and
    ''' "RTI" run only the sale, credit-note or reverse-charge purchase query. lesscrdr chooses
    ''' which credit-note query is built: 0 or 2 takes every credit note in the period, and 1 takes
    ''' the filtered form. Rows are appended to dtMain, and existing rows are left alone.
    ''' </summary>
    Private Sub asPrepairDataTableWithqueryGSTR1(ByVal dtMain As DataTable, ByVal TP As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional lesscrdr As Integer = 0)
        ' A failing statement ends the build with its message and closes the progress bar; the
        ' rows added before it stay in dtMain.
        On Error GoTo DataFailed
        ' These variables are late-bound Objects used only by the free-scheme rate calculation in
        ' the loop.
        Dim asGrossLimit, asP As Object
        Dim asPlusSet, AsMinisSet, asAsli, asWrong, asFinalSign, asQty, asTouch, asorgrate As Object
        Dim asStr As String = ""

        Dim sqlstrexp As String = ""
        Dim sqlstr As String = ""
        Dim sqlstr2 As String = ""
        Dim sqlstr3 As String = ""
        Dim sqlstr4 As String = ""
        Dim dtGross As New DataTable

        ' The limit defaults to 250000 when parameter2 has no GSTUNREGINVOICEVALUE row or its
        ' value is not positive. For example, FieldValue1 "0" gives Val 0 and keeps 250000, while
        ' "500000" replaces it.
        asGrossLimit = 250000
        asP = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtGross = pmsFillTable(asP, asCon)
        If dtGross.Rows.Count > 0 Then
            If Val(dtGross.Rows(0)("ugross")) > 0 Then
                asGrossLimit = dtGross.Rows(0)("ugross")
                dtGross.Dispose()
            Else
                asGrossLimit = 250000
            End If
        Else
            asGrossLimit = 250000
        End If

        ' dtCompany is a form-level table, and row 0 must exist. Its STATECODE is used in the
        ' filtered credit-note query and when deriving column 58 for every row.
        dtCompany = pmsFillTable("select * from Company", asCon)

        ' Sale query with one row per sale detail line. Dates are written as #MM/dd/yyyy#
        ' literals, and the escaped slash keeps the format from using the culture's date
        ' separator. Because the join is a LEFT JOIN, a sale without details still returns a row
        ' with a null taxper, and the loop skips that row.
        sqlstr = "SELECT product.ITC AS ITC, CSNO as no1,  1 as tp, 'SALE' AS DocType,sale.INVMODE, sale.invno, sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
             " StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " &
             " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity, " &
             " saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax, " &
             " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate, " &
             " Saledetail.MRP, SaleDetail.NetRate,SaleDetail.NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
             " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
             " LEFT JOIN product ON saledetail.pno1 = product.pno1) " &
             " LEFT JOIN party ON sale.pcode = party.pcode)" &
             " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno)" &
             " where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

        ' Reverse-charge purchase lines, filtered on purchase.sdate, with gross taken from
        ' ReverseChargeBasisAmount. Every query here must return the same columns in the same
        ' order with matching aliases, because UNION ALL pairs them by position.
        Dim sqlstr1 As String = " SELECT product.ITC AS ITC, autoinc as no1, 1 as tp, " &
             " 'PURREVERCE' AS DocType,Purchase.INVMODE, Purchase.invno, Purchase.invdate, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
             " StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode, " &
             " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purrevchargedetail.batchno, purrevchargedetail.quantity as quantity, " &
             " purrevchargedetail.freequantity as freequantity, 0 as repqty, purrevchargedetail.taxplan as taxper, purrevchargedetail.taxamt as tax, " &
             " '' as orderno, Null as orderdate, purrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, purrevchargedetail.purchaserate as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, purrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate, " &
             " purrevchargedetail.MRP, 0 as NetRate,0 as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
             " FROM (((((purchase LEFT JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno)" &
             " LEFT JOIN product ON purrevchargedetail.pno1 = product.pno1) " &
             " LEFT JOIN party ON purchase.pcode = party.pcode)" &
             " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno)" &
             " where purchase.ReverseChargeBasis=1 and  purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

        ' With lesscrdr 1, the credit-note query also joins sale through RetInvno. A 5-character
        ' "SALE-" or "TOUT-" prefix is stripped first, so "SALE-123" matches sale invno "123"; a
        ' bare RetInvno matches directly. It keeps a line from an out-of-state party with an empty
        ' bstno only when the linked sale's gross exceeds asGrossLimit. Otherwise it requires a
        ' non-empty bstno.
        If lesscrdr = 2 Or lesscrdr = 0 Then
            ' NetAmount is computed in SQL as quantity*rate1 - discount + taxamount. For example,
            ' 10 × 50 − 20 + 24 gives 504. taxtype is read as the tax plan name.
            sqlstr2 = " SELECT product.ITC AS ITC, CSNO as no1, 1 as tp, 'CREDIT' AS DocType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
            " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " &
            " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " &
            " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax, " &
            " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate, " &
            " creditdetail.MRP, 0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
            " FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" &
            " LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
            " LEFT JOIN party ON credit.pcode = party.pcode)" &
            " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno)" &
            " where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

        ElseIf lesscrdr = 1 Then
            '14=Credit Note with Bill-to Sale in Q-1,3,4,5 For more than 2.5L Sale
            sqlstr2 = " SELECT product.ITC AS ITC, credit.CSNO as no1, 1 as tp, 'CREDIT' AS DocType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                 " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " &
                 " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " &
                 " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax, " &
                 " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate, " &
                 " creditdetail.MRP, 0 as NetRate,(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
                 " FROM ((((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" &
                 " LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
                 " LEFT JOIN party ON credit.pcode = party.pcode)" &
                 " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                 " LEFT JOIN UNIT ON product.unit=unit.unitno)  " &
                 " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))" &
                 " where iif((party.bstno IS NULL OR " &
                 " party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',sale.gross >" & asGrossLimit & ",party.bstno <> '') and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "
        End If

        ' Reverse-charge voucher lines. The inner joins keep only lines whose item exists in
        ' ProductServe with gstProdCategory 0 or 1 and whose voucherstate is 2. Party fields are
        ' blank constants, so these rows always become B2C in column 9.
        sqlstr4 = "SELECT ProductServe.ITC AS ITC, voucher.CSNO as no1, 1 AS tp,'PURREVERCE' AS DocType,'' as INVMODE, voucher.mno as invno, voucher.mdate as invdate, 0 as PartyCode, '' as PartyName, '' as bstno, '' as STATECODE, '' as StateName, ReverseChargeBasisAmount as gross, ITEMNO as ProductCode,ITEMNAME as ProductName, voucherrevchargedetail.PRODPACK as HSNCode, 0 as producttype,voucherrevchargedetail.gstProdCategory, '' as batchno, voucherrevchargedetail.quantity,voucherrevchargedetail.freequantity , 0 as repqty, voucherrevchargedetail.taxplan as taxper, voucherrevchargedetail.taxamt as tax, '' as orderno, Null as orderdate, voucherrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, voucherrevchargedetail.purchaserate as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, voucherrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,voucherrevchargedetail.MRP, 0 as NetRate,0 as NetAmount,Null as partytaxnature,'' as pancardno,'' as Aadhaarno,'' as unitname " &
                  "FROM (voucher INNER JOIN voucherrevchargedetail ON voucher.mno = voucherrevchargedetail.sno) INNER JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.ITEMNO " &
                  "WHERE (((ProductServe.gstProdCategory) In (0,1))) and voucherstate=2 and voucher.ReverseChargeBasis=1  and " &
                  "voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "


        ' Journal counterpart of the voucher query with the same filters. Here the category comes
        ' from ProductServe rather than from the detail table.
        sqlstr3 = "SELECT ProductServe.ITC AS ITC, AutoInc as no1, 1 AS tp,'PURREVERCE' AS DocType,'' as INVMODE, Mjournal.mno as invno, Mjournal.mdate as invdate, 0 as PartyCode, '' as PartyName, '' as bstno, '' as STATECODE, '' as StateName, ReverseChargeBasisAmount as gross, ITEMNO as ProductCode,ITEMNAME as ProductName, mjournalrevchargedetail.PRODPACK as HSNCode, 0 as producttype,ProductServe.gstProdCategory, '' as batchno, mjournalrevchargedetail.quantity,mjournalrevchargedetail.freequantity , 0 as repqty, mjournalrevchargedetail.taxplan as taxper, mjournalrevchargedetail.taxamt as tax, '' as orderno, Null as orderdate, mjournalrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, mjournalrevchargedetail.purchaserate as rate, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2, mjournalrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,mjournalrevchargedetail.MRP, 0 as NetRate,0 as NetAmount,Null as partytaxnature,'' as pancardno,'' as Aadhaarno,'' as unitname " &
                  "FROM (Mjournal INNER JOIN mjournalrevchargedetail ON Mjournal.mno = mjournalrevchargedetail.sno) INNER JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.ITEMNO " &
                  "WHERE (((ProductServe.gstProdCategory) In (0,1))) and voucherstate=2 and Mjournal.ReverseChargeBasis=1 and " &
                  "Mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

        ' In the union, tp is always 1, so the rows are effectively ordered by invdate and then
        ' no1. The single-query branches sort on their own source column names instead.
        If TP = "ALL" Then
            sqlstrexp = sqlstr & " UNION ALL " & vbCrLf & sqlstr1 & " UNION ALL " & sqlstr2 & " UNION ALL " & sqlstr4 & " union all " & sqlstr3 & " order by tp,invdate,no1"
        ElseIf TP = "INVOICES" Then
            sqlstrexp = sqlstr & "  order by invdate,CSNO"
        ElseIf TP = "DEBITCREDIT" Then
            sqlstrexp = sqlstr2 & "  order by credit.creditdate,credit.CSNO"
        ElseIf TP = "RTI" Then
            sqlstrexp = sqlstr1 & "  order by invdate,autoinc"
        End If

        Dim asdtmain As New DataTable
        asdtmain = pmsFillTable(sqlstrexp, asCon)
        ' Tax plans joined to the party named in their account. For each row, this table is
        ' narrowed by taxname and passed to MR_GetSaleRate.
        asP = "select taxplan.* , party.* from  (taxplan left join party on party.pcode=taxplan.account) order by orderby"

        Dim asTaxList As New DataTable
        asTaxList = pmsFillTable(asP, asCon)


        Dim asTaxPlanFilter As New DataTable
        Dim asTaxRate As Double = 0.0
        ' The progress bar opened here is closed both after the loop and in the error handler.
        JK_Modprogress.JK_ShowProgressbar("PMSWNET", "Please Wait..", Nothing, 0, 0, "", False)


        For i = 0 To asdtmain.Rows.Count - 1

            ' Lines with no tax plan name produce no dtMain row. This covers headers that have no
            ' detail line.
            If LTrim(RTrim(asdtmain.Rows(i)("taxper").ToString)) = "" Then
                Continue For
            End If

            Dim newrow As DataRow
            newrow = dtMain.NewRow
            ' The row is added before its fields are set, so a failure part-way leaves this row
            ' partly filled.
            dtMain.Rows.Add(newrow)

            newrow(0) = asdtmain.Rows(i)("DocType")
            newrow(1) = 1
            newrow(2) = 2
            newrow(3) = asdtmain.Rows(i)("InvMode")
            newrow(4) = asdtmain.Rows(i)("InvNo")
            newrow(5) = asdtmain.Rows(i)("InvDate")
            newrow(6) = asdtmain.Rows(i)("PartyCode")
            newrow(7) = asdtmain.Rows(i)("PartyName")
            newrow(8) = asdtmain.Rows(i)("bstno").ToString

            ' Any non-empty bstno classifies the row as B2B. Empty or null gives B2C.
            If asdtmain.Rows(i)("bstno").ToString <> "" Then
                newrow(9) = "B2B"
            Else
                newrow(9) = "B2C"
            End If
            newrow(10) = asdtmain.Rows(i)("StateCode")
            newrow(11) = asdtmain.Rows(i)("StateName")
            newrow(12) = asdtmain.Rows(i)("Gross")
            newrow(13) = asdtmain.Rows(i)("ProductCode")
            newrow(14) = asdtmain.Rows(i)("ProductName").ToString
            newrow(15) = asdtmain.Rows(i)("HSNCode").ToString
            newrow(16) = asdtmain.Rows(i)("ProductType")

            newrow(17) = asdtmain.Rows(i)("gstProdCategory")

            ' A null category is stored as 1 with the label "GST". Values outside 1–4, such as the
            ' 0 allowed by the voucher and journal queries, keep their number in column 17 and
            ' leave column 18 unset.
            If IsDBNull(asdtmain.Rows(i)("gstProdCategory")) Then
                newrow(18) = "GST"
                newrow(17) = 1
            Else
                If asdtmain.Rows(i)("gstProdCategory") = 1 Then
                    newrow(18) = "GST"
                ElseIf asdtmain.Rows(i)("gstProdCategory") = 2 Then
                    newrow(18) = "NIL RATED"
                ElseIf asdtmain.Rows(i)("gstProdCategory") = 3 Then
                    newrow(18) = "EXEMPTED"
                ElseIf asdtmain.Rows(i)("gstProdCategory") = 4 Then
                    newrow(18) = "NONE GST"
                End If
            End If
            newrow(19) = asdtmain.Rows(i)("BatchNo")
            newrow(20) = asdtmain.Rows(i)("Quantity")
            newrow(21) = asdtmain.Rows(i)("FreeQuantity")
            newrow(22) = asdtmain.Rows(i)("repqty")
            newrow(23) = asdtmain.Rows(i)("TaxPer")

            asStr = LTrim(RTrim(asdtmain.Rows(i)("taxper").ToString))

            Dim dv As New DataView(asTaxList)
            dv.RowFilter = "taxname = '" & asStr & "'"
            asTaxPlanFilter = dv.ToTable


            ' orgrate is only read from credit-note lines, because every other query selects a
            ' constant 0.
            asorgrate = 0
            If Not IsDBNull(asdtmain.Rows(i)("orgrate")) Then
                asorgrate = Val(asdtmain.Rows(i)("orgrate"))
            End If

            ' This base rate is kept unless the credit-note status below replaces it.
            asTaxRate = pmsMdlGSTReports.MR_GetSaleRate(asorgrate, asdtmain.Rows(i)("rate"), asTaxPlanFilter)

            ' For status F, B or E, a scheme "a+b" scales rate1 by a/(a+b). For example, scheme
            ' "10+2", rate1 60 and quantity 12 give asAsli 3, asFinalSign 10, asQty 2 and
            ' AsMinisSet 12. That makes asTouch = (10×60/12)×12 = 600 and a rate of 600/12 = 50. A
            ' scheme without "+" keeps rate1.
            If asdtmain.Rows(i)("status").ToString = "F" Or asdtmain.Rows(i)("status").ToString = "B" Or asdtmain.Rows(i)("status").ToString = "E" Then

                asPlusSet = asdtmain.Rows(i)("scheme").ToString
                If asPlusSet = "" OrElse InStr(asPlusSet, "+") = 0 Then
                    asTouch = asdtmain.Rows(i)("rate1") * asdtmain.Rows(i)("quantity")
                Else
                    asAsli = InStr(asPlusSet, "+")
                    asWrong = Len(LTrim(RTrim(asPlusSet)))
                    asFinalSign = Val(Mid(asPlusSet, 1, asAsli - 1))
                    asQty = Val(Mid(asPlusSet, asAsli + 1, asWrong))

                    AsMinisSet = asFinalSign + asQty
                    asTouch = 0

                    If AsMinisSet > 0 Then
                        asTouch = (((asFinalSign * asdtmain.Rows(i)("rate1")) / AsMinisSet) * asdtmain.Rows(i)("quantity"))
                    End If
                End If
                asTaxRate = asTouch / asdtmain.Rows(i)("quantity")

            ElseIf asdtmain.Rows(i)("status").ToString = "P" Then
                ' Status P uses the difference between the two rates, so rate2 55 and rate1 50
                ' give 5.
                asTaxRate = (asdtmain.Rows(i)("rate2") - asdtmain.Rows(i)("rate1"))
            End If

            Dim mMainStrip As String = ""
            Dim asEvoucherAmt As Double = 0
            ' The two rupee discounts are combined and passed as a single amount to the tax
            ' calculation.
            asEvoucherAmt = txcNum(asdtmain.Rows(i)("discountrs")) + txcNum(asdtmain.Rows(i)("DisForNet"))
            ' mMainStrip goes in empty and is read afterwards as the per-component tax breakdown
            ' for this line.
            Dim aTaxInclusive As Double = mdlCommon.pmsCalTaxAmt(asCon, CStr(asdtmain.Rows(i)("taxper")), asdtmain.Rows(i)("quantity"), asTaxRate, asdtmain.Rows(i)("mrp"), asdtmain.Rows(i)("freequantity"), asdtmain.Rows(i)("discountper"), 0, 0, 0, asEvoucherAmt, mMainStrip, dtTaxPlan, dtTaxStructure, "PMS", 0, Nothing)

            Dim mTaxable As Double = 0
            Dim mTaxRate As Double = 0
            Dim mGetpartyState As String

            ' Columns 27 to 50 are reset to a space or zero by data type, so groups with no
            ' matching component still hold values. Column 50 must start at 0 because it is
            ' accumulated below.
            For j = 27 To 50
                Dim datatype As String = dtMain.Columns(j).DataType.ToString()
                If datatype = "System.String" Then
                    newrow(j) = " "
                Else
                    newrow(j) = 0
                End If

            Next

            If mMainStrip <> "" Then
                ' Records are separated by "|PMS|" and fields by ";". Field 5 selects the column
                ' group: 0 goes to 39–44, 1 to 27–32, 2 to 33–38, and 3 or 4 to 45–50. Field 3 is
                ' the code looked up in dtParty. Each record must have at least six fields.
                Dim adjustment As String() = Split(mMainStrip, "|PMS|")

                Dim j As Integer
                For j = 0 To adjustment.Length - 1
                    Dim postTransactionData As String() = Split(adjustment(j), ";")
                    Dim mPartyState As String = ""
                    mPartyState = asFilterParty(dtParty, CLng(Val(postTransactionData(3))))
                    ' Field 1 is summed into the taxable total except for types 3 and 4. For
                    ' example, a type-1 record with 100 and a type-3 record with 100 give mTaxable
                    ' 100.
                    If Val(postTransactionData(5)) <> 4 And Val(postTransactionData(5)) <> 3 Then
                        mTaxable = mTaxable + Val(postTransactionData(1))
                    End If
                    ' The first record with a non-zero field 0 fixes the rate stored in column 26.
                    If mTaxRate = 0 Then
                        mTaxRate = Val(postTransactionData(0))
                    End If
                    ' The non-empty test keeps a record with a blank type field out of group 0,
                    ' since Val of an empty string is also 0.
                    If postTransactionData(5) <> "" And Val(postTransactionData(5)) = 0 Then
                        newrow(39) = postTransactionData(4)
                        newrow(40) = Val(postTransactionData(3))
                        newrow(41) = mPartyState
                        newrow(42) = Val(postTransactionData(1))
                        newrow(43) = Val(postTransactionData(0))
                        newrow(44) = Format(Val(postTransactionData(2)), "#######0.00")
                    ElseIf Val(postTransactionData(5)) = 1 Then
                        newrow(27) = postTransactionData(4)
                        newrow(28) = Val(postTransactionData(3))
                        newrow(29) = mPartyState
                        newrow(30) = Val(postTransactionData(1))
                        newrow(31) = Val(postTransactionData(0))
                        newrow(32) = Format(Val(postTransactionData(2)), "#######0.00")
                    ElseIf Val(postTransactionData(5)) = 2 Then
                        newrow(33) = postTransactionData(4)
                        newrow(34) = Val(postTransactionData(3))
                        newrow(35) = mPartyState
                        newrow(36) = Val(postTransactionData(1))
                        newrow(37) = Val(postTransactionData(0))
                        newrow(38) = Format(Val(postTransactionData(2)), "#######0.00")
                    ElseIf Val(postTransactionData(5)) = 4 Or Val(postTransactionData(5)) = 3 Then
                        ' For types 3 and 4, a later record overwrites the name, code and rate
                        ' fields, but column 50 adds the amounts. Type 3 with 2.5 and type 4 with
                        ' 1.25 give "3.75".
                        newrow(45) = postTransactionData(4)
                        newrow(46) = Val(postTransactionData(3))
                        newrow(47) = mPartyState
                        newrow(48) = Val(postTransactionData(1))
                        newrow(49) = Val(postTransactionData(0))
                        newrow(50) = Format(Val(newrow(50)) + Val(postTransactionData(2)), "#######0.00")
                    End If
                Next
            End If
            newrow(25) = mTaxable
            ' The rate is stored as a two-decimal string, so 18 becomes "18.00".
            newrow(26) = Format(mTaxRate, "#######0.00")


            newrow(51) = asdtmain.Rows(i)("RetInvno")
            newrow(52) = asdtmain.Rows(i)("RetInvdate")
            newrow(53) = asdtmain.Rows(i)("PartyCode")
            newrow(54) = asdtmain.Rows(i)("PartyName")
            newrow(55) = asdtmain.Rows(i)("bstno")
            newrow(56) = asdtmain.Rows(i)("OrderNo")
            newrow(57) = asdtmain.Rows(i)("OrderDate")


            mGetpartyState = ""
            ' A null party state is treated as an empty code, which never equals a real company
            ' state code.
            If Not IsDBNull(asdtmain.Rows(i)("StateCode")) Then
                mGetpartyState = asdtmain.Rows(i)("StateCode")
            End If

            ' Column 58 keeps a non-zero StateType, which only the sale query supplies from
            ' invtype. For null or 0, it uses 2 when the party's state differs from the company's
            ' and 1 otherwise. For example, company "27" and party "29" give 2.
            If IsDBNull(asdtmain.Rows(i)("StateType")) Then
                If dtCompany.Rows(0)("Statecode") <> mGetpartyState Then
                    newrow(58) = 2
                Else
                    newrow(58) = 1
                End If
            Else
                If asdtmain.Rows(i)("StateType") = 0 Then
                    If dtCompany.Rows(0)("Statecode") <> mGetpartyState Then
                        newrow(58) = 2
                    Else
                        newrow(58) = 1
                    End If
                Else
                    newrow(58) = asdtmain.Rows(i)("StateType")
                End If
            End If

            newrow(59) = asdtmain.Rows(i)("Rate")
            newrow(60) = asdtmain.Rows(i)("MRP")
            newrow(61) = asdtmain.Rows(i)("NetRate")
            newrow(62) = asdtmain.Rows(i)("NetAmount")

            newrow(63) = asdtmain.Rows(i)("partytaxnature")
            newrow(64) = asdtmain.Rows(i)("pancardno")
            newrow(65) = asdtmain.Rows(i)("Aadhaarno")

            newrow(66) = mdlCommon.findstr(asdtmain.Rows(i)("unitname").ToString)


            'ITC Section
            If asdtmain.Rows(i)("ITC").ToString = "" Then
                ' A null or blank ITC flag is stored as 0.
                newrow(67) = 0
            Else
                newrow(67) = asdtmain.Rows(i)("ITC")
            End If
        Next
        JK_Modprogress.JK_CloseProgressbar(True)
        ' Exit Sub keeps the normal path from falling into the error handler and showing a
        ' message.
        Exit Sub
' The handler closes the progress bar first so that it is not left open behind the message box.
DataFailed:
        JK_Modprogress.JK_CloseProgressbar(True)
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Class
