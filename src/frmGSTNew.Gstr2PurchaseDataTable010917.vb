' Builds the GSTR-2 purchase-side rows in the caller's dtMain. One union query, or a single branch
' of it, reads five sources between two dates into one column layout: ordinary purchases,
' reverse-charge purchases, reverse-charge vouchers and journals, and debit notes. The tax,
' tax-structure, party and company tables are loaded into the form's fields first, because the
' per-line tax breakdown, the party-name lookup and the interstate test all read them. For each
' line, the breakdown string is split into entries whose kind code decides which block of tax
' columns they fill. Totals and trailing party and product fields then finish the row.
Imports System.Data.OleDb

Imports brimeRa.mdlGSTR
Imports brimeRa.mdlCommon

Partial Public Class frmGSTNew
    Inherits Form

    ''' <summary>
    ''' dtMain must already have at least 71 columns, since the highest index written is col0 + 43 =
    ''' 70. The caller's column types for 27 to 52 decide whether those cells are reset to a space
    ''' or to zero. TP picks the source set, and the two dates bound the document date inclusively.
    ''' </summary>
    Private Sub asPrepairDataTableWithqueryGSTR2_g010917(ByVal dtMain As DataTable, ByVal TP As String, ByVal FromDate As Date,
                                                         ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection)
        ' A failing statement ends the preparation with its message; the rows added before it
        ' stay in dtMain.
        On Error GoTo DataFailed

        ' All four tables must be loaded before the row loop. dtTaxPlan and dtTaxStructure feed
        ' pmsCalTaxAmt, dtParty feeds asFilterParty, and the first row of dtCompany supplies the
        ' company state code.
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)

        Dim asSQL As String = ""
        Dim asSQL1 As String = ""
        Dim asSQL2 As String = ""
        Dim asSQL3 As String = ""
        Dim asSQL4 As String = ""
        Dim asSQL5 As String = ""

        ' All five selects keep the same columns in the same order, because UNION ALL matches by
        ' position and takes its names from the first select; so the unaliased mno of the journal
        ' and voucher selects reads back as sno when they follow asSQL1. The MM\/dd\/yyyy format
        ' escapes the slashes, so the Jet date literal is month/day/year whatever the regional
        ' separator. A null ReverseChargeBasis counts as 0, so such purchases land here and not in
        ' asSQL2.
        asSQL1 = "SELECT purchase.AutoInc as no1, 1 as tp, 'PUR' AS DocType,purchase.INVMODE, purchase.sno, purchase.sdate, purchase.invno, purchase.invdate, Purchase.pcode as PartyCode, " & _
       " party.pname as PartyName, party.bstno, party.STATECODE, " & _
       " StateMaster.StateName, purchase.gross, product.pno1 as ProductCode, " & _
       " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled as quantity, " & _
       " purchasedetail.qtyfree as freequantity, purchasedetail.qtyrepl as repqty, purchasedetail.taxper, purchasedetail.tax, " & _
       " purchase.orderno, null as orderdate, purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp," & _
       " 0 as StateType, '' as RetInvno, Null as RetInvDate, " & _
       " purchasedetail.mrp, purchasedetail.netrate, purchasedetail.netamount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname,'' as UIDNO,'' as SeriesName " & _
       " FROM (((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) " & _
       " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) " & _
       "where purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and iif(purchase.ReverseChargeBasis is null,0,purchase.ReverseChargeBasis) =0 "

        ' Reverse-charge purchases take their lines from purrevchargedetail and report
        ' ReverseChargeBasisAmount as gross. With asSQL1, each purchase whose ReverseChargeBasis
        ' is 0, null or 1 is read by exactly one of the two.
        asSQL2 = " SELECT purchase.AutoInc as no1, 2 as tp, 'PURREVERCE' AS DocType,Purchase.INVMODE,Purchase.sno as sno, Purchase.sdate as sdate, Purchase.invno, Purchase.invdate, Purchase.pcode as PartyCode, " & _
      "party.pname as PartyName, party.bstno, party.STATECODE, " & _
      " StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode, " & _
      " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purrevchargedetail.batchno, purrevchargedetail.quantity as quantity, " & _
      " purrevchargedetail.freequantity as freequantity, 0 as repqty, purrevchargedetail.taxplan as taxper, purrevchargedetail.taxamt as tax, " & _
      " '' as orderno, Null as orderdate, purrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, purrevchargedetail.purchaserate as rate, purrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate, " & _
      " purrevchargedetail.MRP, 0 as NetRate,0 as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname,purrevchargedetail.UIDNO,purrevchargedetail.SeriesName " & _
      " FROM (((((purchase LEFT JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) LEFT JOIN product ON purrevchargedetail.pno1 = product.pno1) " & _
      " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) " & _
      "where purchase.ReverseChargeBasis=1 and  purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "
        ' Debit notes use creditno as both sno and invno, and this is the only branch that selects
        ' real RetInvno and RetInvDate values.
        asSQL3 = " SELECT debit.CSNO as no1, 5 as tp, 'DEBIT' AS DocType,DEBIT.INVMODE, DEBIT.creditno as sno,DEBIT.creditdate as sdate, DEBIT.creditno as invno, DEBIT.creditdate as invdate, DEBIT.pcode as PartyCode, " & _
         "party.pname as PartyName, party.bstno, party.STATECODE, " & _
         " StateMaster.StateName, DEBIT.gross, DEBITdetail.pno1 as ProductCode, " & _
         " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, DEBITdetail.batchno, DEBITdetail.quantity, " & _
         " DEBITdetail.quantityfree as freequantity, 0 as repqty, DEBITdetail.taxtype as taxper, DEBITdetail.taxamount as tax, " & _
         " '' as orderno, Null as orderdate, DEBITdetail.discountper, 0 as discountrs, 0 as DisForNet, DEBITdetail.rate1 as rate, DEBITdetail.mrp,0 as StateType, DEBITdetail.RetInvno, DEBITdetail.RetInvDate, " & _
         " debitdetail.mrp, 0 as netrate, 0 as netamount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname,'' as UIDNO,'' as SeriesName " & _
         " FROM (((((DEBIT LEFT JOIN DEBITdetail ON DEBIT.creditno = DEBITdetail.creditno) LEFT JOIN product ON DEBITdetail.pno1 = product.pno1) " & _
         " LEFT JOIN party ON DEBIT.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) " & _
         "where DEBIT.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        ' Reverse-charge journals keep only debit-side detail lines and take item data from
        ' ProductServe. Product type, category and unit are constants; the category of 0 is not
        ' one of the codes mapped to a label in column 20.
        asSQL4 = "SELECT mjournal.AutoInc as no1, 4 as tp, 'MJRNLREVERCE' AS DocType, '' AS INVMODE,Mjournal.mno , Mjournal.mdate as sdate , 0 AS invno, null AS invdate, Mjournaldetail.pcode AS PartyCode, " & _
              "party.pname AS PartyName, party.bstno, party.statecode, StateMaster.StateName, Mjournal.ReverseChargeBasisAmount AS gross, ProductServe.Itemno AS ProductCode, ProductServe.ItemName AS ProductName, ProductServe.ProdPack AS HSNCode," & _
    "'G' as producttype, 0 as gstProdCategory, mjournalrevchargedetail.batchno,mjournalrevchargedetail.quantity, mjournalrevchargedetail.freequantity, 0 AS repqty, mjournalrevchargedetail.taxplan AS taxper, mjournalrevchargedetail.taxamt AS tax, " & _
    "'' AS orderno, NULL AS orderdate, mjournalrevchargedetail.discountper, 0 AS discountrs, 0 AS DisForNet, mjournalrevchargedetail.purchaserate AS rate, mjournalrevchargedetail.mrp, 0 AS StateType, '' AS RetInvno, NULL AS RetInvDate, mjournalrevchargedetail.mrp AS MRP, " & _
    "0 AS NetRate, 0 AS NetAmount, party.partytype AS partytaxnature, party.pancardno, party.Aadhaarno,'' as unitname,'' as UIDNO,'' as SeriesName FROM (((((Mjournal LEFT OUTER JOIN Mjournaldetail ON Mjournal.mno = Mjournaldetail.mno) " & _
     "LEFT OUTER JOIN mjournalrevchargedetail ON Mjournal.mno = mjournalrevchargedetail.sno) LEFT OUTER JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.Itemno) LEFT OUTER JOIN party ON Mjournaldetail.pcode = party.pcode) LEFT OUTER JOIN " & _
     "StateMaster ON party.statecode = StateMaster.StateCode) WHERE (Mjournal.ReverseChargeBasis = 1) AND (Mjournal.mdate BETWEEN #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) " & _
    "AND (Mjournaldetail.acctype = 'Dr')"

        ' Same shape as the journal query, but read from the voucher tables. Its tp of 3 sorts it
        ' before journals (4) and debit notes (5).
        asSQL5 = "SELECT voucher.AutoInc as no1, 3 as tp,'VHRREVERCE' AS DocType, '' AS INVMODE, voucher.mno , voucher.mdate as sdate,0 AS invno, null AS invdate, voucherdetail.pcode AS PartyCode, " & _
               "party.pname AS PartyName, party.bstno, party.statecode, StateMaster.StateName, voucher.ReverseChargeBasisAmount AS gross, ProductServe.Itemno AS ProductCode, ProductServe.ItemName AS ProductName,ProductServe.ProdPack AS HSNCode, " & _
    "'G' as producttype,0 as gstProdCategory, voucherrevchargedetail.batchno, voucherrevchargedetail.quantity, voucherrevchargedetail.freequantity, 0 AS repqty, voucherrevchargedetail.taxplan AS taxper, voucherrevchargedetail.taxamt AS tax, " & _
    "'' AS orderno, NULL  AS orderdate, voucherrevchargedetail.discountper, 0 AS discountrs, 0 AS DisForNet, voucherrevchargedetail.purchaserate AS rate, voucherrevchargedetail.mrp, " & _
    " 0 AS StateType, '' AS RetInvno, NULL AS RetInvDate, voucherrevchargedetail.mrp AS MRP, 0 AS NetRate, 0 AS NetAmount, party.partytype AS partytaxnature, party.pancardno, party.Aadhaarno,'' as unitname,'' as UIDNO,'' as SeriesName FROM (((((voucher LEFT OUTER JOIN voucherdetail ON voucher.mno = voucherdetail.mno) " & _
    "LEFT OUTER JOIN voucherrevchargedetail ON voucher.mno = voucherrevchargedetail.sno) LEFT OUTER JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.Itemno) LEFT OUTER JOIN party ON voucherdetail.pcode = party.pcode) LEFT OUTER JOIN " & _
    "StateMaster ON party.statecode = StateMaster.StateCode) WHERE (voucher.ReverseChargeBasis = 1) AND (voucher.mdate BETWEEN #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) " &
    "AND (voucherdetail.acctype = 'Dr')"


        ' Sorting by tp groups rows by source: purchases, reverse-charge purchases, vouchers,
        ' journals, then debit notes. Within each source, rows are ordered by date and then by
        ' source key.
        Dim ssq As String = " order by tp,sdate,no1"



        ' ALL joins all five branches. INVOICES, DEBITCREDIT and RTI each run one branch alone
        ' with the same ordering.
        If TP = "ALL" Then
            asSQL = asSQL1 + " UNION ALL " & vbCrLf & asSQL2 + " UNION ALL " + asSQL5 + " UNION ALL " & asSQL4 & " UNION ALL " + asSQL3 + ssq
        ElseIf TP = "INVOICES" Then
            asSQL = asSQL1 + ssq
        ElseIf TP = "DEBITCREDIT" Then
            asSQL = asSQL3 + ssq
        ElseIf TP = "RTI" Then
            asSQL = asSQL2 + ssq
        End If

        Dim dtReportMain As New DataTable
        dtReportMain = pmsFillTable(asSQL, asCon)

        Const col0 As Integer = 27

        For lcount = 0 To dtReportMain.Rows.Count - 1
            ' The row is added to dtMain before its values are set, so a failure later in this
            ' pass leaves a partly filled row behind.
            Dim dr As DataRow = dtMain.NewRow
            dtMain.Rows.Add(dr)
            dr(0) = dtReportMain.Rows(lcount)("DocType")

            dr(1) = 1
            ' Only reverse-charge purchases get 1 here; voucher and journal reverse-charge rows
            ' get 2, like ordinary purchases and debit notes.
            If dtReportMain.Rows(lcount)("DocType") = "PURREVERCE" Then
                dr(2) = 1
            Else : dr(2) = 2
            End If
            dr(3) = dtReportMain.Rows(lcount)("InvMode")
            dr(4) = dtReportMain.Rows(lcount)("SNo")
            dr(5) = dtReportMain.Rows(lcount)("SDate")
            dr(6) = dtReportMain.Rows(lcount)("InvNo")
            dr(7) = dtReportMain.Rows(lcount)("InvDate")
            dr(8) = dtReportMain.Rows(lcount)("PartyCode")
            dr(9) = dtReportMain.Rows(lcount)("PartyName")
            dr(10) = dtReportMain.Rows(lcount)("bstno").ToString
            ' ToString turns a null GST number into an empty string, so a party without one counts
            ' as B2C.
            If dtReportMain.Rows(lcount)("bstno").ToString <> "" Then
                dr(11) = "B2B"
            Else
                dr(11) = "B2C"
            End If
            dr(12) = dtReportMain.Rows(lcount)("StateCode")
            dr(13) = dtReportMain.Rows(lcount)("StateName")
            dr(14) = dtReportMain.Rows(lcount)("Gross")
            dr(15) = dtReportMain.Rows(lcount)("ProductCode")
            dr(16) = dtReportMain.Rows(lcount)("ProductName")
            dr(17) = dtReportMain.Rows(lcount)("HSNCode").ToString
            dr(18) = dtReportMain.Rows(lcount)("ProductType")
            dr(19) = dtReportMain.Rows(lcount)("gstProdCategory")
            ' A null category is labelled GST, and codes 1 to 4 map to the four labels. Any other
            ' value leaves column 20 as the new row had it.
            If IsDBNull(dtReportMain.Rows(lcount)("gstProdCategory")) = True Then
                dr(20) = "GST"
            Else
                If dtReportMain.Rows(lcount)("gstProdCategory") = 1 Then
                    dr(20) = "GST"
                ElseIf dtReportMain.Rows(lcount)("gstProdCategory") = 2 Then
                    dr(20) = "NIL RATED"
                ElseIf dtReportMain.Rows(lcount)("gstProdCategory") = 3 Then
                    dr(20) = "EXEMPTED"
                ElseIf dtReportMain.Rows(lcount)("gstProdCategory") = 4 Then
                    dr(20) = "NONE GST"
                End If
            End If

            dr(21) = dtReportMain.Rows(lcount)("BatchNo")
            dr(22) = dtReportMain.Rows(lcount)("Quantity")
            dr(23) = dtReportMain.Rows(lcount)("FreeQuantity")
            dr(24) = dtReportMain.Rows(lcount)("repqty")
            dr(25) = dtReportMain.Rows(lcount)("TaxPer")

            Dim asStr As String = ""
            Dim asDisAfterCal As Double = 0
            ' Both terms are the constant 0 in every branch, so the discount passed on after
            ' calculation is 0.
            asDisAfterCal = dtReportMain.Rows(lcount)("discountrs") + dtReportMain.Rows(lcount)("DisForNet")

            ' asStr goes in empty and is read afterwards as the tax breakdown, with entries
            ' separated by "|PMS|".
            Dim t As Double = pmsCalTaxAmt(asCon, dtReportMain.Rows(lcount)("taxper"), dtReportMain.Rows(lcount)("quantity") _
                        , dtReportMain.Rows(lcount)("rate"), dtReportMain.Rows(lcount)("mrp") _
                        , dtReportMain.Rows(lcount)("freequantity"), dtReportMain.Rows(lcount)("discountper") _
                        , 0, 0, 0, asDisAfterCal, asStr, dtTaxPlan, dtTaxStructure, "PMS", 0, Nothing)
            Dim NetGST As Double = 0
            Dim NetCess As Double = 0
            ' Columns col0 to col0 + 25 hold the two totals and the four tax blocks. Resetting
            ' them first means a block that no breakdown entry reaches holds a space or 0 rather
            ' than the column's default.
            For lcol = col0 To 52
                If dtMain.Columns(lcol).DataType.ToString = "System.String" Then
                    dr(lcol) = " "
                Else
                    dr(lcol) = 0
                End If
            Next


            If asStr <> "" Then
                Dim asStr1() As String

                ' An entry with fewer than six fields makes the index into asStr2 fail and ends
                ' the run through DataFailed. An empty piece after a trailing separator is one
                ' such entry.
                asStr1 = Split(asStr, "|PMS|")

                For counter = 0 To asStr1.Length - 1
                    Dim asStr2() As String
                    asStr2 = Split(asStr1(counter), ";")
                    Dim prtname As String = ""

                    ' Field 3 is the party key looked up in dtParty. Val yields 0 for text that
                    ' does not start with a number.
                    prtname = asFilterParty(dtParty, CLng(Val(asStr2(3))))
                    ' Field 1 of every entry except kind 4 is added to the row total. For example,
                    ' kind 1 with 18 and kind 4 with 5 give NetGST 18.
                    If Val(asStr2(5)) <> 4 Then
                        NetGST += Val(asStr2(1))
                    End If

                    ' Keeps the first nonzero field 0, so entries with 0, 5 and 7 leave NetCess at
                    ' 5.
                    If NetCess = 0 Then
                        NetCess = Val(asStr2(0))
                    End If

                    ' Field 5 picks the block: 0 fills col0 + 14 to + 19, 1 fills + 2 to + 7, 2
                    ' fills + 8 to + 13, 4 fills + 20 to + 25, and 3 is ignored. Each block stores
                    ' field 4 as text, the party key, its name, fields 1 and 0, and field 2 as a
                    ' two-decimal string, so 9 becomes "9.00". A later entry of the same kind
                    ' overwrites an earlier one.
                    If Val(asStr2(5)) = 0 Then 'sgst network
                        dr(col0 + 14) = asStr2(4)
                        dr(col0 + 15) = Val(asStr2(3))
                        dr(col0 + 16) = prtname
                        dr(col0 + 17) = Val(asStr2(1))
                        dr(col0 + 18) = Val(asStr2(0))
                        dr(col0 + 19) = Format(Val(asStr2(2)), "#######0.00") 'gstratenetwork
                    ElseIf Val(asStr2(5)) = 1 Then 'igst
                        dr(col0 + 2) = asStr2(4)
                        dr(col0 + 3) = Val(asStr2(3))
                        dr(col0 + 4) = prtname
                        dr(col0 + 5) = Val(asStr2(1))
                        dr(col0 + 6) = Val(asStr2(0))
                        dr(col0 + 7) = Format(Val(asStr2(2)), "#######0.00") 'igst
                    ElseIf Val(asStr2(5)) = 2 Then 'cgst
                        dr(col0 + 8) = asStr2(4)
                        dr(col0 + 9) = Val(asStr2(3))
                        dr(col0 + 10) = prtname
                        dr(col0 + 11) = Val(asStr2(1))
                        dr(col0 + 12) = Val(asStr2(0))
                        dr(col0 + 13) = Format(Val(asStr2(2)), "#######0.00") 'cgstrate
                    ElseIf Val(asStr2(5)) = 3 Then
                    ElseIf Val(asStr2(5)) = 4 Then
                        dr(col0 + 20) = asStr2(4)
                        dr(col0 + 21) = Val(asStr2(3))
                        dr(col0 + 22) = prtname
                        dr(col0 + 23) = Val(asStr2(1))
                        dr(col0 + 24) = Val(asStr2(0))
                        dr(col0 + 25) = Format(Val(asStr2(2)), "#######0.00") 'gstratenetwork

                    End If
                Next

            End If
            ' Written after the entry loop, so the totals are stored even when asStr is empty;
            ' both then stay 0.
            dr(col0) = NetGST
            dr(col0 + 1) = NetCess
            dr(col0 + 26) = dtReportMain.Rows(lcount)("RetInvno")
            dr(col0 + 27) = dtReportMain.Rows(lcount)("RetInvdate")
            dr(col0 + 28) = dtReportMain.Rows(lcount)("PartyCode")
            dr(col0 + 29) = dtReportMain.Rows(lcount)("PartyName")
            dr(col0 + 30) = dtReportMain.Rows(lcount)("bstno")
            dr(col0 + 31) = dtReportMain.Rows(lcount)("OrderNo")
            dr(col0 + 32) = dtReportMain.Rows(lcount)("OrderDate")
            Dim StateCode1 As String = ""
            If IsDBNull(dtReportMain.Rows(lcount)("StateCode")) = False Then
                StateCode1 = dtReportMain.Rows(lcount)("StateCode")
            End If

            ' Every branch selects StateType as 0, so the type is derived here. A party state code
            ' different from the first company row's gives 2, and an equal one gives 1; for
            ' example, company 27 and party 24 give 2. A null party state becomes an empty string,
            ' so it counts as different unless the company code is also empty. An empty Company
            ' table makes Rows(0) fail and ends the run through DataFailed.
            If IsDBNull(dtReportMain.Rows(lcount)("StateType")) Then
                If dtCompany.Rows(0)("Statecode") <> StateCode1 Then
                    dr(col0 + 33) = 2
                Else : dr(col0 + 33) = 1
                End If
            Else
                If dtReportMain.Rows(lcount)("StateType") = 0 Then
                    If dtCompany.Rows(0)("Statecode") <> StateCode1 Then
                        dr(col0 + 33) = 2
                    Else : dr(col0 + 33) = 1
                    End If
                Else
                    dr(col0 + 33) = dtReportMain.Rows(lcount)("StateType")
                End If
            End If


            dr(col0 + 34) = dtReportMain.Rows(lcount)("Rate")
            dr(col0 + 35) = dtReportMain.Rows(lcount)("MRP")
            dr(col0 + 36) = dtReportMain.Rows(lcount)("NetRate")
            dr(col0 + 37) = dtReportMain.Rows(lcount)("NetAmount")

            dr(col0 + 38) = dtReportMain.Rows(lcount)("partytaxnature")
            dr(col0 + 39) = dtReportMain.Rows(lcount)("pancardno")
            dr(col0 + 40) = dtReportMain.Rows(lcount)("Aadhaarno")


            'UQC
            dr(col0 + 41) = findstr(dtReportMain.Rows(lcount)("unitname").ToString)
            ' ToString stores an empty string for a null UIDNO or SeriesName. Only reverse-charge
            ' purchases select real values for these two.
            dr(col0 + 42) = dtReportMain.Rows(lcount)("UIDNO").ToString
            dr(col0 + 43) = dtReportMain.Rows(lcount)("SeriesName").ToString


        Next


        ' Leaves before the handler, so the message box appears only after a failure.
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Class
