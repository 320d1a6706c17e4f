' Builds a GST register in the grid dg, either for purchase-side documents (purchases, transfers
' in, credit notes) or for sale-side documents (sales, transfers out, debit notes), filtered by
' the party's state, its registration number, a gross-amount threshold and the tax accounts listed
' in P_tax. Three SQL selects with matching column lists are assembled and combined according to
' qtype. The grid then gets fixed columns, a five-column group per tax party and trailing summary
' columns. For each document the code looks up the party and detail lines and runs each line
' through its taxplan components, which splits taxable amount and tax per party. Each document row
' is written while running sums build up, and those sums fill a grand total row after the last
' document; one OleDb connection serves every query.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' ttype selects the purchase side (1) or the sale side (2). sttype selects all parties (3),
    ''' parties whose statecode differs from the company's (1), or parties in the company's own
    ''' state (2). ptype selects parties with a non-empty bstno (1) or an empty or null one (2).
    ''' amttype keeps documents with gross above amt (1) or at most amt (2). qtype chooses which
    ''' document selects are combined, choicedate names the date column filtered in the main and
    ''' transfer selects, and dg receives the finished report.
    ''' </summary>
    Private Sub MR_InterstateInOut(ByVal frm1 As Object, ByVal dtMain As DataTable, ByVal dg As DataGridView, ByVal FromDate As Date, ByVal ToDate As Date, ByVal qtype As Integer, ByVal choicedate As String, ByVal P_tax As String, ByVal ptype As Integer, ByVal amttype As Integer, ByVal amt As Double, ByVal ttype As Integer, ByVal sttype As Integer, ByVal exemptrate As Boolean, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)
        ' From here to the end of the sub, any runtime error moves execution to the next statement
        ' instead of leaving the sub. A query or cell write that fails is therefore passed over,
        ' and the report keeps whatever values were set before it, so a maintainer tracing odd
        ' output should check each step's inputs rather than expect an exception.
        On Error Resume Next
        Dim cn As New OleDbConnection
        ' The connection opened here is shared by every query below, including the party,
        ' detail-line and tax-component lookups made inside the document loop, and it is closed
        ' only after the grand total row is written.
        mdlCommon.pmsOpenConnection(cn)
        Dim qry As String
        ' Most of these Doubles are accumulators. Some gather one document and are cleared after
        ' its row is written; the others run across the whole report and are written only on the
        ' grand total row. A variable's place in that split is what decides where a new figure
        ' should be added.
        Dim stot_p1, truetotsur, grandomrtot, grandtaxontot, grandtruetax, grandtaxon, grandgrosstot, RoundAmy, OtherAdjAmy, FRICAMY, CDISCAMY, grandfreevalue, grandomramt, TOTALAFTERBEFOREDISC, nvalt, cdisc_p1, frei_p1, purtotsur, discpur, psur, addexc, gstFreevalue, amount22, qtypuramt2, qty1, mrp2, purchrate1, prdiscper, oldmrp, purasvat2, purtotamt1, ntax_p, gross_p, exclusrdisc_p, exclusrfrei_p As Double
        Dim RecNo_P As String
        Dim taxontot, frei_p, omrtotpurval, grandexcise, oadj_p, cdisc_p, ronof_p, TOTALAFTER, exc_p, tot_p, Gstnew_P, stot_p, gross_p1, sur_p, partyno, trueamt22tot, trueamt22, nval, gstTaxableVal3, totpurgstN, gstTaxableValN, exclusrgst_p, gstTaxableVal4, gstTaxableVal6, gstTaxableVal18, totpurgst As Double
        Dim pos, gstper, surper As String
        Dim taxonb, truesur, totlqtybilled As Double
        Dim disc1amt, disc2amt As Integer
        Dim strbatch As String
        Dim MaxRecCnt As Integer
        Dim taxab, taxVALUE As Double
        Dim purcndt, tincndt, crcndt, salecndt, toutcndt, dbtcndt As String
        Dim Qty_P As String = ""
        Dim purin As String = ""
        Dim qryacs As String = ""
        ' The data source is detached before Rows.Clear because a DataGridView refuses to clear
        ' rows while it is bound. Rows and columns are then rebuilt from nothing, so the column
        ' layout of an earlier report does not carry over.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' These hold the running state of the per-line tax computation inside the component loop:
        ' the base (taxbase), the amount after each component (taxamt), the taxable amount and tax
        ' of the latest component (amt2, trueexcise) and the running tax (qty2).
        Dim truetot, purasvat1, truetax, qty2, truediscper, trueexcise, amt2, plus, discprche, BrfAftr, qtypur, taxbase, taxon, taxonfree, calOn, PershPlus, taxamt, ROF, freev_p As Double
        Dim colno, cellbase As Integer
        Dim trueamt2tot, trueamt2 As Double
        Dim SNO As Integer
        Dim exciseTot, totalonamt, totaltaxamt, exciseSGST, exciseVat As Double
        Dim reportdateformat As String
        Dim dt As New DataTable
        Dim dtExtraInfo As New DataTable
        Dim dtItems As New DataTable
        Dim dtExciseAmount As New DataTable
        Dim dtParty As New DataTable
        Dim count1 As New DataTable
        Dim dtPartyModi As New DataTable
        Dim dtParameter As New DataTable
        Dim dtqty As New DataTable
        Dim tinrefstr As String = ""
        Dim partycnt As Integer
        Dim colvalues(partycnt + 31 + 3) As Object

        ' dt holds a single row whose mr column is the number of tax structures defined. GST
        ' bucketing and the ON AMT(T) figure inside the tax loop run only when that count is above
        ' zero.
        dt = pmsFillTable("select count(structurename) as mr from taxplanstructure", cn)
        ' Looks up the report date format setting in parameter2. The name match on FieldName1 is
        ' made case-insensitive through ucase, and the value itself sits in the FiledValue2
        ' column.
        dtExtraInfo = pmsFillTable("select * from parameter2 where ucase(FieldName1)='REPORTDATEFORMAT'", cn)
        Dim i As Integer
        If dtExtraInfo.Rows.Count > 0 Then
            ' Because i still has its default of 0, the first matching row is read. Both an empty
            ' value and the absence of any row fall back to the two-digit day, month and year
            ' pattern dd/MM/yy.
            If dtExtraInfo.Rows(i)("FiledValue2") <> "" Then
                reportdateformat = dtExtraInfo.Rows(i)("FiledValue2")
            Else
                reportdateformat = "dd/MM/yy"
            End If
        Else
            reportdateformat = "dd/MM/yy"
        End If
        ' dtParameter supplies the captions of columns 9 and 10, the word placed before
        ' transfer-in receipt numbers, and the medicinecode text that can fix the PRODUCT CODE
        ' value. Every read uses Rows(0), so the parameter table needs at least one row.
        dtParameter = pmsFillTable("select medicinecode,LocalTaxName,CentralTaxName,tinreportword from parameter", cn)
        ' P_tax is pasted inside IN(...), so it has to arrive as a comma-separated list of party
        ' codes. Only the parties among them whose accounttype is 20 count as tax parties for the
        ' report.
        qry = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & P_tax & ")"
        dtParty = New DataTable
        dtParty = pmsFillTable(qry, cn)
        qry = "select count(*) as tt from purchase where (invdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "# )"
        dtItems = pmsFillTable(qry, cn)
        partycnt = dtParty.Rows("qq").ToString
        partycnt = partycnt * 5
        dtParty = New DataTable
        ' The tax parties are reloaded here in pcode order. That order fixes two things that must
        ' stay in step: the left-to-right order of the five-column party groups in the grid, and
        ' the 1-based slot that the tax loop uses for each party's accumulators.
        dtParty = pmsFillTable("select party.* from party where accounttype=20 AND PARTY.PCODE IN(" & P_tax & ") order by pcode", cn)
        Dim orderby As String = "order by purchasetype,invdate,invno"
        Dim statecode As String = ""
        ' The company's own statecode is compared against party.statecode in the selects below,
        ' which is how same-state parties are separated from parties in other states.
        qry = "select statecode from company"
        dtqty = pmsFillTable(qry, cn)
        statecode = dtqty.Rows(0)("statecode").ToString
        If Not IsNothing(dtqty) Then dtqty = Nothing

        ' Each condition string is a subquery returning the document numbers that have at least
        ' one detail line whose tax name matches a taxplan row with an account in P_tax. ttype 1
        ' builds the purchase, transfer-in and credit subqueries, and ttype 2 builds the sale,
        ' transfer-out and debit ones. The selects below keep only documents whose number is IN
        ' these lists.
        If ttype = 1 Then
            purcndt = "SELECT DISTINCT purchasedetail.sno FROM taxplan INNER JOIN purchasedetail ON taxplan.taxname = purchasedetail.taxper WHERE taxplan.account in (" & P_tax & ")"
            tincndt = "SELECT DISTINCT transferindetail.sno FROM taxplan INNER JOIN transferindetail ON taxplan.taxname = transferindetail.taxper WHERE taxplan.account in (" & P_tax & ")"
            crcndt = "SELECT DISTINCT creditdetail.creditno FROM taxplan INNER JOIN creditdetail ON taxplan.taxname = creditdetail.taxtype WHERE taxplan.account in (" & P_tax & ")"
        Else
            If ttype = 2 Then
                ' The sale-side subqueries return invoice numbers instead of serial numbers,
                ' because sale and transfer-out details are keyed by invno. The debit subquery
                ' matches on debitdetail.taxtype instead of a taxper column.
                salecndt = "SELECT DISTINCT saledetail.invno FROM taxplan INNER JOIN saledetail ON taxplan.taxname = saledetail.taxper WHERE taxplan.account in (" & P_tax & ")"
                toutcndt = "SELECT DISTINCT transferoutdetail.invno FROM taxplan INNER JOIN transferoutdetail ON taxplan.taxname = transferoutdetail.taxper WHERE taxplan.account in (" & P_tax & ")"
                dbtcndt = "SELECT DISTINCT debitdetail.creditno FROM taxplan INNER JOIN debitdetail ON taxplan.taxname = debitdetail.taxtype WHERE taxplan.account in (" & P_tax & ")"
            End If
        End If
        ' The twenty-four branches differ only in their WHERE filters. sttype 3 has no state
        ' filter, sttype 1 requires a statecode different from the company's, and sttype 2
        ' requires the same statecode. ptype 1 needs a non-empty bstno and ptype 2 an empty or
        ' null one. amttype 1 keeps gross above amt and amttype 2 keeps gross at most amt. A
        ' combination outside these values leaves Qty_P, purin and qryacs as the empty strings
        ' they were declared with.
        If sttype = 3 And ttype = 1 Then
            If ptype = 1 And amttype = 1 Then
                ' All three selects in a branch return the same eighteen columns in the same
                ' order, which the UNION below depends on; fields a table lacks are supplied as
                ' constants, such as 0 as kotamt. A null type becomes PUR, invoicetype 1 is shown
                ' as CASH and any other value as CREDIT. The date filter applies the column named
                ' in choicedate between P_Dt1 and P_Dt2.
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where party.bstno <> ''  and purchase.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                ' Transfers in use the same layout, with a null type shown as TIN, and they are
                ' limited to rows whose postinginaccount flag equals -1. Transfers without that
                ' flag value never reach the report.
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where party.bstno <> ''  and transferin.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                ' Credit notes are mapped onto the purchase column names. creditno serves as both
                ' sno and invno, creditdate as both dates, amount as total, lessdiscount as
                ' proddis and adjustment as otheradj, and the type is the literal Credit. Unlike
                ' the other two selects, every note select has no gross threshold and filters on
                ' creditdate rather than on choicedate.
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where party.bstno <> ''  and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            ElseIf ptype = 2 And amttype = 1 Then
                ' The registration test is inverted here: a party whose bstno is an empty string
                ' or null qualifies. Because party is joined with LEFT JOIN, a document whose
                ' pcode matches no party row also has a null bstno and passes this test.
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno))  and purchase.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno))  and transferin.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno))  and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            ElseIf ptype = 1 And amttype = 2 Then
                ' The threshold in this branch is inclusive. With amt at 50000, a purchase whose
                ' gross is exactly 50000 is kept by amttype 2 and dropped by amttype 1, whose test
                ' is strictly greater than.
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where party.bstno <> ''  and purchase.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where party.bstno <> ''  and transferin.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where party.bstno <> ''  and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            ElseIf ptype = 2 And amttype = 2 Then
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno))  and purchase.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and transferin.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno))  and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            End If
        ElseIf sttype = 1 And ttype = 1 Then
            If ptype = 1 And amttype = 1 Then
                ' sttype 1 adds party.statecode <> the company code. A document whose party row is
                ' missing, or whose statecode is null, makes that comparison null under SQL rules.
                ' Such a document is therefore excluded from this branch as well as from the
                ' same-state branches.
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where party.bstno <> '' and party.statecode <> '" & statecode & "' and purchase.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where party.bstno <> '' and party.statecode <> '" & statecode & "' and transferin.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where party.bstno <> '' and party.statecode <> '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            ElseIf ptype = 2 And amttype = 1 Then
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and purchase.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and transferin.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            ElseIf ptype = 1 And amttype = 2 Then
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where party.bstno <> '' and party.statecode <> '" & statecode & "' and purchase.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where party.bstno <> '' and party.statecode <> '" & statecode & "' and transferin.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where party.bstno <> '' and party.statecode <> '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            ElseIf ptype = 2 And amttype = 2 Then
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and purchase.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and transferin.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            End If
        ElseIf sttype = 2 And ttype = 1 Then
            If ptype = 1 And amttype = 1 Then
                ' sttype 2 keeps only parties in the company's own state. The four registration
                ' and amount combinations follow the same pattern as in the branches above.
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where party.bstno <> '' and party.statecode = '" & statecode & "' and purchase.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where party.bstno <> '' and party.statecode = '" & statecode & "' and transferin.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where party.bstno <> '' and party.statecode = '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            ElseIf ptype = 2 And amttype = 1 Then
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and purchase.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and transferin.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            ElseIf ptype = 1 And amttype = 2 Then
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where party.bstno <> '' and party.statecode = '" & statecode & "' and purchase.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where party.bstno <> '' and party.statecode = '" & statecode & "' and transferin.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where party.bstno <> '' and party.statecode = '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            ElseIf ptype = 2 And amttype = 2 Then
                Qty_P = " select purchase.sno,sdate,invno,invdate,purchase.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(purchase.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from purchase left join party on purchase.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and purchase.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  Purchase.sno in (" & purcndt & "))"
                purin = " select transferin.sno,sdate,invno,invdate,transferin.pcode,total,kotamt,gross,proddis,frieght,remarks,iif(isnull(transferin.type),'TIN',transferin.type) as type,cashdiscountamount,exciseamt,otheradj,roundedoff,noitem,iif(transferin.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferin left join party on transferin.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and transferin.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferin.sno in (" & tincndt & ")    and postinginaccount=-1)"
                qryacs = " select credit.creditno as sno,credit.creditdate as sdate,credit.creditno as invno,credit.creditdate as invdate,credit.pcode,credit.amount as total,0 as kotamt,credit.gross,credit.lessdiscount as proddis,0 as frieght,remarks,'Credit' as type,0 as cashdiscountamount,0 as exciseamt,credit.adjustment as otheradj,roundedoff,credit.noofitem as noitem,''  as invtype from credit left join party on credit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and credit.creditno in (" & crcndt & "))"
            End If
        ElseIf sttype = 3 And ttype = 2 Then
            If ptype = 1 And amttype = 1 Then
                ' Sale-side selects map sale columns onto the shared layout. invno stands in for
                ' sno, invdate for sdate, prodwisediscount for proddis and cashdiscount for
                ' cashdiscountamount, while kotamt and exciseamt are the constant 0. A null type
                ' becomes SALE, and rows are limited to the invoice numbers returned by salecndt.
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where party.bstno <> ''  and SALE.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                ' Transfer-out rows default their type to TOUT and, like transfers in, need
                ' postinginaccount = -1. They are matched against the toutcndt invoice list.
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where party.bstno <> ''  and transferout.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                ' Debit notes take the same shape as credit notes, reading the debit table with
                ' the literal type Debit and matching creditno against the dbtcndt list.
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where party.bstno <> ''  and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            ElseIf ptype = 2 And amttype = 1 Then
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno))  and SALE.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno))  and transferOUT.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem ,''  as invtype from debit left join party on debit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno))  and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            ElseIf ptype = 1 And amttype = 2 Then
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where party.bstno <> ''  and SALE.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where party.bstno <> ''  and transferOUT.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where party.bstno <> ''  and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            ElseIf ptype = 2 And amttype = 2 Then
                ' Only this combination has a state-dependent amount test. For a party in the
                ' company's state any positive gross qualifies; otherwise gross must be at most
                ' amt. With amt at 250000, an unregistered same-state sale of 300000 is kept,
                ' while an other-state sale of 300000 is dropped.
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno))  and iif((Party.STATECODE = '" & statecode & "'),sale.gross > 0,sale.gross <= " & amt & ")  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno))  and iif((Party.STATECODE = '" & statecode & "'),transferout.gross > 0,transferout.gross <= " & amt & ")  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno))  and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            End If
        ElseIf sttype = 1 And ttype = 2 Then
            If ptype = 1 And amttype = 1 Then
                ' Other-state sale-side branch. Its filters mirror the purchase-side sttype 1
                ' branches but read the sale, transferout and debit tables.
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where party.bstno <> '' and party.statecode <> '" & statecode & "' and SALE.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where party.bstno <> '' and party.statecode <> '" & statecode & "' and transferout.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where party.bstno <> '' and party.statecode <> '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            ElseIf ptype = 2 And amttype = 1 Then
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and SALE.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and transferOUT.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem ,''  as invtype from debit left join party on debit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            ElseIf ptype = 1 And amttype = 2 Then
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where party.bstno <> '' and party.statecode <> '" & statecode & "' and SALE.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where party.bstno <> '' and party.statecode <> '" & statecode & "' and transferOUT.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where party.bstno <> '' and party.statecode <> '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            ElseIf ptype = 2 And amttype = 2 Then
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and SALE.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and transferOUT.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno)) and party.statecode <> '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            End If
        ElseIf sttype = 2 And ttype = 2 Then
            If ptype = 1 And amttype = 1 Then
                ' Same-state sale-side branch, with statecode equal to the company's and the usual
                ' bstno and gross tests.
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where party.bstno <> '' and party.statecode = '" & statecode & "' and SALE.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where party.bstno <> '' and party.statecode = '" & statecode & "' and transferOUT.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where party.bstno <> '' and party.statecode = '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            ElseIf ptype = 2 And amttype = 1 Then
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and SALE.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and transferOUT.gross > " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            ElseIf ptype = 1 And amttype = 2 Then
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where party.bstno <> '' and party.statecode = '" & statecode & "' and SALE.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where party.bstno <> '' and party.statecode = '" & statecode & "' and transferOUT.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where party.bstno <> '' and party.statecode = '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            ElseIf ptype = 2 And amttype = 2 Then
                Qty_P = " select sale.invno as sno,sale.invdate as sdate,sale.invno,sale.invdate,sale.pcode,total,0 as kotamt,gross,sale.prodwisediscount as proddis,frieght,remarks,iif(isnull(sale.type),'SALE',sale.type) as type,SALE.cashdiscount AS cashdiscountamount,0 AS exciseamt,otheradj,roundedoff,noitem,iif(SALE.invoicetype=1, 'CASH' , 'CREDIT')  as invtype from SALE left join party on SALE.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and SALE.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and  SALE.INVNO in (" & salecndt & "))"
                purin = " select transferOUT.invno as sno,transferOUT.invdate as sdate,invno,invdate,transferout.pcode,total,0 as kotamt,gross,transferout.prodwisediscount as proddis,frieght,remarks,iif(isnull(transferout.type),'TOUT',transferout.type) as type,transferout.cashdiscount AS cashdiscountamount,0 as exciseamt,otheradj,roundedoff,noitem,iif(transferout.invoicetype=1,'CASH', 'CREDIT')  as invtype from transferout left join party on transferout.pcode=party.pcode  where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and transferOUT.gross <= " & amt & "  and (" & choicedate & " between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and Transferout.invno in (" & toutcndt & ")    and postinginaccount=-1)"
                qryacs = " select debit.creditno as sno,debit.creditdate as sdate,debit.creditno as invno,debit.creditdate as invdate,debit.pcode,debit.amount as total,0 as kotamt,debit.gross,debit.lessdiscount as proddis,0 as frieght,remarks,'Debit' as type,0 as cashdiscountamount,0 as exciseamt,debit.adjustment as otheradj,roundedoff,debit.noofitem as noitem,''  as invtype from debit left join party on debit.pcode=party.pcode where (party.bstno = '' or isnull(party.bstno)) and party.statecode = '" & statecode & "' and  (creditdate between #" & JK_ModCommonForAll.P_Dt1 & "# and #" & JK_ModCommonForAll.P_Dt2 & "#  and debit.creditno in (" & dbtcndt & "))"
            End If
        End If
        ' qtype decides which selects are combined. 7 joins all three with UNION ALL. 6 joins the
        ' main and transfer selects with UNION, which also drops rows that are identical in every
        ' column. 5 takes main plus notes, 4 main only, 3 transfers plus notes with no ORDER BY, 2
        ' transfers only, and 1 notes only, ordered by creditdate and creditno. A trailing ORDER
        ' BY sorts the combined result.
        If qtype = 7 Then
            qry = Qty_P & " union all " & purin & " union all " & qryacs & " order by invdate,invno"
        ElseIf qtype = 6 Then
            qry = Qty_P & " union " & purin & " order by invdate,invno"
        ElseIf qtype = 5 Then
            qry = Qty_P & " union all " & qryacs & " order by invdate,invno"
        ElseIf qtype = 4 Then
            qry = Qty_P & " order by invdate,invno"
        ElseIf qtype = 3 Then
            qry = purin & " union all " & qryacs
        ElseIf qtype = 2 Then
            qry = purin & " order by invdate,invno"
        ElseIf qtype = 1 Then
            qry = qryacs & " order by creditdate,creditno"
        End If

        ' dtItems now holds one row per document. Its row order is also the report's row order,
        ' because document i is written to grid row i.
        dtItems = pmsFillTable(qry, cn)
        ' When no document matches, the user is told and the sub returns before any column is
        ' added, which leaves the grid empty after the clearing above.
        If dtItems.Rows.Count > 0 Then
            dg.Rows.Add()
        Else
            MsgBox("No Record Found")
            Exit Sub
        End If
        ' Columns 0 to 18 are the same in every report. Columns 9 and 10 take their captions from
        ' the parameter table and later hold the party's bstno and cstno. Column 12 is headed
        ' Purchase or SALE according to ttype, and column 11 holds transfer values.
        dg.Columns.Add("0", "INV NO")
        dg.Columns.Add("1", "INV DATE")
        dg.Columns.Add("2", "REC NO")
        dg.Columns.Add("3", "REC DATE")
        dg.Columns.Add("4", "NAME")
        dg.Columns.Add("5", "ADDRESS")
        dg.Columns.Add("6", "CITY")
        dg.Columns.Add("7", "INV TYPE")
        dg.Columns.Add("8", "DL NO")
        dg.Columns.Add("9", dtParameter.Rows(0)("LocalTaxname"))
        dg.Columns.Add("10", dtParameter.Rows(0)("CentralTaxName"))
        dg.Columns.Add("11", "STOCK TRS")
        dg.Columns.Add("12", IIf(ttype = 1, "Purchase", "SALE"))
        dg.Columns.Add("13", "DISC1")
        dg.Columns.Add("14", "DISC2")
        dg.Columns.Add("15", "TOT DISC")
        dg.Columns.Add("16", "TOTAL")
        dg.Columns.Add("17", "EXS & OT")
        dg.Columns.Add("18", "FREE VAL")
        Dim j As Integer
        Dim qtystr As String
        Dim grandinvno As Long
        Dim freestr As String
        Dim totalserialno, cc As Long
        Dim totalinvno, ind, invcount As Integer
        ' The cell writes in the Do loop below, and those on the grand total row, address one
        ' group of five cells per tax party from column 19 onward: value, net value, taxable
        ' amount, tax, and taxable amount plus tax.
        If dtParty.Rows.Count > 0 Then
            For i = 0 To dtParty.Rows.Count - 1
                i = i + 1
                dg.Columns.Add(IIf(ttype = 1, "Pur Val", "SALE VAL"))
                i = i + 1
                dg.Columns.Add(IIf(ttype = 1, "Net Pur", "NET SALE"))
                i = i + 1
                dg.Columns.Add("i", "ON AMT")
                i = i + 1
                dg.Columns.Add(dtParty.Rows(i)("Pname"))
                i = i + 1
                dg.Columns.Add("ON AMT+", dtParty.Rows(i)("Pname"))
                dg.Rows.Add()
            Next
        End If
        ' Trailing columns follow the party groups: cash discount, freight, other adjustment,
        ' excise, round off, total discount, gross, narration, ON AMT(T), TAX(T), their sum, total
        ' quantity, product code, purchase or sale type, then CGST, SGST and IGST.
        i = i + 1
        dg.Columns.Add("i", "CASH DISC")
        i = i + 1
        dg.Columns.Add("i", "FREIGHT/OTHER ADJ")
        i = i + 1
        dg.Columns.Add("i", "OTHER ADJ")
        i = i + 1
        dg.Columns.Add("i", "EXS & OT")
        i = i + 1
        dg.Columns.Add("i", "ROUND OFF")
        i = i + 1
        dg.Columns.Add("i", "TOT DISC")
        i = i + 1
        dg.Columns.Add("i", "GROSS")
        i = i + 1
        dg.Columns.Add("i", "NARRATION")
        i = i + 1
        dg.Columns.Add("i", "ON AMT(T)")
        i = i + 1
        dg.Columns.Add("i", "TAX(T)")
        i = i + 1
        dg.Columns.Add("i", "ON AMT+TAX")
        i = i + 1
        dg.Columns.Add("i", "TOTAL QTY")
        i = i + 1
        dg.Columns.Add("i", "PRODUCT CODE")
        i = i + 1
        dg.Columns.Add("i", IIf(ttype = 1, "Pur Type", "SALE TYPE"))
        i = i + 1
        dg.Columns.Add("i", "CGST")
        i = i + 1
        dg.Columns.Add("i", "SGST")
        i = i + 1
        dg.Columns.Add("i", "IGST")
        dg.Rows.Add()
        Dim prodpack1, prodpack2 As String
        prodpack1 = ""
        prodpack2 = ""
        Dim prodpackflg As Integer = 0
        ' When the parameter medicinecode is non-empty, its trimmed text becomes the PRODUCT CODE
        ' value for every document, and prodpackflg 1 stops the per-document pack list from being
        ' built. Otherwise prodpack2 collects the PRODPACK values of each document's lines.
        If Not IsDBNull(dtParameter.Rows(0)("medicinecode")) Then
            If Len(dtParameter.Rows(0)("medicinecode")) > 0 Then
                prodpack2 = LTrim(RTrim(dtParameter.Rows(0)("medicinecode").ToString))
                prodpackflg = 1
            End If
        End If
        ' Report-wide accumulators start at zero here. The per-document figures (the three GST
        ' buckets, trueamt22, trueamt2 and gstFreevalue) are cleared again at the end of every
        ' pass, while the rest are read only when the grand total row is written.
        i = 1
        j = 0
        RecNo_P = ""
        taxontot = 0
        sur_p = 0
        gross_p1 = 0
        omrtotpurval = 0
        stot_p = 0
        Gstnew_P = 0
        tot_p = 0
        exc_p = 0
        TOTALAFTER = 0
        ronof_p = 0
        cdisc_p = 0
        oadj_p = 0
        grandexcise = 0
        frei_p = 0
        exclusrdisc_p = 0
        exclusrfrei_p = 0
        gross_p = 0
        ntax_p = 0
        stot_p1 = 0
        purtotsur = 0
        cdisc_p1 = 0
        frei_p1 = 0
        nvalt = 0
        TOTALAFTERBEFOREDISC = 0
        grandomramt = 0
        grandfreevalue = 0
        CDISCAMY = 0
        FRICAMY = 0
        OtherAdjAmy = 0
        RoundAmy = 0
        grandgrosstot = 0
        grandtaxon = 0
        grandtruetax = 0
        grandtaxontot = 0
        truetotsur = 0
        qtystr = ""
        grandomrtot = 0
        totalserialno = 0
        freestr = ""
        ' Per-party arrays, indexed from 1 in dtParty order. The row arrays gather one document
        ' and are zeroed at the start of each pass. The grand arrays keep running sums over all
        ' documents and fill the party groups on the grand total row.
        Dim qtyPure(ind) As Double
        Dim rowTax(ind) As Double
        Dim rowTaxable(ind) As Double
        Dim rowNet(ind) As Double
        Dim grandTaxable(ind) As Double
        Dim grandTax(ind) As Double
        Dim rowQty(ind) As Double
        Dim rowTotal(ind) As Double
        Dim grandTotal(ind) As Double
        Dim grandNet(ind) As Double
        Dim grandTaxTot(ind) As Double
        Dim rowTaxTot(ind) As Double
        Dim avatp, Ress As Double

        ' One pass per document. Document i is written to grid row i, so the cell writes below
        ' index the grid with the same i used for dtItems.
        For i = 0 To dtItems.Rows.Count - 1
            dg.Rows.Add()
            grandinvno = grandinvno + 1
            totalinvno = totalinvno + 1
            invcount = invcount + 1
            cc = i
            ' ind restarts at 1 and counts up over the tax parties while the row arrays are
            ' cleared, so slot 1 belongs to the party that comes first in pcode order.
            ind = 1
            If dtParty.Rows.Count > 0 Then
                For j = 0 To dtParty.Rows.Count - 1
                    qtyPure(ind) = dtParty.Rows(j)("pname")
                    rowTax(ind) = 0
                    rowTaxable(ind) = 0
                    rowNet(ind) = 0
                    rowQty(ind) = 0
                    rowTotal(ind) = 0
                    rowTaxTot(ind) = 0
                    ind = ind + 1
                Next
            End If
            ''INV No
            dg.Rows(i).Cells(0).Value = dtItems.Rows(i)("invno").ToString

            ''RecNo
            SNO = dtItems.Rows(i)("sno").ToString

            ''Date
            If Not IsDBNull(dtItems.Rows(i)("invdate").Value) Then dg.Rows(i).Cells(1).Value = dtItems.Rows(i)("invdate").ToString
            ' The REC NO cell joins a type prefix to the document number: PUR-, the parameter's
            ' tinreportword, CDT-, SALE-, TOUT- or DBT-. Str puts a leading space before a
            ' positive number, and the trims remove it. A purchase with sno 45 therefore shows as
            ' PUR-45, and credit note 12 as CDT-12.
            If dtItems.Rows(i)("type") = "PUR" Then
                dg.Rows(i).Cells(2).Value = "PUR-" & LTrim(RTrim(RecNo_P)) & RTrim(LTrim(Str(dtItems.Rows(i)("sno").ToString)))
            ElseIf dtItems.Rows(i)("type") = "TIN" Then
                dg.Rows(i).Cells(2).Value = dtParameter.Rows(0)("tinreportword").ToString & "-" & RTrim(LTrim(Str(dtItems.Rows(i)("sno").ToString)))
            ElseIf dtItems.Rows(i)("type") = "Credit" Then
                dg.Rows(i).Cells(2).Value = "CDT-" & RTrim(LTrim(Str(dtItems.Rows(i)("sno").ToString)))
            ElseIf dtItems.Rows(i)("type") = "SALE" Then
                dg.Rows(i).Cells(2).Value = "SALE-" & dtItems.Rows(i)("sno").ToString
            ElseIf dtItems.Rows(i)("type") = "TOUT" Then
                dg.Rows(i).Cells(2).Value = "TOUT-" & dtItems.Rows(i)("sno").ToString
            ElseIf dtItems.Rows(i)("type") = "Debit" Then
                dg.Rows(i).Cells(2).Value = "DBT-" & RTrim(LTrim(Str(dtItems.Rows(i)("sno").ToString)))
            End If
            dg.Rows(i).Cells(3).Value = dtItems.Rows(i)("sdate").ToString

            ''Name
            cellbase = dtItems.Rows(i)("pcode").ToString
            ' Each document costs one party lookup by pcode. The party's name, address, city,
            ' dlno, bstno and cstno go to cells 4, 5, 6, 8, 9 and 10. When no party row exists,
            ' those cells are set to empty strings. The pcode is concatenated without quotes, so
            ' it is compared as a number.
            dtPartyModi = pmsFillTable("select * from party where pcode=" & cellbase, cn)

            ind = ind + 1
            dg.Rows.Add()
            If dtPartyModi.Rows.Count > 0 Then
                ind = ind + 1
                dg.Rows(i).Cells(4).Value = dtPartyModi.Rows(0)("pname").ToString
                dg.Rows(i).Cells(5).Value = IIf(IsDBNull(dtPartyModi.Rows(0)("Address1").ToString), "", dtPartyModi.Rows(0)("Address1").ToString)
                dg.Rows(i).Cells(6).Value = IIf(IsDBNull(dtPartyModi.Rows(0)("city").ToString), "", dtPartyModi.Rows(0)("city").ToString)
                dg.Rows(i).Cells(8).Value = IIf(IsDBNull(dtPartyModi.Rows(0)("dlno").ToString), "", dtPartyModi.Rows(0)("dlno").ToString)
                dg.Rows(i).Cells(9).Value = IIf(IsDBNull(dtPartyModi.Rows(0)("bstno").ToString), "", dtPartyModi.Rows(0)("bstno").ToString)
                dg.Rows(i).Cells(10).Value = IIf(IsDBNull(dtPartyModi.Rows(0)("cstno").ToString), "", dtPartyModi.Rows(0)("cstno").ToString)
                dg.Rows.Add()
            Else
                dg.Rows(i).Cells(4).Value = ""
                dg.Rows(i).Cells(5).Value = ""
                dg.Rows(i).Cells(6).Value = ""
                dg.Rows(i).Cells(8).Value = ""
                dg.Rows(i).Cells(9).Value = ""
                dg.Rows(i).Cells(10).Value = ""
                dg.Rows.Add()
            End If

            ''RECTYPE
            dg.Rows(i).Cells(7).Value = ""

            taxab = 0
            taxVALUE = 0
            ' Purchases, credit notes, sales and debit notes put their value in column 12 and add
            ' it to omrtotpurval. Transfers in and out put theirs in column 11 (STOCK TRS) and add
            ' it to stot_p. The other of the two cells gets zero, so a document's value appears in
            ' only one of them. These two sums fill columns 12 and 11 of the grand total row.
            If dtItems.Rows(i)("type").ToString = "PUR" Then
                taxab = dtItems.Rows(i)("total").ToString & dtItems.Rows(i)("kotamt").ToString
                dg.Rows(i).Cells(12).Value = Format(taxab, "########0.00")
                taxVALUE = 0
                dg.Rows(i).Cells(11).Value = Format(taxVALUE, "########0.00")
                omrtotpurval = omrtotpurval + taxab
                purtotsur = purtotsur + taxab
            ElseIf dtItems.Rows(i)("type").ToString = "TIN" Then
                taxab = dtItems.Rows(i)("total").ToString & dtItems.Rows(i)("kotamt").ToString
                dg.Rows(i).Cells(11).Value = Format(taxab, "########0.00")
                stot_p = stot_p + taxab
                stot_p1 = stot_p1 + taxab
                taxVALUE = 0
                dg.Rows(i).Cells(12).Value = Format(taxVALUE, "#######0.00")
            ElseIf dtItems.Rows(i)("type").ToString = "Credit" Then
                taxab = dtItems.Rows(i)("total").ToString & dtItems.Rows(i)("kotamt").ToString
                dg.Rows(i).Cells(12).Value = Format(taxab, "########0.00")
                taxVALUE = 0
                dg.Rows(i).Cells(11).Value = Format(taxVALUE, "#######0.00")
                omrtotpurval = omrtotpurval + taxab
                purtotsur = purtotsur + taxab
            ElseIf dtItems.Rows(i)("type").ToString = "SALE" Then
                taxab = dtItems.Rows(i)("total").ToString & dtItems.Rows(i)("kotamt").ToString
                ' Sale rows are formatted with an empty format string, which leaves the number in
                ' general format instead of the fixed two decimals that the other types show.
                dg.Rows(i).Cells(12).Value = Format(taxab, "")
                taxVALUE = 0
                dg.Rows(i).Cells(11).Value = Format(taxVALUE, "")
                omrtotpurval = omrtotpurval + taxab
                purtotsur = purtotsur + taxab
            ElseIf dtItems.Rows(i)("type").ToString = "TOUT" Then
                taxab = dtItems.Rows(i)("total").ToString & dtItems.Rows(i)("kotamt").ToString
                dg.Rows(i).Cells(11).Value = Format(taxab, "########0.00")
                stot_p = stot_p + taxab
                stot_p1 = stot_p1 + taxab
                taxVALUE = 0
                dg.Rows(i).Cells(12).Value = Format(taxVALUE, "########0.00")
            ElseIf dtItems.Rows(i)("type").ToString = "Debit" Then
                taxab = dtItems.Rows(i)("total").ToString & dtItems.Rows(i)("kotamt").ToString
                dg.Rows(i).Cells(12).Value = Format(taxab, "########0.00")
                taxVALUE = 0
                dg.Rows(i).Cells(11).Value = Format(taxVALUE, "########0.00")
                omrtotpurval = omrtotpurval + taxab
                purtotsur = purtotsur + taxab
            End If
            ''DISC1
            dg.Rows(i).Cells(13).Value = Format(dtItems.Rows(i)("proddis").ToString, "")
            ''DISC2
            dg.Rows(i).Cells(14).Value = Format(0, "########0.00")
            ''TOTDisc
            dg.Rows(i).Cells(15).Value = Format(dtItems.Rows(i)("proddis").ToString, "")
            ' gross_p sums the product discounts of all documents and is written to column 15 of
            ' the grand total row. Column 15 of the document row first receives the discount and
            ' is then overwritten with the value less the discount. That difference is also summed
            ' into TOTALAFTER, which the grand total row shows in column 16.
            gross_p = gross_p + Format(dtItems.Rows(i)("proddis").ToString, "########0.00")
            dg.Rows(i).Cells(15).Value = Format((taxab - dtItems.Rows(i)("proddis").ToString), "########0.00")
            TOTALAFTER = TOTALAFTER + (taxab - dtItems.Rows(i)("proddis").ToString)
            TOTALAFTERBEFOREDISC = TOTALAFTERBEFOREDISC + (taxab - dtItems.Rows(i)("proddis").Value)

            ' The excise amount goes to column 17; the sale-side selects return a constant 0 for
            ' it. grandexcise is the sum written to column 17 of the grand total row.
            dg.Rows(i).Cells(17).Value = Format(dtItems.Rows(i)("exciseamt").ToString, "")
            grandexcise = grandexcise + dtItems.Rows(i)("exciseamt").ToString
            grandomramt = grandomramt + dtItems.Rows(i)("exciseamt").ToString
            cellbase = 18
            ' MaxRecCnt becomes the document's summed billed quantity and is written to its TOTAL
            ' QTY cell. It stays 0 when that sum is null, as it is for a document that has no
            ' detail lines.
            MaxRecCnt = 0
            If dtItems.Rows(i)("type").ToString = "PUR" Then
                ' Detail lines are fetched according to document type. The purchase and
                ' transfer-in tables are read with *, while the credit, debit, sale and
                ' transfer-out queries alias their columns to the same names (Qtybilled, qtyfree,
                ' purchaserate, taxper, discountamount, total, actualrate, orgmrp and so on). That
                ' lets the line loop read every type through one set of names. A missing ProdPack
                ' appears as Blank, and lines are sorted by pno1.
                dtExciseAmount = pmsFillTable("select purchasedetail.*, iif(isnull(product.ProdPack),'Blank',product.ProdPack)as PRODPACK from purchasedetail left join product on purchasedetail.pno1=product.pno1 where sno ='" & LTrim(RTrim(SNO)) & "' order by purchasedetail.pno1", cn)
                dtqty = pmsFillTable("select sum(qtybilled) as qtbill from purchasedetail where sno ='" & LTrim(RTrim(SNO)) & "'", cn)
                If Not IsDBNull(dtqty.Rows(i)("qtbill")) Then
                    MaxRecCnt = dtqty.Rows(i)("qtbill").ToString
                End If
            ElseIf dtItems.Rows(i)("type").ToString = "TIN" Then
                dtExciseAmount = pmsFillTable("select transferindetail.*,iif(isnull(product.ProdPack) , 'Blank' , product.ProdPack ) as PRODPACK from transferindetail left join product on transferindetail.pno1=product.pno1 where sno ='" & LTrim(RTrim(SNO)) & "' order by transferindetail.pno1", cn)
                dtqty = pmsFillTable("select  sum(qtybilled) as qtbill from transferindetail where sno ='" & LTrim(RTrim(SNO)) & "'", cn)
                If Not IsDBNull(dtqty.Rows(i)("qtbill")) Then
                    MaxRecCnt = dtqty.Rows(i)("qtbill").ToString
                End If
            ElseIf dtItems.Rows(i)("type").ToString = "Credit" Then
                ' Credit lines have no CST fields, so excisecstamt and CstSuffered come back as
                ' the constant 0. rate1 stands in for the purchase rate and taxtype for the tax
                ' name.
                qry = "select creditdetail.quantity as Qtybilled,creditdetail.quantityfree as qtyfree,creditdetail.rate1 as purchaserate,creditdetail.discountper,creditdetail.mrp,creditdetail.batchtoprint,creditdetail.taxtype as taxper,creditdetail.discount as discountamount,creditdetail.excise,0 as excisecstamt,0 as CstSuffered,creditdetail.amount as total,creditdetail.orgrate as actualrate,creditdetail.orgmrp,iif(isnull(product.ProdPack) , 'Blank' , product.ProdPack ) as PRODPACK from creditdetail left join product on creditdetail.pno1=product.pno1 where creditno ='" & LTrim(RTrim(SNO)) & "' order by creditdetail.pno1"
                dtExciseAmount = pmsFillTable(qry, cn)
                dtqty = pmsFillTable("select  sum(quantity) as qtbill from creditdetail where creditno ='" & LTrim(RTrim(SNO)) & "'", cn)
                If Not IsDBNull(dtqty.Rows(i)("qtbill")) Then
                    MaxRecCnt = dtqty.Rows(i)("qtbill").ToString
                End If
            ElseIf dtItems.Rows(i)("type").ToString = "SALE" Then
                ' Sale lines are matched on invno, because the sale select puts the invoice number
                ' into the sno column of dtItems. SNO is placed inside quotes, so the comparison
                ' is made against its text.
                dtExciseAmount = pmsFillTable("select saledetail.quantity as Qtybilled,saledetail.freequantity as qtyfree,saledetail.rate as purchaserate,saledetail.discountper,saledetail.mrp,saledetail.batchtoprint,saledetail.taxper,saledetail.discount as discountamount,saledetail.excise,0 as excisecstamt,0 as CstSuffered,saledetail.amount as total,saledetail.orgrate as actualrate,saledetail.orgmrp,iif(isnull(product.ProdPack) , 'Blank' , product.ProdPack ) as PRODPACK from saledetail left join product on saledetail.pno1=product.pno1 where invno ='" & LTrim(RTrim(SNO)) & "' order by saledetail.pno1", cn)
                dtqty = pmsFillTable("select sum(quantity) as qtbill from saledetail where invno='" & LTrim(RTrim(SNO)) & "'", cn)
                If Not IsDBNull(dtqty.Rows(i)("qtbill")) Then
                    MaxRecCnt = dtqty.Rows(i)("qtbill").ToString
                End If
            ElseIf dtItems.Rows(i)("type").ToString = "TOUT" Then
                dtExciseAmount = pmsFillTable("select transferoutdetail.quantity as Qtybilled,transferoutdetail.freequantity as qtyfree,transferoutdetail.rate as purchaserate,transferoutdetail.discountper,transferoutdetail.mrp,transferoutdetail.batchtoprint,transferoutdetail.taxper,transferoutdetail.discount as discountamount,transferoutdetail.excise,0 as excisecstamt,0 as CstSuffered,transferoutdetail.amount as total,transferoutdetail.orgrate as actualrate,transferoutdetail.orgmrp,iif(isnull(product.ProdPack) , 'Blank' , product.ProdPack ) as PRODPACK from transferoutdetail left join product on transferoutdetail.pno1=product.pno1 where invno ='" & LTrim(RTrim(SNO)) & "' order by transferoutdetail.pno1", cn)
                dtqty = pmsFillTable("select  sum(quantity) as qtbill from transferoutdetail where invno ='" & LTrim(RTrim(SNO)) & "'", cn)
                If Not IsDBNull(dtqty.Rows(i)("qtbill")) Then
                    MaxRecCnt = dtqty.Rows(i)("qtbill").ToString
                End If
            ElseIf dtItems.Rows(i)("type").ToString = "Debit" Then
                qry = "select debitdetail.quantity as Qtybilled,debitdetail.quantityfree as qtyfree,debitdetail.rate1 as purchaserate,debitdetail.discountper,debitdetail.mrp,debitdetail.batchtoprint,debitdetail.taxtype as taxper,debitdetail.discount as discountamount,debitdetail.excise,0 as excisecstamt,0 as CstSuffered,debitdetail.amount as total,debitdetail.orgrate as actualrate,debitdetail.orgmrp,iif(isnull(product.ProdPack) , 'Blank' , product.ProdPack ) as PRODPACK from debitdetail left join product on debitdetail.pno1=product.pno1 where creditno ='" & LTrim(RTrim(SNO)) & "' order by debitdetail.pno1"
                dtExciseAmount = pmsFillTable(qry, cn)
                dtqty = pmsFillTable("select  sum(quantity) as qtbill from debitdetail where creditno ='" & LTrim(RTrim(SNO)) & "'", cn)
                If Not IsDBNull(dtqty.Rows(i)("qtbill")) Then
                    MaxRecCnt = dtqty.Rows(i)("qtbill").ToString
                End If
            End If

            ' These per-document counters gather the two amounts derived from the batch string.
            ' They are Integers, so each sum is rounded to a whole number when it is assigned:
            ' 12.5 becomes 12 under the banker's rounding that Integer conversion uses.
            disc1amt = 0
            disc2amt = 0
            strbatch = ""
            ' Without a fixed medicinecode, the pack list is rebuilt from empty for each document.
            If prodpackflg = 0 Then
                prodpack1 = ""
                prodpack2 = ""
            End If
            ' The item arrays are per-document copies of the party sums. Being declared inside the
            ' loop, they start as fresh zeroed arrays on every pass.
            Dim itemtax(ind), itemamt(ind), itemtotamt(ind), itemnet(ind), itemtotal(ind) As Double
            ' The line breakdown and tax split run only when the document has exactly one detail
            ' row. For any other count, the party arrays keep the zeros set at the top of the
            ' pass, and DISC1 and DISC2 keep the product-discount values.
            If dtExciseAmount.Rows.Count = 1 Then
                For j = 0 To dtExciseAmount.Rows.Count - 1
                    strbatch = dtExciseAmount.Rows(j)("batchtoprint").ToString

                    ' batchtoprint may carry two percentages written as a+b. The first applies to
                    ' quantity times rate, and the second to what remains after the first. With
                    ' 10+5, quantity 4 and rate 50, the amounts are 200 × 10% = 20.00 and (200 −
                    ' 20) × 5% = 9.00. Text without a plus sign adds nothing.
                    If strbatch <> "" Then
                        pos = InStr(strbatch, "+")
                        If pos > 0 Then
                            gstper = Mid(strbatch, 1, pos - 1)
                            surper = Mid(strbatch, pos + 1)

                            truesur = 0
                            truesur = Format(dtExciseAmount.Rows(j)("Qtybilled").ToString * dtExciseAmount.Rows(j)("purchaserate").ToString * gstper / 100, "########0.00")
                            disc1amt = disc1amt + truesur

                            taxonb = 0
                            taxonb = Format(((dtExciseAmount.Rows(j)("Qtybilled").Value * dtExciseAmount.Rows(j)("purchaserate").ToString) - truesur) * surper / 100, "#########0.00")
                            disc2amt = disc2amt + taxonb
                        End If
                    End If

                    ' The pack list records each PRODPACK that differs from the previous line's,
                    ' separated by commas. With lines sorted by pno1, packs Strip, Strip, Box give
                    ' Strip,Box; a pack that reappears after a different one is listed again.
                    If prodpackflg = 0 Then
                        If prodpack1 <> dtExciseAmount.Rows(j)("PRODPACK").ToString And Not IsDBNull(dtExciseAmount.Rows(j)("PRODPACK").ToString) Then
                            If prodpack2 = "" Then
                                prodpack2 = prodpack2 + dtExciseAmount.Rows(j)("PRODPACK").Value
                            Else
                                prodpack2 = prodpack2 + "," + dtExciseAmount.Rows(j)("PRODPACK").Value
                            End If
                            prodpack1 = ""
                            prodpack1 = dtExciseAmount.Rows(j)("PRODPACK").Value
                        End If
                    End If
                    ' totlqtybilled is never reset between documents, so it ends as the
                    ' report-wide billed quantity written to TOTAL QTY on the grand total row.
                    totlqtybilled = totlqtybilled + dtExciseAmount.Rows(j)("qtybilled").Value

                    purtotamt1 = dtExciseAmount.Rows(j)("total").Value + dtExciseAmount.Rows(j)("excisecstamt").Value
                    ' discpur starts as the line's stored discount amount. Inside the component
                    ' loop it is recomputed for rate-based components and set to zero for
                    ' MRP-based ones, so the stored value survives only while taxonrate is none of
                    ' 1, 2 or 3.
                    discpur = dtExciseAmount.Rows(j)("discountamount").ToString

                    purasvat2 = 0
                    ' psur holds the line's tax name, which selects the taxplan components fetched
                    ' below.
                    psur = dtExciseAmount.Rows(j)("taxper").ToString

                    qtypuramt2 = dtExciseAmount.Rows(j)("qtybilled").ToString
                    qty1 = dtExciseAmount.Rows(j)("qtyfree").ToString
                    purchrate1 = dtExciseAmount.Rows(j)("purchaserate").ToString
                    prdiscper = dtExciseAmount.Rows(j)("discountper").ToString
                    ' The original MRP is used when it is non-zero; otherwise the current mrp is
                    ' taken. mrp2 is the base for the MRP-based tax components.
                    oldmrp = 0
                    oldmrp = dtExciseAmount.Rows(j)("orgmrp").ToString
                    If oldmrp <> 0 Then
                        mrp2 = oldmrp
                    Else
                        mrp2 = dtExciseAmount.Rows(j)("mrp").ToString
                    End If

                    ' addexc is the per-unit excise plus CST suffered. Rate-based components add
                    ' it, multiplied by the billed quantity, to their base.
                    addexc = dtExciseAmount.Rows(j)("Excise").Value + dtExciseAmount.Rows(j)("CstSuffered").ToString
                    ' Free goods are valued at the line's own rate, read before MR_GetSaleRate
                    ' replaces it: 2 free units at rate 30 add 60.00. The sum is shown in FREE VAL
                    ' and reset after each document.
                    gstFreevalue = gstFreevalue + (purchrate1 * qty1)

                    ' Fetches the tax components for the line's tax name. Each row is a taxplan
                    ' entry joined to its account party, with that party's GSTTYPE from
                    ' taxplanstructure when one exists. The rows are taken in orderby sequence,
                    ' which matters because later components can build on tax gathered by earlier
                    ' ones.
                    qry = "select distinct taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & LTrim(RTrim(psur)) & "' order by orderby"
                    count1 = pmsFillTable(qry, cn)
                    dg.Rows.Add()

                    amount22 = 0
                    ' actualrate is read through Val, so a blank value gives 0. The rate used by
                    ' every component below is whatever MR_GetSaleRate returns, given this actual
                    ' rate, the line's purchase rate and the component rows.
                    If Not IsDBNull(dtExciseAmount.Rows(j)("actualrate").ToString) Then amount22 = Val(dtExciseAmount.Rows(j)("actualrate").ToString)
                    purchrate1 = MR_GetSaleRate(amount22, dtExciseAmount.Rows(j)("purchaserate").ToString, count1)

                    ' Per-line running values restart here. qty2 gathers the added tax of the
                    ' components processed so far, and truetax keeps the first non-zero running
                    ' tax. purasvat2 is a running tax figure used as a base by surcharge
                    ' components, and amt2 and trueexcise hold the taxable amount and tax of the
                    ' latest component.
                    If count1.Rows.Count > 0 Then
                        trueexcise = 0
                        amt2 = 0
                        truediscper = 0
                        qty2 = 0
                        truetax = 0
                        truetot = 0
                        purasvat2 = 0
                        purasvat1 = 0
                        ' Components are applied one after another. qty2, purasvat2, truetax and
                        ' avatp carry over from one component to the next within a line, and
                        ' restart for the next line.
                        For rningIndex As Integer = 0 To count1.Rows.Count - 1
                            purasvat1 = purasvat1 + qty2
                            ' Component settings read as numbers. taxsur 3 subtracts its share,
                            ' taxsur 2 takes an earlier tax figure as its base, and other values
                            ' add tax on the goods value. afterbefore decides whether the line
                            ' discount is deducted first, and taxonrate picks the base. taxonfree
                            ' decides whether free quantity counts, calculateon whether earlier
                            ' tax joins the base, and lessperonamt gives a percentage abatement.
                            plus = count1.Rows(rningIndex)("taxsur").ToString
                            BrfAftr = count1.Rows(rningIndex)("afterbefore").ToString
                            taxon = count1.Rows(rningIndex)("taxonrate").ToString
                            taxonfree = count1.Rows(rningIndex)("taxonfree").ToString
                            calOn = count1.Rows(rningIndex)("calculateon").ToString
                            PershPlus = count1.Rows(rningIndex)("lessperonamt").ToString
                            ' taxonrate 1 taxes rate times billed quantity, plus free quantity
                            ' when taxonfree is non-zero; its discount is the discountper share of
                            ' that value unless discprche is positive. taxonrate 2 taxes MRP times
                            ' quantity with no discount. taxonrate 3 takes MRP with the
                            ' component's own percent backed out: MRP 112, quantity 10 and 12%
                            ' give 100/112 × 1120 = 1000.
                            If taxon = 1 Then
                                If taxonfree = 0 Then
                                    taxbase = purchrate1 * qtypuramt2
                                    qtypur = purchrate1 * qtypuramt2
                                Else
                                    taxbase = purchrate1 * (qtypuramt2 + qty1)
                                    qtypur = purchrate1 * (qtypuramt2 + qty1)
                                End If
                                If discprche > 0 Then
                                    discpur = discprche
                                Else
                                    discpur = Format(qtypur * prdiscper / 100, "#########0.00")
                                End If
                            ElseIf taxon = 2 Then
                                If taxonfree = 0 Then
                                    taxbase = mrp2 * qtypuramt2
                                Else
                                    taxbase = mrp2 * (qtypuramt2 + qty1)
                                End If
                                discpur = 0
                            ElseIf taxon = 3 Then
                                If taxonfree = 0 Then
                                    taxbase = (100 / (100 + Val(count1.Rows(rningIndex)("percent").ToString))) * mrp2 * qtypuramt2
                                Else
                                    taxbase = (100 / (100 + Val(count1.Rows(rningIndex)("percent").ToString))) * mrp2 * (qtypuramt2 + qty1)
                                End If
                                discpur = 0
                            End If
                            ' Unless calculateon is 2, the tax gathered by earlier components is
                            ' added to the base, so components compound. A 5% component on 1000
                            ' leaves qty2 at 50, and a following component with calculateon 1 is
                            ' computed on 1050.
                            If calOn = 2 Then
                                taxbase = taxbase
                            Else
                                taxbase = taxbase + qty2
                            End If
                            ' A non-zero lessperonamt reduces the base by that percentage: a value
                            ' of 10 turns a base of 1000 into 900. Excise is added after this
                            ' reduction, and only for rate-based components.
                            If Not PershPlus = 0 Then taxbase = taxbase - (taxbase * PershPlus / 100)
                            If taxon = 1 Then
                                If Not addexc = 0 Then taxbase = taxbase + (addexc * qtypuramt2)
                            End If
                            If ROF > 0 Then
                                discpur = discpur - (discpur * ROF / 100)
                            End If
                            trueexcise = 0
                            taxamt = taxbase
                            truetot = taxamt
                            ' A component with a negative percent is skipped entirely, party
                            ' matching included, so it adds nothing to any column.
                            If Val(count1.Rows(rningIndex)("percent").ToString) >= 0 Then

                                ' With taxsur 2, the amount the percent applies to is no longer
                                ' the goods value. It becomes truetax when calculateon is 2, and
                                ' the running purasvat2 otherwise.
                                If count1.Rows(rningIndex)("taxsur").ToString = 2 Then
                                    If calOn = 2 Then
                                        truetot = truetax
                                    Else
                                        truetot = purasvat2
                                    End If
                                End If
                                If count1.Rows(rningIndex)("afterbefore").ToString = 1 Then
                                    cellbase = truetot - discpur
                                Else
                                    cellbase = truetot
                                End If
                                ' With afterbefore 1, the percent applies to the amount less the
                                ' line discount. A taxsur 3 component subtracts that share from
                                ' taxamt and records it in Ress. Any other component adds it,
                                ' setting trueexcise to the tax and amt2 to the discounted amount.
                                ' With 1000, a discount of 50 and 5%, the tax is 47.50 on 950 and
                                ' taxamt becomes 1047.50.
                                If count1.Rows(rningIndex)("afterbefore").ToString = 1 Then
                                    If count1.Rows(rningIndex)("taxsur").ToString = 3 Then
                                        avatp = purasvat2 - avatp + ((truetot - discpur) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        Ress = Ress + ((truetot - discpur) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        taxamt = taxamt - ((truetot - discpur) * count1.Rows(rningIndex)("percent").ToString) / 100
                                    Else
                                        purasvat2 = purasvat2 - avatp + ((truetot - discpur) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        qty2 = qty2 + ((truetot - discpur) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        trueexcise = ((truetot - discpur) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        taxamt = taxamt + (truetot - discpur) * count1.Rows(rningIndex)("percent").ToString / 100
                                        amt2 = truetot - discpur
                                    End If
                                Else
                                    ' For any other afterbefore value, added components apply the
                                    ' percent to the full amount and set amt2 to it: 5% on 1000
                                    ' gives 50 on 1000. taxsur 3 components still deduct the
                                    ' discount first, exactly as in the branch above.
                                    If count1.Rows(rningIndex)("taxsur").ToString = 3 Then
                                        avatp = purasvat2 - avatp + ((truetot - discpur) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        Ress = Ress + ((truetot - discpur) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        taxamt = taxamt - ((truetot - discpur) * count1.Rows(rningIndex)("percent").ToString) / 100
                                    Else
                                        purasvat2 = purasvat2 - avatp + ((truetot) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        qty2 = qty2 + ((truetot) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        trueexcise = ((truetot) * count1.Rows(rningIndex)("percent").ToString) / 100
                                        taxamt = taxamt + (truetot) * count1.Rows(rningIndex)("percent").ToString / 100
                                        amt2 = truetot
                                    End If
                                End If

                                ' truetax is fixed at the first non-zero running tax of the line.
                                ' Later surcharge components with calculateon 2 use it as their
                                ' base.
                                If truetax = 0 Then truetax = qty2
                                If count1.Rows(rningIndex)("taxsur").ToString = 1 Then
                                    truetot = taxamt
                                ElseIf count1.Rows(rningIndex)("taxsur").ToString = 3 Then
                                    truetot = taxamt
                                End If
                                ' Looks up the name of the component's account party, so the
                                ' component can be matched by name against the report's tax
                                ' parties.
                                dtPartyModi = pmsFillTable("select Pname from party where pcode=" & count1.Rows(rningIndex)("account").ToString, cn)

                                ' ind restarts at 1 and advances once per report party during the
                                ' scan. When a name matches, ind is that party's slot, and its
                                ' five columns receive this component's figures.
                                nval = 0
                                ind = 1
                                If dtParty.Rows.Count > 0 Then
                                    For pidx As Integer = 0 To dtParty.Rows.Count - 1
                                        If dtPartyModi.Rows(i)("pname").ToString = dtParty.Rows(pidx)("pname").ToString Then
                                            ' GST bucketing runs only when tax structures exist. A
                                            ' test on GSTTYPE routes the rounded tax into buckets.
                                            ' gstTaxableVal4, 3 and 18 fill the document row's
                                            ' last three figures and are cleared after each
                                            ' document, while exclusrgst_p, totpurgst and
                                            ' gstTaxableVal6 keep sums for the grand total row.
                                            If dt.Rows(i)("mr").ToString > 0 Then
                                                If IsDBNull(count1.Rows(rningIndex)("GSTTYPE").ToString) = 0 Then
                                                    gstTaxableVal3 = Val(gstTaxableVal3) + Val(Format(Val(trueexcise), "########0.00"))
                                                    totpurgst = Val(totpurgst) + Val(Format(Val(trueexcise), "########0.00"))
                                                ElseIf IsDBNull(count1.Rows(rningIndex)("GSTTYPE").ToString) = 1 Then
                                                    gstTaxableVal18 = Val(gstTaxableVal18) + Val(Format(Val(trueexcise), "########0.00"))
                                                    gstTaxableVal6 = Val(gstTaxableVal6) + Val(Format(Val(trueexcise), "########0.00"))
                                                ElseIf IsDBNull(count1.Rows(rningIndex)("GSTTYPE").ToString) = 2 Then
                                                    gstTaxableVal4 = Val(gstTaxableVal4) + Val(Format(Val(trueexcise), "########0.00"))
                                                    exclusrgst_p = Val(exclusrgst_p) + Val(Format(Val(trueexcise), "########0.00"))
                                                ElseIf IsDBNull(count1.Rows(rningIndex)("GSTTYPE").ToString) = 4 Then
                                                    gstTaxableValN = Val(gstTaxableValN) + Val(Format(Val(trueexcise), "########0.00"))
                                                    totpurgstN = Val(totpurgstN) + Val(Format(Val(trueexcise), "########0.00"))
                                                End If
                                            End If
                                            ' Each matching component adds its tax and taxable
                                            ' amount at three levels: the document (row arrays),
                                            ' the report (grand arrays) and the item arrays.
                                            ' rowTax adds the tax rounded to two decimals, whereas
                                            ' grandTax adds it unrounded. A tax of 0.333 in two
                                            ' documents therefore shows 0.33 in each row but 0.67
                                            ' in the grand total.
                                            rowTax(ind) = rowTax(ind) + Format(Val(trueexcise), "########0.00")
                                            grandTax(ind) = grandTax(ind) + Val(trueexcise)
                                            itemtax(ind) = itemtax(ind) + Val(trueexcise)
                                            rowTaxable(ind) = rowTaxable(ind) + Val(amt2)
                                            grandTaxable(ind) = grandTaxable(ind) + Val(amt2)
                                            itemamt(ind) = itemamt(ind) + Val(amt2)
                                            partyno = ind
                                            ' trueamt22 is the document's ON AMT(T). Depending on
                                            ' which GSTTYPE branch is taken, the component's
                                            ' taxable amount is either added or skipped.
                                            ' trueamt22tot runs the same sum across the whole
                                            ' report.
                                            If dt.Rows(i)("mr").ToString > 0 Then
                                                If IsDBNull(count1.Rows(rningIndex)("GSTTYPE").ToString) = 0 Then
                                                    trueamt22 = trueamt22 + 0
                                                    trueamt22tot = trueamt22tot + 0
                                                ElseIf IsDBNull(count1.Rows(rningIndex)("GSTTYPE").ToString) = 2 Then
                                                    trueamt22 = trueamt22 + Val(amt2)
                                                    trueamt22tot = trueamt22tot + Val(amt2)
                                                ElseIf IsDBNull(count1.Rows(rningIndex)("GSTTYPE").ToString) = 4 Then
                                                    trueamt22 = trueamt22 + 0
                                                    trueamt22tot = trueamt22tot + 0
                                                Else
                                                    trueamt22 = trueamt22 + Val(amt2)
                                                    trueamt22tot = trueamt22tot + Val(amt2)
                                                End If
                                            End If
                                            ' The party's value, its net value (total plus
                                            ' excisecstamt less discountamount) and its quantity
                                            ' come from the detail row. The taxable-plus-tax sums
                                            ' grow by amt2 plus the tax: 950 taxed at 47.50 adds
                                            ' 997.50.
                                            rowTotal(ind) = rowTotal(ind) + dtExciseAmount.Rows(i)("total").ToString
                                            grandTotal(ind) = grandTotal(ind) + dtExciseAmount.Rows(i)("total").Value
                                            itemtotal(ind) = itemtotal(ind) + dtExciseAmount.Rows(i)("total").Value
                                            rowNet(ind) = rowNet(ind) + (dtExciseAmount.Rows(i)("total").Value + dtExciseAmount.Rows(i)("excisecstamt").Value) - dtExciseAmount.Rows(i)("discountamount").Value
                                            grandNet(ind) = grandNet(ind) + (dtExciseAmount.Rows(i)("total").Value + dtExciseAmount.Rows(i)("excisecstamt").Value) - dtExciseAmount.Rows(i)("discountamount").Value
                                            itemnet(ind) = itemnet(ind) + (dtExciseAmount.Rows(i)("total").Value + dtExciseAmount.Rows(i)("excisecstamt").Value) - dtExciseAmount.Rows(i)("discountamount").Value
                                            rowQty(ind) = rowQty(ind) + dtExciseAmount.Rows(i)("qtybilled").Value
                                            rowTaxTot(ind) = rowTaxTot(ind) + amt2 + Val(trueexcise)
                                            grandTaxTot(ind) = grandTaxTot(ind) + amt2 + Val(trueexcise)
                                            itemtotamt(ind) = itemtotamt(ind) + amt2 + Val(trueexcise)
                                        End If
                                        ind = ind + 1
                                        dtParty.Rows.Add()
                                    Next
                                End If
                            End If
                            count1.Rows.Add()
                        Next
                    End If
                    dtExciseAmount.Rows.Add()
                Next
            End If
            ''Tax
            If dtParty.Rows.Count > 0 Then
                ' When a tax party exists and the line carried an a+b batch string, DISC1 and
                ' DISC2 are replaced by the two derived amounts, which also feed columns 13 and 14
                ' of the grand total row. Otherwise the document's product discount is added to
                ' the column 13 total.
                If strbatch <> "" Then
                    dg.Rows(i).Cells(13).Value = Format(disc1amt, "########0.00")
                    dg.Rows(i).Cells(14).Value = Format(disc2amt, "########0.00")
                    exclusrdisc_p = exclusrdisc_p + disc1amt
                    cdisc_p1 = cdisc_p1 + disc1amt
                    exclusrfrei_p = exclusrfrei_p + disc2amt
                    frei_p1 = frei_p1 + disc2amt
                Else
                    exclusrdisc_p = exclusrdisc_p + Format(dtItems.Rows(i)("proddis").ToString, "########0.00")
                    cdisc_p1 = cdisc_p1 + Format(dtItems.Rows(i)("proddis").ToString, "########0.00")
                End If
            End If
            '' FREE VALUE
            dg.Rows(i).Cells(18).Value = Format(gstFreevalue, "########0.00")
            freev_p = freev_p + gstFreevalue
            grandfreevalue = grandfreevalue + gstFreevalue
            gstFreevalue = 0

            '' Pur/Sale Value
            cellbase = 18
            ' Party groups are written from column 19 (cellbase 18 plus colno 1) with a stride of
            ' five. With two tax parties, the first group fills columns 19 to 23 and the second 24
            ' to 28. Each party's rounded tax is also added to trueamt2, which becomes the
            ' document's TAX(T).
            colno = 1
            partyno = colno
            Do While partyno <= ind
                dg.Rows(i).Cells(cellbase + colno).Value = Format(rowTotal(partyno), "########0.00")
                dg.Rows(i).Cells(cellbase + colno + 1).Value = Format(rowNet(partyno), "########0.00")
                dg.Rows(i).Cells(cellbase + colno + 2).Value = Format(rowTaxable(partyno), "########0.00")
                dg.Rows(i).Cells(cellbase + colno + 3).Value = Format(rowTax(partyno), "########0.00")
                dg.Rows(i).Cells(cellbase + colno + 4).Value = Format(rowTaxTot(partyno), "########0.00")
                If Not IsDBNull(rowTax(partyno)) Then
                    trueamt2 = trueamt2 + Format(Val(rowTax(partyno)), "########0.00")
                    trueamt2tot = trueamt2tot + Format(Val(rowTax(partyno)), "########0.00")
                End If
                partyno = partyno + 1
                colno = colno + 5
            Loop
            ' colno steps back one group, and the trailing cells are then written left to right:
            ' cash discount, freight, other adjustment, round off, gross, remarks, ON AMT(T),
            ' TAX(T), their sum, billed quantity and product packs. One cell is passed over before
            ' the three GST bucket values.
            colno = colno - 5
            dg.Rows(i).Cells(cellbase + colno).Value = Format(dtItems.Rows(i)("cashdiscountamount").ToString, "########0.00")
            colno = colno + 1
            ' cdisc_p, frei_p, oadj_p and ronof_p are the report sums of these four document
            ' fields that the grand total row shows. Each field is rounded to two decimals before
            ' it is added.
            cdisc_p = cdisc_p + Format(dtItems.Rows(i)("cashdiscountamount").ToString, "########0.00")
            CDISCAMY = CDISCAMY + Format(dtItems.Rows(i)("cashdiscountamount").ToString, "########0.00")

            dg.Rows(i).Cells(cellbase + colno).Value = Format(dtItems.Rows(i)("frieght").ToString, "########0.00")
            colno = colno + 1
            frei_p = frei_p + Format(dtItems.Rows(i)("frieght").ToString, "########0.00")
            FRICAMY = FRICAMY + Format(dtItems.Rows(i)("frieght").ToString, "########0.00")

            dg.Rows(i).Cells(cellbase + colno).Value = Format(dtItems.Rows(i)("otheradj").ToString, "########0.00")
            colno = colno + 1
            oadj_p = oadj_p + Format(dtItems.Rows(i)("otheradj").ToString, "########0.00")
            OtherAdjAmy = OtherAdjAmy + Format(dtItems.Rows(i)("otheradj").ToString, "########0.00")
            dg.Rows(i).Cells(cellbase + colno).Value = Format(dtItems.Rows(i)("roundedoff").ToString, "########0.00")
            colno = colno + 1
            ronof_p = ronof_p + Format(dtItems.Rows(i)("roundedoff").ToString, "########0.00")
            RoundAmy = RoundAmy + Format(dtItems.Rows(i)("roundedoff").ToString, "########0.00")
            dg.Rows(i).Cells(cellbase + colno).Value = Format(dtItems.Rows(i)("gross").ToString, "########0.00")
            colno = colno + 1
            dg.Rows(i).Cells(cellbase + colno).Value = dtItems.Rows(i)("remarks").ToString
            colno = colno + 1
            dg.Rows(i).Cells(cellbase + colno).Value = trueamt22
            colno = colno + 1
            dg.Rows(i).Cells(cellbase + colno).Value = Format(trueamt2, "########0.00")
            colno = colno + 1
            ' The taxable amount plus its tax: for a document with 950 taxable and 47.50 tax, this
            ' cell shows 997.50.
            dg.Rows(i).Cells(cellbase + colno).Value = Format(trueamt22 + trueamt2, "########0.00")
            colno = colno + 1
            dg.Rows(i).Cells(cellbase + colno).Value = MaxRecCnt
            colno = colno + 1
            dg.Rows(i).Cells(cellbase + colno).Value = prodpack2
            colno = colno + 1

            colno = colno + 1
            dg.Rows(i).Cells(cellbase + colno).Value = Format(Val(gstTaxableVal4), "########0.00")
            exciseTot = exciseTot + gstTaxableVal4
            colno = colno + 1
            dg.Rows(i).Cells(cellbase + colno).Value = Format(Val(gstTaxableVal3), "########0.00")
            exciseVat = exciseVat + gstTaxableVal3
            colno = colno + 1
            dg.Rows(i).Cells(cellbase + colno).Value = Format(Val(gstTaxableVal18), "########0.00")
            exciseSGST = exciseSGST + gstTaxableVal18

            ' The per-document GST buckets and the ON AMT and TAX figures are cleared once they
            ' have been written and summed, so the next document starts from zero. taxontot,
            ' totalonamt, totaltaxamt and the excise totals keep running.
            gstTaxableVal4 = 0
            gstTaxableVal3 = 0
            gstTaxableVal18 = 0
            taxontot = taxontot + Format(trueamt22 + trueamt2, "########0.00")
            grandtaxontot = grandtaxontot + Format(trueamt22 + trueamt2, "########0.00")
            totalonamt = totalonamt + trueamt22
            totaltaxamt = totaltaxamt + trueamt2
            trueamt22 = 0
            trueamt2 = 0
            ' gross_p1 sums each document's gross, rounded to two decimals, for the grand total's
            ' gross cell.
            gross_p1 = gross_p1 + Format(dtItems.Rows(i)("gross").ToString, "########0.00")
            grandgrosstot = grandgrosstot + Format(dtItems.Rows(i)("gross").ToString, "########0.00")
            dg.Rows.Add()
        Next

        '' GRAND TOTAL
        i = i + 1
        ' After the loop, i equals the document count, and the line above moves one row further.
        ' With three documents on rows 0 to 2, the totals land on row 4 and row 3 stays blank. The
        ' label carries the document count held in grandinvno.
        dg.Rows(i).Cells(1).Value = "G. Total: " & grandinvno
        dg.Rows(i).Cells(11).Value = Format(stot_p, "########0.00")
        dg.Rows(i).Cells(12).Value = Format(omrtotpurval, "########0.00")
        dg.Rows(i).Cells(13).Value = Format(exclusrdisc_p, "########0.00")
        dg.Rows(i).Cells(14).Value = Format(exclusrfrei_p, "########0.00")
        dg.Rows(i).Cells(15).Value = Format(gross_p, "########0.00")
        dg.Rows(i).Cells(16).Value = Format(TOTALAFTER, "########0.00")
        dg.Rows(i).Cells(17).Value = Format(grandexcise, "########0.00")
        dg.Rows(i).Cells(18).Value = Format(freev_p, "########0.00")

        '' TAX
        colno = 1
        ' The per-party grand groups use the same five-column stride as the document rows,
        ' starting at column 19. cellbase is still 18 from the last document, and one group is
        ' written per tax party.
        partyno = 1
        For cnt As Integer = 0 To dtParty.Rows.Count - 1
            dg.Rows(i).Cells(cellbase + colno).Value = Format(grandTotal(partyno), "########0.00")
            dg.Rows(i).Cells(cellbase + colno + 1).Value = Format(grandNet(partyno), "########0.00")
            dg.Rows(i).Cells(cellbase + colno + 2).Value = Format(grandTaxable(partyno), "########0.00")
            dg.Rows(i).Cells(cellbase + colno + 3).Value = Format(grandTax(partyno), "########0.00")
            dg.Rows(i).Cells(cellbase + colno + 4).Value = Format(grandTaxTot(partyno), "########0.00")
            dg.Rows.Add()
            colno = colno + 5
            partyno = partyno + 1
        Next
        '' Cash and other adjustments
        dg.Rows(i).Cells(colno + cellbase).Value = Format(cdisc_p, "########0.00")
        ' The trailing totals follow the last party group in the same order the document rows use.
        ' colno advances by two after gross, which leaves the narration column empty on the total
        ' row.
        colno = colno + 1
        dg.Rows(i).Cells(colno + cellbase).Value = Format(frei_p, "########0.00")
        colno = colno + 1
        dg.Rows(i).Cells(colno + cellbase).Value = Format(oadj_p, "########0.00")
        colno = colno + 1
        dg.Rows(i).Cells(colno + cellbase).Value = Format(ronof_p, "########0.00")
        colno = colno + 1
        dg.Rows(i).Cells(colno + cellbase).Value = Format(gross_p1, "########0.00")
        colno = colno + 2
        dg.Rows(i).Cells(colno + cellbase).Value = Format(totalonamt, "########0.00")
        colno = colno + 1
        dg.Rows(i).Cells(colno + cellbase).Value = Format(totaltaxamt, "########0.00")
        colno = colno + 1
        dg.Rows(i).Cells(colno + cellbase).Value = Format(taxontot, "########0.00")
        colno = colno + 1
        ' The report-wide billed quantity gathered across all documents' lines.
        dg.Rows(i).Cells(colno + cellbase).Value = totlqtybilled
        dg.Rows(i).Cells(dg.RowCount - 3).Value = Format(exclusrgst_p, "########0.00")
        dg.Rows(i).Cells(dg.RowCount - 2).Value = Format(totpurgst, "########0.00")
        dg.Rows(i).Cells(dg.RowCount - 1).Value = Format(gstTaxableVal6, "########0.00")
        dg.Rows(i).Cells(dg.RowCount - 1).Value = Format(gstTaxableVal6, "########0.00")

        ' Closes the connection shared by every query above; nothing after this point reads the
        ' database.
        cn.Close()

        ' Widths and left-aligned headers are set for the nineteen fixed columns only. The party
        ' groups and trailing columns keep the grid's default width and alignment.
        dg.Columns(0).Width = 100
        dg.Columns(1).Width = 150
        dg.Columns(2).Width = 150
        dg.Columns(3).Width = 150
        dg.Columns(4).Width = 150
        dg.Columns(5).Width = 150
        dg.Columns(6).Width = 100
        dg.Columns(7).Width = 100
        dg.Columns(8).Width = 100
        dg.Columns(9).Width = 100
        dg.Columns(10).Width = 150
        dg.Columns(11).Width = 150
        dg.Columns(12).Width = 150
        dg.Columns(13).Width = 150
        dg.Columns(14).Width = 150
        dg.Columns(15).Width = 150
        dg.Columns(16).Width = 150
        dg.Columns(17).Width = 150
        dg.Columns(18).Width = 150

        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(13).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(14).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(15).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(16).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(17).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(18).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

    End Sub

End Module
