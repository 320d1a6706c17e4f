' Builds a summary of sales in product categories 2, 3 and 4 for four buyer groups: inter-state or
' intra-state, with or without a GSTIN. Each group's amounts are reduced by matching credit notes,
' and the result is placed in data set gsthsn under the name "EXEMPTED". Lookup tables, the
' unregistered threshold and the optional credit-note table are loaded once. Four near-identical
' blocks then each run three sale queries, decide whether to add a row and subtract deductions,
' and a final step writes running totals into row index 1. The credit-note table and its count
' DPCode are shared by all four blocks, so they must be loaded first; the totals must follow all
' four.
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Windows.Forms.DataVisualization.Charting
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Appends up to four rows to dtMain, with column 0 holding a label and columns 1 to 3 holding
    ''' amounts as text, then hands dtMain to gsthsn. lcrall makes every credit note in the range a
    ''' deduction source, and lcr makes only a filtered set one. With both False no deduction is
    ''' made, and lcrall wins when both are True. asCon serves every query, including those inside
    ''' pmsFillTable and pmsCalTaxAmt.
    ''' </summary>
    Friend Sub MR_NILRATED_EXEMPTED_NONGSTREPORT(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal lcr As Boolean, ByVal lcrall As Boolean, ByVal asCon As OleDbConnection)
        ' A failing step, such as a failed query or a missing row, ends the method with its
        ' message.
        On Error GoTo DataFailed
        Dim dtTaxCalST As New DataTable
        Dim dtTaxCalCD As New DataTable
        Dim dtTaxCalFR As New DataTable
        ' Holds the credit-note lines read once and reused by all twelve deduction sums below,
        ' three per block. It stays without columns when neither lcrall nor lcr is set.
        Dim dtgstGrp1RateOnly As New DataTable
        Dim dr As DataRow
        ' GrossAmt1 to GrossAmt3 add up columns 1 to 3 over every row that gets added. GrossAmt6
        ' collects one block's category 4 amount and is reset after each of the first three
        ' blocks.
        Dim GrossAmt1, GrossAmt2, GrossAmt3, GrossAmt6 As Double
        Dim RowIx As Integer
        Dim NetAmountOtherTotal As Double
        ' DPCode holds the number of credit lines read; only a value above zero lets the Compute
        ' calls run.
        Dim DPCode As Long = 0
        Dim strSQLGST As String
        Dim dtTaxPlanST As New DataTable
        Dim dtTaxPlanSTStr As New DataTable
        Dim dtcPartyST As New DataTable
        Dim dtcCompST As New DataTable
        Dim aInv() As String
        Dim v_dtls As String
        ' The two tax plan tables are passed to pmsCalTaxAmt for each category 4 line, and Party
        ' goes to asFilterParty. The first Company row supplies the home state code that splits
        ' every query and filter into inter-state and intra-state. An empty Company table fails at
        ' its first use and ends the method.
        dtTaxPlanST = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        dtTaxPlanSTStr = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        dtcPartyST = mdlCommon.pmsFillTable("select * from Party", asCon)
        dtcCompST = mdlCommon.pmsFillTable("select * from Company", asCon)
        Dim aSplit() As String
        Dim lccnfgst As String
        lccnfgst = ""
        ' The query range is taken from P_Dt1 and P_Dt2 here, so the dates passed by the caller do
        ' not reach any query.
        FromDate = P_Dt1
        ToDate = P_Dt2
        GrossAmt1 = 0
        GrossAmt2 = 0
        GrossAmt3 = 0
        GrossAmt6 = 0
        Dim bTot1 As Boolean = False
        Dim GrossAmtAD As Double = 0
        Dim dtSR, dtCR, dtAjd As New DataTable
        Dim dtGSTUnreg As New DataTable
        Dim vunreggst As Double
        '*******01.12.2018
        strSQLGST = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtGSTUnreg = pmsFillTable(strSQLGST, asCon)
        If dtGSTUnreg.Rows.Count > 0 Then
            If Val(dtGSTUnreg.Rows(0).Item("ugross")) > 0 Then
                vunreggst = dtGSTUnreg.Rows(0).Item("ugross")
                dtGSTUnreg.Dispose()
            Else
                vunreggst = 250000
            End If
        Else
            vunreggst = 250000
        End If
        DPCode = 0
        ' lcrall is tested first, so it overrides lcr when both are True.
        If lcrall = True Then
            ' Every credit note in the range is read, with no party or sale filter. NetAmount is
            ' quantity times rate1, less discount, plus taxamount: 10 at 50 with 20 off and 24 tax
            ' gives 10*50-20+24 = 504. GSTIN and productcategory are aliases that the later
            ' Compute filters name, so renaming them here breaks those filters. Dates are written
            ' month first between # marks as Jet/Access date literals, and the escaped slash keeps
            ' "/" whatever the culture. BETWEEN includes both end dates.
            lccnfgst = " SELECT product.ITC AS ITC, CSNO as no1, 1 as tp, 'CREDIT'  as DocumentType," &
                                    "credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno as GSTIN, party.STATECODE, " &
                                    " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " &
                                    " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory as productcategory, creditdetail.batchno, creditdetail.quantity, " &
                                    " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax, " &
                                    " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate," &
                                    " creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate, " &
                                    " creditdetail.MRP, 0 as NetRate" &
                                    ",(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount" &
                                    ",party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
                                    " FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" &
                                    " LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
                                    " LEFT JOIN party ON credit.pcode = party.pcode)" &
                                    " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" &
                                    " LEFT JOIN UNIT ON product.unit=unit.unitno)" &
                                    " where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "
            dtgstGrp1RateOnly = pmsFillTable(lccnfgst, asCon)
            ' A credit with no detail lines still yields one row through the LEFT JOIN, with Null
            ' detail columns, and counts toward DPCode; sum() skips its Null NetAmount.
            DPCode = dtgstGrp1RateOnly.Rows.Count
        ElseIf lcr = True Then
            ' With lcr, a credit note is kept only if its party has a GSTIN, or if the party has
            ' no GSTIN, is in another state and its matched sale's gross exceeds vunreggst. Under
            ' this filter, unregistered parties in the company's own state never contribute a
            ' deduction. RetInvno matches sale.invno either whole or less a "SALE-" or "TOUT-"
            ' prefix, so "SALE-1042" also matches invoice "1042".
            lccnfgst = " SELECT product.ITC AS ITC, credit.CSNO as no1, 1 as tp, 'CREDIT' as DocumentType," &
                                    "credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno as GSTIN, party.STATECODE, " &
                                    " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " &
                                    " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory as productcategory, creditdetail.batchno, creditdetail.quantity, " &
                                    " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax, " &
                                    " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate," &
                                    " creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate, " &
                                    " creditdetail.MRP, 0 as NetRate" &
                                    ",(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount" &
                                    ",party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " &
                                    " FROM ((((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" &
                                    " LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
                                    " LEFT JOIN party ON credit.pcode = party.pcode)" &
                                    " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" &
                                    " LEFT JOIN UNIT ON product.unit=unit.unitno) " &
                                    " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno)" &
                                    ") where iif((party.bstno IS NULL OR " &
                                    " party.bstno = '') and Party.STATECODE <> '" & dtcCompST.Rows(0).Item("STATECODE") & "',sale.gross >" & vunreggst & ",party.bstno <> '') and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "
            ' A credit line with no matching sale has a Null sale.gross, so in the out-of-state,
            ' no-GSTIN case it is dropped. For example, with a threshold of 250000, a matched sale
            ' gross of 300000 keeps the line, while 200000 or no match drops it.
            dtgstGrp1RateOnly = pmsFillTable(lccnfgst, asCon)
            DPCode = dtgstGrp1RateOnly.Rows.Count
        End If
        '*****************ST Gross ***********************
        strSQLGST = "select sum(saledetail.netamount) as gross" &
        " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
        " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
        " where Party.bstno <> '' and Party.STATECODE <> '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and " &
        " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        ' Block 1, registered buyers in other states: category 2 sales are summed over
        ' saledetail.netamount. A SUM with no GROUP BY returns one row even when nothing matches,
        ' with a Null gross. Rows(0) therefore exists, and Val of its empty text gives 0.
        dtSR = pmsFillTable(strSQLGST, asCon)
        '*********** CN ********
        strSQLGST = "select sum(saledetail.netamount) as gross" &
       " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
       " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
       " where Party.bstno <> '' and Party.STATECODE <> '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and " &
       " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        ' The same filter for category 3 fills dtCR, which feeds column 2.
        dtCR = pmsFillTable(strSQLGST, asCon)
        strSQLGST = "SELECT saledetail.quantity,saledetail.freequantity," &
                                   " saledetail.taxper,saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp" &
                                   " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
                                   " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
                                   " where Party.bstno <> '' and Party.STATECODE <> '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and " &
                                   " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        ' Category 4 is read line by line instead of summed, because its amount is worked out per
        ' line through pmsCalTaxAmt below.
        dtAjd = pmsFillTable(strSQLGST, asCon)
        ' A row is added when the category 2 or 3 sum is above zero or any category 4 line exists.
        ' A negative or zero sum alone adds no row. Because of the ElseIf chain, the first true
        ' test settles it.
        If Val(dtSR.Rows(0).Item("Gross").ToString) > 0 Then
            bTot1 = True
        ElseIf Val(dtCR.Rows(0).Item("Gross").ToString) > 0 Then
            bTot1 = True
        ElseIf Val(dtAjd.Rows.Count) > 0 Then
            bTot1 = True
        End If
        If Val(dtAjd.Rows.Count) > 0 Then
            For RowIx = 0 To dtAjd.Rows.Count - 1
                ' v_dtls is cleared before each call, so a line for which the call leaves it empty
                ' adds nothing instead of reusing the previous line's text.
                v_dtls = ""
                Dim taxableNetAmount As Double = 0
                ' The rupee discount and DisForNet are added together and passed to pmsCalTaxAmt
                ' as its taxableNetAmount argument; the three zeros before it are fixed arguments.
                taxableNetAmount = txcNum(dtAjd.Rows(RowIx).Item("discountrs")) + txcNum(dtAjd.Rows(RowIx).Item("DisForNet"))
                Dim AdjAmt As Double = mdlCommon.pmsCalTaxAmt(asCon, dtAjd.Rows(RowIx).Item("taxper"), dtAjd.Rows(RowIx).Item("quantity"), dtAjd.Rows(RowIx).Item("rate"), dtAjd.Rows(RowIx).Item("mrp"), dtAjd.Rows(RowIx).Item("freequantity"), dtAjd.Rows(RowIx).Item("discountper"), 0, 0, 0, taxableNetAmount, v_dtls, dtTaxPlanST, dtTaxPlanSTStr, "PMS", 0, Nothing)
                Dim ITCG1 As Double = 0
                Dim ITCG2 As Double = 0
                GrossAmtAD = 0
                If v_dtls <> "" Then
                    ' v_dtls is parsed as segments split on "|PMS|", each split on ";". ITCG2
                    ' keeps field 0 of the first segment where that field is non-zero: for
                    ' segments starting "0;", "120;" and "80;" it ends as 120. A segment with
                    ' fewer than four fields fails on aInv(3) and ends the method through
                    ' DataFailed.
                    aSplit = Split(v_dtls, "|PMS|")
                    Dim ggg As Integer = 0
                    For ggg = 0 To aSplit.Length - 1
                        aInv = Split(aSplit(ggg), ";")
                        Dim vstate As String = ""
                        vstate = mdlCommon.asFilterParty(dtcPartyST, Val(aInv(3)))
                        ITCG1 = ITCG1 + Val(aInv(1))
                        If ITCG2 = 0 Then
                            ITCG2 = Val(aInv(0))
                        End If

                    Next
                End If
                ' Each line's ITCG2 is added to GrossAmt6, which becomes column 3 of this block's
                ' row.
                GrossAmt6 = GrossAmt6 + Val(ITCG2)
            Next
        End If
        If bTot1 = True Then
            dr = dtMain.NewRow
            dr.Item(0) = "Inter-State supplies to registered persons"
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                ' Credit lines are deducted when they match the category, another state and a
                ' non-empty GSTIN, the same split as this block's sale filter. Compute returns
                ' DBNull when no line matches, and Val of its text turns that into 0. The DPCode
                ' check keeps Compute off a table without columns, where naming netamount would
                ' throw.
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(2) and DocumentType='CREDIT' and statecode<>'" & dtcCompST.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            ' Column 1 is sales less credit notes: 5000 - 600 gives "4400.00", and credits larger
            ' than sales give a negative text such as 200 - 350 = "-150.00". The same difference
            ' is added to GrossAmt1.
            dr.Item(1) = Format(Val(dtSR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal, "########0.00")
            GrossAmt1 = GrossAmt1 + Val(dtSR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(3) and DocumentType='CREDIT' and statecode<>'" & dtcCompST.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            dr.Item(2) = Format(Val(dtCR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal, "########0.00")
            GrossAmt2 = GrossAmt2 + Val(dtCR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(4) and DocumentType='CREDIT' and statecode<>'" & dtcCompST.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            ' Column 3 takes GrossAmt6 from the per-line loop rather than a SQL sum, less the
            ' category 4 credit notes.
            dr.Item(3) = Format(Val(GrossAmt6) - NetAmountOtherTotal, "########0.00")
            GrossAmt3 = GrossAmt3 + Val(GrossAmt6) - NetAmountOtherTotal
            dtMain.Rows.Add(dr)
        End If
        ' bTot1 and GrossAmt6 are reset so the next block starts clean. Without the reset, block 2
        ' would add a row on block 1's evidence and carry block 1's category 4 amount.
        bTot1 = False
        GrossAmt6 = 0
        '*****************ST Gross ***********************
        strSQLGST = "select sum(saledetail.netamount) as gross" &
        " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
        " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
        " where Party.bstno <> '' and Party.STATECODE = '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and " &
        " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        ' Block 2, registered buyers in the home state: the same three queries with STATECODE
        ' equal to the company's code.
        dtSR = pmsFillTable(strSQLGST, asCon)
        '*********** CN ********
        strSQLGST = "select sum(saledetail.netamount) as gross" &
       " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
       " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
       " where Party.bstno <> '' and Party.STATECODE = '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and " &
       " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtCR = pmsFillTable(strSQLGST, asCon)
        strSQLGST = "SELECT saledetail.quantity,saledetail.freequantity," &
                                   " saledetail.taxper,saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp" &
                                   " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
                                   " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
                                   " where Party.bstno <> '' and Party.STATECODE = '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and " &
                                   " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtAjd = pmsFillTable(strSQLGST, asCon)
        If Val(dtSR.Rows(0).Item("Gross").ToString) > 0 Then
            bTot1 = True
        ElseIf Val(dtCR.Rows(0).Item("Gross").ToString) > 0 Then
            bTot1 = True
        ElseIf Val(dtAjd.Rows.Count) > 0 Then
            bTot1 = True
        End If
        If Val(dtAjd.Rows.Count) > 0 Then
            For RowIx = 0 To dtAjd.Rows.Count - 1
                v_dtls = ""
                Dim taxableNetAmount As Double = 0
                taxableNetAmount = txcNum(dtAjd.Rows(RowIx).Item("discountrs")) + txcNum(dtAjd.Rows(RowIx).Item("DisForNet"))
                ' The category 4 lines of this block are parsed exactly as in block 1, and each
                ' line's first non-zero field 0 goes into GrossAmt6.
                Dim AdjAmt As Double = mdlCommon.pmsCalTaxAmt(asCon, dtAjd.Rows(RowIx).Item("taxper"), dtAjd.Rows(RowIx).Item("quantity"), dtAjd.Rows(RowIx).Item("rate"), dtAjd.Rows(RowIx).Item("mrp"), dtAjd.Rows(RowIx).Item("freequantity"), dtAjd.Rows(RowIx).Item("discountper"), 0, 0, 0, taxableNetAmount, v_dtls, dtTaxPlanST, dtTaxPlanSTStr, "PMS", 0, Nothing)

                Dim ITCG1 As Double = 0
                Dim ITCG2 As Double = 0
                GrossAmtAD = 0
                If v_dtls <> "" Then
                    aSplit = Split(v_dtls, "|PMS|")
                    Dim ggg As Integer = 0
                    For ggg = 0 To aSplit.Length - 1
                        aInv = Split(aSplit(ggg), ";")
                        Dim vstate As String = ""
                        vstate = mdlCommon.asFilterParty(dtcPartyST, Val(aInv(3)))
                        ITCG1 = ITCG1 + Val(aInv(1))
                        If ITCG2 = 0 Then
                            ITCG2 = Val(aInv(0))
                        End If
                    Next
                End If
                GrossAmt6 = GrossAmt6 + Val(ITCG2)
            Next
        End If
        If bTot1 = True Then
            dr = dtMain.NewRow
            dr.Item(0) = "Intra-State supplies to registered persons"
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                ' Deductions here need statecode equal to the home state and a non-empty GSTIN.
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(2) and DocumentType='CREDIT' and statecode='" & dtcCompST.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            dr.Item(1) = Format(Val(dtSR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal, "########0.00")
            GrossAmt1 = GrossAmt1 + Val(dtSR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(3) and DocumentType='CREDIT' and statecode='" & dtcCompST.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            dr.Item(2) = Format(Val(dtCR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal, "########0.00")
            GrossAmt2 = GrossAmt2 + Val(dtCR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(4) and DocumentType='CREDIT' and statecode='" & dtcCompST.Rows(0).Item("STATECODE") & "' and GSTIN<>''").ToString)
            End If
            dr.Item(3) = Format(Val(GrossAmt6) - NetAmountOtherTotal, "########0.00")
            GrossAmt3 = GrossAmt3 + Val(GrossAmt6) - NetAmountOtherTotal
            ' Rows are appended in block order and only for blocks that found data, so which block
            ' a row index refers to depends on the data.
            dtMain.Rows.Add(dr)
        End If
        bTot1 = False
        GrossAmt6 = 0
        '*****************ST Gross ***********************
        strSQLGST = "select sum(saledetail.netamount) as gross" &
        " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
        " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
        " where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and " &
        " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        ' Block 3 covers buyers in other states whose bstno is Null or empty. The explicit Null
        ' test matters: bstno <> '' is Null for a Null bstno, so such buyers fall only into blocks
        ' 3 and 4 and never into blocks 1 or 2.
        dtSR = pmsFillTable(strSQLGST, asCon)
        '*********** CN ********
        strSQLGST = "select sum(saledetail.netamount) as gross" &
       " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
       " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
       " where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and " &
       " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtCR = pmsFillTable(strSQLGST, asCon)
        strSQLGST = "SELECT saledetail.quantity,saledetail.freequantity," &
                                   " saledetail.taxper,saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp" &
                                   " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
                                   " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
                                   " where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and " &
                                   " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtAjd = pmsFillTable(strSQLGST, asCon)
        If Val(dtSR.Rows(0).Item("Gross").ToString) > 0 Then
            bTot1 = True
        ElseIf Val(dtCR.Rows(0).Item("Gross").ToString) > 0 Then
            bTot1 = True
        ElseIf Val(dtAjd.Rows.Count) > 0 Then
            bTot1 = True
        End If
        If Val(dtAjd.Rows.Count) > 0 Then
            For RowIx = 0 To dtAjd.Rows.Count - 1
                v_dtls = ""
                Dim taxableNetAmount As Double = 0
                taxableNetAmount = txcNum(dtAjd.Rows(RowIx).Item("discountrs")) + txcNum(dtAjd.Rows(RowIx).Item("DisForNet"))
                ' The per-line category 4 handling matches block 1, with v_dtls cleared first and
                ' only ITCG2 carried into GrossAmt6.
                Dim AdjAmt As Double = mdlCommon.pmsCalTaxAmt(asCon, dtAjd.Rows(RowIx).Item("taxper"), dtAjd.Rows(RowIx).Item("quantity"), dtAjd.Rows(RowIx).Item("rate"), dtAjd.Rows(RowIx).Item("mrp"), dtAjd.Rows(RowIx).Item("freequantity"), dtAjd.Rows(RowIx).Item("discountper"), 0, 0, 0, taxableNetAmount, v_dtls, dtTaxPlanST, dtTaxPlanSTStr, "PMS", 0, Nothing)
                Dim ITCG1 As Double = 0
                Dim ITCG2 As Double = 0
                GrossAmtAD = 0
                If v_dtls <> "" Then
                    aSplit = Split(v_dtls, "|PMS|")
                    Dim ggg As Integer = 0
                    For ggg = 0 To aSplit.Length - 1
                        aInv = Split(aSplit(ggg), ";")
                        Dim vstate As String = ""
                        vstate = mdlCommon.asFilterParty(dtcPartyST, Val(aInv(3)))
                        ITCG1 = ITCG1 + Val(aInv(1))
                        If ITCG2 = 0 Then
                            ITCG2 = Val(aInv(0))
                        End If
                    Next
                End If
                GrossAmt6 = GrossAmt6 + Val(ITCG2)
            Next
        End If
        If bTot1 = True Then
            dr = dtMain.NewRow
            dr.Item(0) = "Inter-State supplies to unregistered persons"
            NetAmountOtherTotal = 0
            ' Deductions here keep only credit notes with an empty or Null GSTIN in another state.
            If DPCode > 0 Then
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(2) and DocumentType='CREDIT' and statecode<>'" & dtcCompST.Rows(0).Item("STATECODE") & "' and ISNULL(GSTIN,'')=''").ToString)
            End If
            dr.Item(1) = Format(Val(dtSR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal, "########0.00")
            GrossAmt1 = GrossAmt1 + Val(dtSR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(3) and DocumentType='CREDIT' and statecode<>'" & dtcCompST.Rows(0).Item("STATECODE") & "' and ISNULL(GSTIN,'')=''").ToString)
            End If
            dr.Item(2) = Format(Val(dtCR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal, "########0.00")
            GrossAmt2 = GrossAmt2 + Val(dtCR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(4) and DocumentType='CREDIT' and statecode<>'" & dtcCompST.Rows(0).Item("STATECODE") & "' and ISNULL(GSTIN,'')=''").ToString)
            End If
            dr.Item(3) = Format(Val(GrossAmt6) - NetAmountOtherTotal, "########0.00")
            GrossAmt3 = GrossAmt3 + Val(GrossAmt6) - NetAmountOtherTotal
            dtMain.Rows.Add(dr)
        End If
        bTot1 = False
        GrossAmt6 = 0
        '*****************ST Gross ***********************
        strSQLGST = "select sum(saledetail.netamount) as gross" &
        " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
        " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
        " where (party.bstno is null or party.bstno ='') and Party.STATECODE = '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and " &
        " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        ' Block 4 covers buyers in the home state whose bstno is Null or empty. It is the last
        ' block, so GrossAmt6 is not reset after it.
        dtSR = pmsFillTable(strSQLGST, asCon)
        '*********** CN ********
        strSQLGST = "select sum(saledetail.netamount) as gross" &
       " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
       " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
       " where (party.bstno is null or party.bstno ='') and Party.STATECODE = '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and " &
       " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtCR = pmsFillTable(strSQLGST, asCon)
        strSQLGST = "SELECT saledetail.quantity,saledetail.freequantity," &
                                   " saledetail.taxper,saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp" &
                                   " FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" &
                                   " LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode " &
                                   " where (party.bstno is null or party.bstno ='') and Party.STATECODE = '" & dtcCompST.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and " &
                                   " sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtAjd = pmsFillTable(strSQLGST, asCon)
        If Val(dtSR.Rows(0).Item("Gross").ToString) > 0 Then
            bTot1 = True
        ElseIf Val(dtCR.Rows(0).Item("Gross").ToString) > 0 Then
            bTot1 = True
        ElseIf Val(dtAjd.Rows.Count) > 0 Then
            bTot1 = True
        End If
        If Val(dtAjd.Rows.Count) > 0 Then
            For RowIx = 0 To dtAjd.Rows.Count - 1
                v_dtls = ""
                Dim taxableNetAmount As Double = 0
                taxableNetAmount = txcNum(dtAjd.Rows(RowIx).Item("discountrs")) + txcNum(dtAjd.Rows(RowIx).Item("DisForNet"))
                ' The per-line category 4 parse here feeds only this block's column 3.
                Dim AdjAmt As Double = mdlCommon.pmsCalTaxAmt(asCon, dtAjd.Rows(RowIx).Item("taxper"), dtAjd.Rows(RowIx).Item("quantity"), dtAjd.Rows(RowIx).Item("rate"), dtAjd.Rows(RowIx).Item("mrp"), dtAjd.Rows(RowIx).Item("freequantity"), dtAjd.Rows(RowIx).Item("discountper"), 0, 0, 0, taxableNetAmount, v_dtls, dtTaxPlanST, dtTaxPlanSTStr, "PMS", 0, Nothing)
                Dim ITCG1 As Double = 0
                Dim ITCG2 As Double = 0
                GrossAmtAD = 0
                If v_dtls <> "" Then
                    aSplit = Split(v_dtls, "|PMS|")
                    Dim ggg As Integer = 0
                    For ggg = 0 To aSplit.Length - 1
                        aInv = Split(aSplit(ggg), ";")
                        Dim vstate As String = ""
                        vstate = mdlCommon.asFilterParty(dtcPartyST, Val(aInv(3)))
                        ITCG1 = ITCG1 + Val(aInv(1))
                        If ITCG2 = 0 Then
                            ITCG2 = Val(aInv(0))
                        End If
                    Next
                End If
                GrossAmt6 = GrossAmt6 + Val(ITCG2)
            Next
        End If

        If bTot1 = True Then
            dr = dtMain.NewRow
            dr.Item(0) = "Intra-State supplies to unregistered persons"
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                ' With lcr the credit table holds no home-state line without a GSTIN, so these
                ' sums come out 0. Only lcrall supplies deductions for this row.
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(2) and DocumentType='CREDIT' and statecode='" & dtcCompST.Rows(0).Item("STATECODE") & "' and ISNULL(GSTIN,'')=''").ToString)
            End If
            dr.Item(1) = Format(Val(dtSR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal, "########0.00")
            GrossAmt1 = GrossAmt1 + Val(dtSR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(3) and DocumentType='CREDIT' and statecode='" & dtcCompST.Rows(0).Item("STATECODE") & "' and ISNULL(GSTIN,'')=''").ToString)
            End If
            dr.Item(2) = Format(Val(dtCR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal, "########0.00")
            GrossAmt2 = GrossAmt2 + Val(dtCR.Rows(0).Item("Gross").ToString) - NetAmountOtherTotal
            ' As in the other three rows, column 3 here takes GrossAmt6 less the matching credit
            ' notes, and GrossAmt3 follows the same rule.
            NetAmountOtherTotal = 0
            If DPCode > 0 Then
                NetAmountOtherTotal = Val(dtgstGrp1RateOnly.Compute("sum(netamount)", "productcategory in(4) and DocumentType='CREDIT' and statecode='" & dtcCompST.Rows(0).Item("STATECODE") & "' and ISNULL(GSTIN,'')=''").ToString)
            End If
            dr.Item(3) = Format(Val(GrossAmt6) - NetAmountOtherTotal, "########0.00")
            GrossAmt3 = GrossAmt3 + Val(GrossAmt6) - NetAmountOtherTotal
            dtMain.Rows.Add(dr)
        End If
        bTot1 = False
        ' The totals overwrite columns 1 to 3 of whichever row sits at index 1 of dtMain. If
        ' dtMain has fewer than two rows, the assignment fails with its message.
        dtMain.Rows(1).Item(1) = Format(GrossAmt1, "#######0.00")
        ' The totals use a format with one fewer leading "#", which prints the same text, since
        ' "#" places add no padding.
        dtMain.Rows(1).Item(2) = Format(GrossAmt2, "#######0.00")
        dtMain.Rows(1).Item(3) = Format(GrossAmt3, "#######0.00")
        ' A table of this name from an earlier run is replaced, since DataSet table names are
        ' unique.
        dtMain.TableName = "EXEMPTED"
        If gsthsn.Tables.Contains("EXEMPTED") Then gsthsn.Tables.Remove("EXEMPTED")
        ' dtMain itself is added rather than a copy, so later edits through the caller's reference
        ' show in gsthsn. A DataTable can belong to only one DataSet at a time.
        gsthsn.Tables.Add(dtMain)
        Exit Sub
DataFailed:
        ' On any failure the message is shown and the method returns. Rows already appended to
        ' dtMain stay, but dtMain is not added to gsthsn.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub


End Module
