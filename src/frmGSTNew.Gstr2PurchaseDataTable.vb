' Gathers purchase-side tax lines for a date range into a caller-supplied DataTable, adding one
' dtMain row for each line the database returns. Six SQL texts are built over purchases,
' reverse-charge purchases, vouchers, reverse-charge vouchers and journals, and debit notes. TP
' picks which of them run, alone or joined with UNION ALL. Each fetched line is copied into fixed
' column positions 0 to 71 of dtMain, classified, given a unit rate, and passed to pmsCalTaxAmt,
' whose delimited result is spread over tax columns 27 to 52. The form fields dtTaxPlan,
' dtTaxStructure, dtParty and dtCompany are reloaded at the start of each call and read by the
' per-line steps.
Imports System.Data.OleDb
Imports Newtonsoft.Json
Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' dtMain must already have at least 72 columns in the layout written below, because every
    ''' value is set by position. FromDate and ToDate are both inclusive, since they go into
    ''' BETWEEN. oninvdt switches only the purchase-based queries from the entry date to the invoice
    ''' date.
    ''' </summary>
    Private Sub asPrepairDataTableWithqueryGSTR2(ByVal dtMain As DataTable, ByVal TP As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, Optional ByVal oninvdt As Boolean = False)
        ' A failing statement, such as a missing column, ends the preparation with its message;
        ' the rows added before it stay in dtMain.
        On Error GoTo DataFailed

        ' These tables are read later for each line: dtTaxPlan and dtTaxStructure go to
        ' pmsCalTaxAmt, dtParty to asFilterParty, and the first row of dtCompany supplies the home
        ' state code. An empty Company table makes that read fail and jump to DataFailed.
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)

        Dim qry As String = ""
        Dim asQry As String = ""
        Dim asqrypur As String = "", assaleqry As String = "", asprevere As String = ""
        Dim asmjournalrev As String = "", asvhrrevcharge As String = ""
        Dim dateinvoice As String = ""
        Dim pur As String = ""
        ' Voucher, journal and debit-note queries always filter on their own document dates,
        ' whatever oninvdt is.
        If oninvdt Then
            dateinvoice = "purchase.invdate"
            pur = "Transferin.invdate"
        Else
            dateinvoice = "purchase.sdate"
            pur = "Transferin.sdate"
        End If
        ' Regular purchases give one row per purchasedetail line with tp 1. A null
        ' ReverseChargeBasis counts as 0, so only purchases not flagged for reverse charge are
        ' kept. The escaped slashes in the format keep the Access #MM/dd/yyyy# literal independent
        ' of the machine's date separator. All SELECTs here list the same columns in the same
        ' order because UNION ALL matches them by position, so a new column must be added to every
        ' one.
        asqrypur = "SELECT product.ITC AS ITC, purchase.AutoInc as no1, 1 as tp, 'PUR' AS DocType,purchase.INVMODE, purchase.sno, purchase.sdate, purchase.invno, purchase.invdate, Purchase.pcode as PartyCode, " & _
                    " party.pname as PartyName, party.bstno, party.STATECODE, " & _
                    " StateMaster.StateName, purchase.gross, product.pno1 as ProductCode, " & _
                    " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled as quantity, " & _
                    " purchasedetail.qtyfree as freequantity, purchasedetail.qtyrepl as repqty, purchasedetail.taxper, purchasedetail.tax, " & _
                    " purchase.orderno, null as orderdate, purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp, 0 as StateType, '' as RetInvno, Null as RetInvDate, " & _
                    " purchasedetail.mrp, purchasedetail.netrate, purchasedetail.netamount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname,'' as UIDNO,'' as SeriesName, 0 as orgrate, '' as status, purchasedetail.scheme,0 as rate1,0 as rate2 " & _
                     " FROM (((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) " & _
                    " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) where " & dateinvoice & _
                    " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and iif(purchase.ReverseChargeBasis is null,0,purchase.ReverseChargeBasis) =0 "

        ' Takes debit-side voucher lines from vouchers with voucherstate 2 that are not flagged
        ' for reverse charge. Quantity, free quantity and tax are summed across rows that share
        ' product, batch, tax plan, discount, rate and MRP, so repeated voucherdetail rows
        ' collapse into one line.
        assaleqry = "SELECT productserve.ITC AS ITC, voucher.AutoInc as no1, 1 as tp, 'vchinv' AS DocType,'' as INVMODE, voucher.mno as sno, voucher.mdate as sdate, voucher.mno as invno, voucher.mdate as invdate, voucherdetail.pcode as PartyCode, " & _
                    " party.pname as PartyName, party.bstno, party.STATECODE, " & _
                    " StateMaster.StateName, voucher.TotalAmt as gross, voucherrevchargedetail.pno1 as ProductCode, " & _
                    " productserve.itemname as ProductName, productserve.ProdPack as HSNCode, '' as producttype,productserve.gstProdCategory, voucherrevchargedetail.batchno, sum(voucherrevchargedetail.quantity) as quantity, " & _
                    " sum(voucherrevchargedetail.freequantity) as freequantity, 0 as repqty, voucherrevchargedetail.taxplan as taxper, sum(voucherrevchargedetail.taxamt) as tax, " & _
                    " '' as orderno, null as orderdate, voucherrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, voucherrevchargedetail.purchaserate as rate, voucherrevchargedetail.mrp, 0 as StateType, '' as RetInvno, Null as RetInvDate, " & _
                    " voucherrevchargedetail.mrp, 0 as netrate, 0 as netamount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,'' as unitname,'' as UIDNO,'' as SeriesName, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2 " & _
                    " FROM (((((voucher LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno) left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno )LEFT JOIN productserve ON productserve.itemno = voucherrevchargedetail.pno1) " & _
                    " LEFT JOIN party ON voucherdetail.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) where voucherdetail.acctype='Dr' and voucher.voucherstate=2 and iif(voucher.ReverseChargeBasis is null,0,voucher.ReverseChargeBasis)=0 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  " & _
                     " group by productserve.ITC , voucher.AutoInc, voucher.mno , voucher.mdate , voucher.mno , voucher.mdate , voucherdetail.pcode ,  " & _
                     "party.pname , party.bstno, party.STATECODE, " & _
                     " StateMaster.StateName, voucher.TotalAmt , voucherrevchargedetail.pno1 , " & _
                     " productserve.itemname , productserve.ProdPack ,productserve.gstProdCategory, voucherrevchargedetail.batchno, voucherrevchargedetail.taxplan, voucherrevchargedetail.discountper, voucherrevchargedetail.purchaserate, voucherrevchargedetail.mrp, " & _
                     " voucherrevchargedetail.mrp,party.partytype ,party.pancardno,party.Aadhaarno"

        ' Reverse-charge purchases use tp 2, take their lines from purrevchargedetail, and report
        ' ReverseChargeBasisAmount as gross. Among the queries used, only this one supplies real
        ' UIDNO and SeriesName values.
        asprevere = " SELECT product.ITC AS ITC, purchase.AutoInc as no1, 2 as tp, 'PURREVERCE' AS DocType,Purchase.INVMODE,Purchase.sno as sno, Purchase.sdate as sdate, Purchase.invno, Purchase.invdate, Purchase.pcode as PartyCode, " & _
                    "party.pname as PartyName, party.bstno, party.STATECODE, " & _
                    " StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode, " & _
                    " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purrevchargedetail.batchno, purrevchargedetail.quantity as quantity, " & _
                    " purrevchargedetail.freequantity as freequantity, 0 as repqty, purrevchargedetail.taxplan as taxper, purrevchargedetail.taxamt as tax, " & _
                    " '' as orderno, Null as orderdate, purrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, purrevchargedetail.purchaserate as rate, purrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate, " & _
                     " purrevchargedetail.MRP, 0 as NetRate,0 as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname,purrevchargedetail.UIDNO,purrevchargedetail.SeriesName, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2 " & _
                    " FROM (((((purchase LEFT JOIN purrevchargedetail ON purchase.sno = purrevchargedetail.sno) LEFT JOIN product ON purrevchargedetail.pno1 = product.pno1) " & _
                    " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) where purchase.ReverseChargeBasis=1 and  " & dateinvoice & _
                    " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

        ' Debit notes use tp 5 and CSNO as no1. The rate is rate2 - rate1 for status P and rate1
        ' otherwise. The net amount is quantity * rate1 - discount + taxamount, for example 10 *
        ' 50 - 20 + 54 = 534. This is the only query with real orgrate, status, scheme, rate1,
        ' rate2 and return-invoice values; the others select constants.
        asQry = " SELECT product.ITC AS ITC, debit.CSNO as no1, 5 as tp, 'DEBIT' AS DocType,DEBIT.INVMODE, DEBIT.creditno as sno,DEBIT.creditdate as sdate, DEBIT.creditno as invno, DEBIT.creditdate as invdate, DEBIT.pcode as PartyCode, " & _
                    "party.pname as PartyName, party.bstno, party.STATECODE, " & _
                    " StateMaster.StateName, DEBIT.gross, DEBITdetail.pno1 as ProductCode, " & _
                    " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, DEBITdetail.batchno, DEBITdetail.quantity, " & _
                    " DEBITdetail.quantityfree as freequantity, 0 as repqty, DEBITdetail.taxtype as taxper, DEBITdetail.taxamount as tax, " & _
                    " '' as orderno, Null as orderdate, DEBITdetail.discountper, 0 as discountrs, 0 as DisForNet, iif(DEBITdetail.status='P',(DEBITdetail.rate2-DEBITdetail.rate1),DEBITdetail.rate1) as rate, DEBITdetail.mrp,0 as StateType, DEBITdetail.RetInvno, DEBITdetail.RetInvDate, " & _
                    " debitdetail.mrp, 0 as netrate, (((DEBITdetail.quantity*DEBITdetail.rate1)-DEBITdetail.discount)+DEBITdetail.taxamount) as netamount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname,'' as UIDNO,'' as SeriesName, DEBITdetail.orgrate, DEBITdetail.status, DEBITdetail.scheme,DEBITdetail.rate1,DEBITdetail.rate2 " & _
                    " FROM (((((DEBIT LEFT JOIN DEBITdetail ON DEBIT.creditno = DEBITdetail.creditno) LEFT JOIN product ON DEBITdetail.pno1 = product.pno1) " & _
                    " LEFT JOIN party ON DEBIT.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) where DEBIT.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

        ' Reverse-charge journals use tp 4 and read only their Dr lines. Invoice number 0, product
        ' type 'G' and gstProdCategory 0 are constants. The unaliased mno still fills the sno
        ' position, since a UNION takes its column names from the first SELECT.
        asmjournalrev = "SELECT ProductServe.ITC AS ITC, mjournal.AutoInc as no1, 4 as tp, 'MJRNLREVERCE' AS DocType, '' AS INVMODE,Mjournal.mno , Mjournal.mdate as sdate , 0 AS invno, Mjournal.mdate AS invdate, Mjournaldetail.pcode AS PartyCode, party.pname AS PartyName, party.bstno, party.statecode, " & _
                                       "StateMaster.StateName, Mjournal.ReverseChargeBasisAmount AS gross, ProductServe.Itemno AS ProductCode, ProductServe.ItemName AS ProductName, ProductServe.ProdPack AS HSNCode,'G' as producttype, 0 as gstProdCategory, mjournalrevchargedetail.batchno,mjournalrevchargedetail.quantity, mjournalrevchargedetail.freequantity, 0 AS repqty, mjournalrevchargedetail.taxplan AS taxper, mjournalrevchargedetail.taxamt AS tax, '' AS orderno, NULL AS orderdate, " & _
                                       "mjournalrevchargedetail.discountper, 0 AS discountrs, 0 AS DisForNet, mjournalrevchargedetail.purchaserate AS rate, mjournalrevchargedetail.mrp, 0 AS StateType, '' AS RetInvno, NULL AS RetInvDate, mjournalrevchargedetail.mrp AS MRP, 0 AS NetRate, 0 AS NetAmount, party.partytype AS partytaxnature, party.pancardno, party.Aadhaarno,'' as unitname,'' as UIDNO,'' as SeriesName, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2 FROM (((((Mjournal LEFT OUTER JOIN Mjournaldetail ON Mjournal.mno = Mjournaldetail.mno) LEFT OUTER JOIN mjournalrevchargedetail ON Mjournal.mno = mjournalrevchargedetail.sno) LEFT OUTER JOIN ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.Itemno) LEFT OUTER JOIN party ON Mjournaldetail.pcode = party.pcode) LEFT OUTER JOIN StateMaster ON party.statecode = StateMaster.StateCode) WHERE (Mjournal.ReverseChargeBasis = 1) AND (Mjournal.mdate BETWEEN #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) AND (Mjournaldetail.acctype = 'Dr')"

        ' Reverse-charge vouchers use tp 3, with the same constant columns and Dr-only filter as
        ' the journal query.
        asvhrrevcharge = "SELECT ProductServe.ITC AS ITC,voucher.AutoInc as no1, 3 as tp,'VHRREVERCE' AS DocType, '' AS INVMODE, voucher.mno , voucher.mdate as sdate,0 AS invno, voucher.mdate AS invdate, voucherdetail.pcode AS PartyCode, party.pname AS PartyName, party.bstno, party.statecode, " & _
                   "StateMaster.StateName, voucher.ReverseChargeBasisAmount AS gross, ProductServe.Itemno AS ProductCode, ProductServe.ItemName AS ProductName,ProductServe.ProdPack AS HSNCode, 'G' as producttype,0 as gstProdCategory, voucherrevchargedetail.batchno, voucherrevchargedetail.quantity, voucherrevchargedetail.freequantity, 0 AS repqty, voucherrevchargedetail.taxplan AS taxper, voucherrevchargedetail.taxamt AS tax, " & _
                   "'' AS orderno, NULL  AS orderdate, voucherrevchargedetail.discountper, 0 AS discountrs, 0 AS DisForNet, voucherrevchargedetail.purchaserate AS rate, voucherrevchargedetail.mrp,  0 AS StateType, '' AS RetInvno, NULL AS RetInvDate, " & _
                   "voucherrevchargedetail.mrp AS MRP, 0 AS NetRate, 0 AS NetAmount, party.partytype AS partytaxnature, party.pancardno, party.Aadhaarno,'' as unitname,'' as UIDNO,'' as SeriesName, 0 as orgrate, '' as status, '' as scheme,0 as rate1,0 as rate2 FROM (((((voucher LEFT OUTER JOIN voucherdetail ON " & _
                   "voucher.mno = voucherdetail.mno) LEFT OUTER JOIN voucherrevchargedetail ON voucher.mno = voucherrevchargedetail.sno) LEFT OUTER JOIN ProductServe ON voucherrevchargedetail.pno1 = ProductServe.Itemno) LEFT OUTER JOIN party ON voucherdetail.pcode = party.pcode) LEFT OUTER JOIN StateMaster ON " & _
                   "party.statecode = StateMaster.StateCode) WHERE (voucher.ReverseChargeBasis = 1) AND (voucher.mdate BETWEEN #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) AND (voucherdetail.acctype = 'Dr')"

        ' Sorting by tp first puts the ALL result in blocks: purchases, reverse-charge purchases,
        ' reverse-charge vouchers, reverse-charge journals, then debit notes. Within each block
        ' rows go by invoice date and then record number.
        Dim order As String = " order by tp,invdate,no1"
        qry = ""
        ' Only these five TP values build a query. INVOICES+DEBIT adds no ORDER BY, so its rows
        ' come back in whatever order the database gives.
        If TP = "ALL" Then
            qry = asqrypur & " UNION ALL " & vbCrLf & _
                  asprevere & " UNION ALL " & asvhrrevcharge & " UNION ALL " & asmjournalrev & " UNION ALL " & asQry & order
        ElseIf TP = "INVOICES" Then
            qry = asqrypur & " order by invdate,purchase.AutoInc"
        ElseIf TP = "DEBITCREDIT" Then
            qry = asQry & " order by creditdate,debit.CSNO"
        ElseIf TP = "RTI" Then
            qry = asprevere & " order by sdate,purchase.AutoInc"
        ElseIf TP = "INVOICES+DEBIT" Then
            qry = asqrypur & " UNION ALL  " & Chr(13) & Chr(10) & asQry
        End If
        Dim dtTemp As New DataTable
        Dim dtItemTaxPlan As New DataTable
        ' dtTemp holds every fetched line. The loop below turns each one into exactly one new
        ' dtMain row.
        dtTemp = pmsFillTable(qry, asCon)

        ' These are declared without a type, so they are Object and the arithmetic on them below
        ' is late-bound.
        Dim asOrgRate, qryaqry, asscheme, asentry, asbracket, aslen, asvala, asvalb, asct

        For cnt = 0 To dtTemp.Rows.Count - 1
            Dim drMain = dtMain.NewRow
            ' The row is added before it is filled. A failure partway through a line leaves that
            ' row partly filled in dtMain.
            dtMain.Rows.Add(drMain)

            drMain(0) = dtTemp.Rows(cnt).Item("DocType")
            ' Column 2 is 1 only for reverse-charge purchases. Every other document type,
            ' including reverse-charge vouchers and journals, gets 2.
            drMain(1) = 1
            If dtTemp.Rows(cnt).Item("DocType") = "PURREVERCE" Then
                drMain(2) = 1
            Else
                drMain(2) = 2
            End If
            drMain(3) = dtTemp.Rows(cnt).Item("InvMode")
            drMain(4) = dtTemp.Rows(cnt).Item("SNo")
            drMain(5) = dtTemp.Rows(cnt).Item("SDate")
            drMain(6) = dtTemp.Rows(cnt).Item("InvNo")
            drMain(7) = dtTemp.Rows(cnt).Item("InvDate")
            drMain(8) = dtTemp.Rows(cnt).Item("PartyCode")
            drMain(9) = dtTemp.Rows(cnt).Item("PartyName")
            drMain(10) = dtTemp.Rows(cnt).Item("bstno").ToString
            ' An empty or null bstno, which includes a line whose party did not join, marks the
            ' line B2C.
            If dtTemp.Rows(cnt).Item("bstno").ToString <> "" Then
                drMain(11) = "B2B"
            Else
                drMain(11) = "B2C"
            End If
            drMain(12) = dtTemp.Rows(cnt).Item("StateCode")
            drMain(13) = dtTemp.Rows(cnt).Item("StateName")

            drMain(14) = dtTemp.Rows(cnt).Item("Gross")


            drMain(15) = dtTemp.Rows(cnt).Item("ProductCode")
            drMain(16) = dtTemp.Rows(cnt).Item("ProductName")
            drMain(17) = dtTemp.Rows(cnt).Item("HSNCode").ToString
            drMain(18) = dtTemp.Rows(cnt).Item("ProductType")
            drMain(19) = dtTemp.Rows(cnt).Item("gstProdCategory")
            ' Null maps to GST. Any value other than 1 to 4, such as the constant 0 from the
            ' reverse-charge voucher and journal queries, leaves column 20 as the new row had it.
            If IsDBNull(dtTemp.Rows(cnt).Item("gstProdCategory")) Then
                drMain(20) = "GST"
            Else
                If dtTemp.Rows(cnt).Item("gstProdCategory") = 1 Then
                    drMain(20) = "GST"
                ElseIf dtTemp.Rows(cnt).Item("gstProdCategory") = 2 Then
                    drMain(20) = "NIL RATED"
                ElseIf dtTemp.Rows(cnt).Item("gstProdCategory") = 3 Then
                    drMain(20) = "EXEMPTED"
                ElseIf dtTemp.Rows(cnt).Item("gstProdCategory") = 4 Then
                    drMain(20) = "NONE GST"
                End If


            End If
            drMain(21) = dtTemp.Rows(cnt).Item("BatchNo")
            drMain(22) = dtTemp.Rows(cnt).Item("Quantity")
            drMain(23) = dtTemp.Rows(cnt).Item("FreeQuantity")
            drMain(24) = dtTemp.Rows(cnt).Item("repqty")
            drMain(25) = dtTemp.Rows(cnt).Item("TaxPer")
            ' The tax plan rows for this line are fetched by its trimmed tax name, with quotes
            ' doubled so names containing an apostrophe still match. This runs one query per line.
            qryaqry = "select taxplan.* , party.* from  (taxplan left join party on party.pcode=taxplan.account) where taxname ='" & Replace(LTrim(RTrim(dtTemp.Rows(cnt).Item("taxper").ToString)), "'", "''") & "' order by orderby"
            dtItemTaxPlan = pmsFillTable(qryaqry, asCon)
            ' A null orgrate counts as 0. Only debit notes carry a real value.
            asOrgRate = 0
            If Not IsDBNull(dtTemp.Rows(cnt).Item("orgrate")) Then
                asOrgRate = Val(dtTemp.Rows(cnt).Item("orgrate"))
            End If

            ' MR_GetSaleRate gives the starting rate for the line. The status branches below
            ' replace it only for debit-note lines with status F, B, E or P.
            asentry = MR_GetSaleRate(asOrgRate, txcNum(dtTemp.Rows(cnt).Item("rate")), dtItemTaxPlan)


            ' The scheme is read as "a+b", and the unit rate becomes rate1 * a / (a + b). For
            ' example, "10+2" with rate1 60 gives 60 * 10 / 12 = 50. An empty scheme, or one with no
            ' plus sign, uses rate1 as it is. A zero quantity keeps the rate above.
            If (dtTemp.Rows(cnt).Item("status").ToString = "F" Or dtTemp.Rows(cnt).Item("status").ToString = "B" Or dtTemp.Rows(cnt).Item("status").ToString = "E") And txcNum(dtTemp.Rows(cnt).Item("quantity")) <> 0 Then

                ' Only debit-note lines reach here, because every other query selects an empty
                ' status.
                asscheme = dtTemp.Rows(cnt).Item("scheme").ToString

                If asscheme = "" Or InStr(asscheme, "+") = 0 Then
                    asentry = dtTemp.Rows(cnt).Item("rate1") * dtTemp.Rows(cnt).Item("quantity")
                Else
                    asbracket = InStr(asscheme, "+")
                    aslen = Len(LTrim(RTrim(asscheme)))

                    ' Val skips spaces and stops at the first other non-numeric character, so "10
                    ' + 2" still yields 10 and 2.
                    asvala = Val(Mid(asscheme, 1, asbracket - 1))
                    asvalb = Val(Mid(asscheme, asbracket + 1, aslen))

                    asct = asvala + asvalb

                    asentry = 0
                    ' A scheme whose two parts sum to zero, such as "0+0", gives rate 0 instead of
                    ' dividing by zero.
                    If asct > 0 Then
                        asentry = (asvala * dtTemp.Rows(cnt).Item("rate1") / (asct)) * dtTemp.Rows(cnt).Item("quantity")
                    End If

                End If

                ' The line total is turned back into a unit rate. For example, rate1 60 with
                ' quantity 12 and no scheme gives 720 / 12 = 60.
                asentry = asentry / dtTemp.Rows(cnt).Item("quantity")

            ElseIf dtTemp.Rows(cnt).Item("status").ToString = "P" Then
                ' This matches the rate expression in the debit query, for example rate2 120 -
                ' rate1 100 = 20.
                asentry = (dtTemp.Rows(cnt).Item("rate2") - dtTemp.Rows(cnt).Item("rate1"))

            End If

            Dim asfld As String = ""
            Dim asdis As Double = 0
            ' Every query selects 0 for both discountrs and DisForNet, so asdis is 0 here.
            asdis = dtTemp.Rows(cnt).Item("discountrs") + dtTemp.Rows(cnt).Item("DisForNet")

            ' asfld is passed empty, and the loop below parses it into tax columns. If it is still
            ' empty after the call, columns 29 to 52 keep the blanks and zeros set next.
            Dim tax1 As Double = pmsCalTaxAmt(asCon, dtTemp.Rows(cnt).Item("taxper"), dtTemp.Rows(cnt).Item("quantity"), asentry, dtTemp.Rows(cnt).Item("mrp"), dtTemp.Rows(cnt).Item("freequantity"), dtTemp.Rows(cnt).Item("discountper"), 0, 0, 0, asdis, asfld, dtTaxPlan, dtTaxStructure, "PMS", 0, Nothing)

            Dim asdbtaxamt As Double = 0, asL1rate As Double = 0
            ' Columns 27 to 52 are reset by their declared type: string columns get a single space
            ' and others get 0. Tax slots that are missing from asfld then show blank or zero
            ' instead of DBNull. Column 52 also starts at a value that Val can add to.
            Dim oindex As Integer = 27
            Do
                Dim sproperty As String = dtMain.Columns(oindex).DataType.ToString()
                If sproperty = "System.String" Then
                    drMain(oindex) = " "
                Else
                    drMain(oindex) = 0
                End If
                oindex = oindex + 1
            Loop While oindex <= 52
            If asfld <> "" Then
                ' Entries are separated by "|PMS|", and each holds at least six ";" fields; fewer
                ' makes the indexing fail and jump to DataFailed. Field 0 is a rate, 1 an amount,
                ' 2 a value shown to two decimals, 3 a numeric party code looked up in dtParty, 4
                ' text, and 5 the slot type. For example, types 1 and 2 with amounts 4.5 and 4.5
                ' plus type 3 with 1.0 give asdbtaxamt 9.0.
                Dim result() As String = asfld.Split(New String() {"|PMS|"}, StringSplitOptions.None)
                For y As Integer = 0 To result.Length - 1
                    Dim result1() As String = result(y).Split(New String() {";"}, StringSplitOptions.None)
                    Dim retPartyName As String = ""
                    retPartyName = asFilterParty(dtParty, Val(result1(3)))
                    If Val(result1(5)) <> 4 And Val(result1(5)) <> 3 Then
                        asdbtaxamt = asdbtaxamt + Val(result1(1))
                    End If
                    ' The first entry with a non-zero rate sets asL1rate, and later entries do not
                    ' change it.
                    If asL1rate = 0 Then
                        asL1rate = Val(result1(0))
                    End If
                    ' Type 0 needs a non-empty field 5. An empty field 5 lands in no slot, though
                    ' its amount was still summed above because Val("") is 0. Types above 4 are
                    ' likewise summed but not shown.
                    If result1(5) <> "" And Val(result1(5)) = 0 Then
                        drMain(41) = result1(4)
                        drMain(42) = Val(result1(3))
                        drMain(43) = retPartyName
                        drMain(44) = Val(result1(1))
                        drMain(45) = Val(result1(0))
                        ' The "#######0.00" format stores text with two decimals, for example 4.5
                        ' becomes "4.50".
                        drMain(46) = Format(Val(result1(2)), "#######0.00")
                    ElseIf Val(result1(5)) = 1 Then
                        drMain(29) = result1(4)
                        drMain(30) = Val(result1(3))
                        drMain(31) = retPartyName
                        drMain(32) = Val(result1(1))
                        drMain(33) = Val(result1(0))
                        drMain(34) = Format(Val(result1(2)), "#######0.00")
                    ElseIf Val(result1(5)) = 2 Then
                        drMain(35) = result1(4)
                        drMain(36) = Val(result1(3))
                        drMain(37) = retPartyName
                        drMain(38) = Val(result1(1))
                        drMain(39) = Val(result1(0))
                        drMain(40) = Format(Val(result1(2)), "#######0.00")
                    ElseIf Val(result1(5)) = 4 Or Val(result1(5)) = 3 Then
                        drMain(47) = result1(4)
                        drMain(48) = Val(result1(3))
                        drMain(49) = retPartyName
                        drMain(50) = Val(result1(1))
                        drMain(51) = Val(result1(0))
                        ' Types 3 and 4 share one slot. Fields 47 to 51 take the last such entry,
                        ' while column 52 adds up their values, for example 1.25 and 0.75 give
                        ' "2.00".
                        drMain(52) = Format(Val(drMain(52)) + Val(result1(2)), "#######0.00")
                    End If
                Next
            End If
            ' Column 27 totals field 1 over all entries except types 3 and 4. Column 28 is the
            ' first non-zero rate.
            drMain(27) = asdbtaxamt
            drMain(28) = asL1rate
            drMain(53) = dtTemp.Rows(cnt).Item("RetInvno")
            drMain(54) = dtTemp.Rows(cnt).Item("RetInvdate")
            drMain(55) = dtTemp.Rows(cnt).Item("PartyCode")
            drMain(56) = dtTemp.Rows(cnt).Item("PartyName")
            drMain(57) = dtTemp.Rows(cnt).Item("bstno")


            drMain(58) = dtTemp.Rows(cnt).Item("OrderNo")
            drMain(59) = dtTemp.Rows(cnt).Item("OrderDate")

            ' A missing party state becomes "", so it differs from the company's state and counts
            ' as another state.
            Dim asStateCode As String = ""
            If Not IsDBNull(dtTemp.Rows(cnt).Item("StateCode")) Then
                asStateCode = dtTemp.Rows(cnt).Item("StateCode")

            End If

            ' Every query selects 0 as StateType, so column 60 comes from the state comparison.
            ' For example, company state "27" and party state "29" give 2, and equal codes give 1.
            If IsDBNull(dtTemp.Rows(cnt).Item("StateType")) Then

                If dtCompany.Rows(0).Item("Statecode") <> asStateCode Then

                    drMain(60) = 2
                Else
                    drMain(60) = 1
                End If
            Else
                If dtTemp.Rows(cnt).Item("StateType") = 0 Then
                    If dtCompany.Rows(0).Item("Statecode") <> asStateCode Then
                        drMain(60) = 2
                    Else
                        drMain(60) = 1
                    End If
                Else
                    drMain(60) = dtTemp.Rows(cnt).Item("StateType")
                End If
            End If

            ' Column 61 keeps the rate from the query, not the adjusted asentry passed to
            ' pmsCalTaxAmt.
            drMain(61) = dtTemp.Rows(cnt).Item("Rate")
            drMain(62) = dtTemp.Rows(cnt).Item("MRP")
            drMain(63) = dtTemp.Rows(cnt).Item("NetRate")
            drMain(64) = dtTemp.Rows(cnt).Item("NetAmount")
            drMain(65) = dtTemp.Rows(cnt).Item("partytaxnature")
            drMain(66) = dtTemp.Rows(cnt).Item("pancardno")
            drMain(67) = dtTemp.Rows(cnt).Item("Aadhaarno")
            ' The reverse-charge voucher and journal queries select an empty unit name, so findstr
            ' receives "" for their rows.
            drMain(68) = findstr(dtTemp.Rows(cnt).Item("unitname").ToString)
            drMain(69) = dtTemp.Rows(cnt).Item("UIDNO").ToString
            drMain(70) = dtTemp.Rows(cnt).Item("SeriesName").ToString
            ' A line whose product did not join has a null ITC, which is stored as 0.
            If dtTemp.Rows(cnt).Item("ITC").ToString = "" Then
                drMain(71) = 0
            Else
                drMain(71) = dtTemp.Rows(cnt).Item("ITC")
            End If

        Next

        Exit Sub
' The handler shows the error text and then lets the method return normally. The caller gets no
' exception, and dtMain keeps every row added so far, including a partly filled one.
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Class
