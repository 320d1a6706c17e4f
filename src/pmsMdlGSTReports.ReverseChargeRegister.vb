' Builds a reverse-charge purchase register in a Windows Forms grid from an OleDb database,
' drawing records from purchase, voucher and journal reverse-charge detail tables whose tax plans
' post to a chosen set of tax accounts. MR_ReverseChargeReport passes the account list through
' MR_AccountCodeList and unions the selected sources into one record set. It then lays out fixed
' columns, five columns per tax account and a trailing block, and fills one grid row per record.
' For each record it reruns the record's tax plan rows to spread taxable amounts and tax across
' the account columns and the CGST, SGST, IGST and cess columns. Arrays indexed by an account's
' position in the account table carry the amounts per record and as running totals, and a final
' row holds the grand totals. One connection is opened at the start and used by every query until
' the totals are written.
Imports brimeRa.modMdlGSTFunctions
Imports brimeRa.mdlCommon
Imports brimeRa.modCommonDeclaration
Imports System.Transactions
Imports System.Data.OleDb
Imports System.IO.Compression
Imports Newtonsoft.Json


Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dg with the register. qtype picks which of the three sources are combined. P_tax is a
    ''' comma list of tax account codes. When Trtax is True, P_tax is replaced by the accounts found
    ''' on reverse-charge purchase detail in the date range. The grid is rebuilt from scratch on
    ''' every call.
    ''' </summary>
    Private Sub MR_ReverseChargeReport(ByVal frm1 As Object, ByVal dtMain As DataTable, ByVal dg As System.Windows.Forms.DataGridView, ByVal FromDate As Date, ByVal ToDate As Date, ByVal qtype As Integer, ByVal choicedate As String, ByVal P_tax As String, ByVal Trtax As Boolean, ByVal oninvdt As Boolean, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)
        ' With Resume Next, any runtime error in a statement moves execution to the next
        ' statement, so a failed lookup, conversion or cell index leaves that value unset and the
        ' report carries on instead of stopping.
        On Error Resume Next
        ' This single connection is opened once, passed to every pmsFillTable call below and
        ' closed only after the grand-total row is written.
        Dim D As New OleDb.OleDbConnection
        Call pmsOpenConnection(D)

        ' Unbinding first lets the rows and columns be cleared and then added by hand, which the
        ' whole report relies on because every cell is written by index.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim i As Integer = 0
        Dim qryStr As String = ""

        ' Counts the records written and is shown after the "G TOTAL : " label in the last row.
        Dim granttotal As Long = 0
        ' Date format string applied to the INV DATE and REC DT cells; dd/MM/yy is the fallback
        ' when no stored format is found.
        Dim Rdf As String = ""

        'Declarations: 
        Dim N3, N4, N5, N6 As String
        ' P_Account gathers account codes as a comma list when Trtax is True, and that list then
        ' replaces P_tax.
        Dim P_Account, P_Sp As String
        ' packs is the text written to the PRODUCT CODE column. tpackFlag remembers the last pack
        ' appended so that repeated consecutive packs are not added twice.
        Dim pack, tpackFlag, packs As String
        Dim bbate, conv1, conv2 As String
        Dim BatchToPrint As String
        Dim tmpsno, lastsno As String
        Dim pcode, j, na, itax As Integer, sno As String
        ' packFlag 1 means packs was preset and is kept for every record; 0 means packs is rebuilt
        ' per record from the detail rows.
        Dim packFlag, gqtyBill, LdampP, tbatchcode As Integer
        Dim tbq, countsno, tempPr, newsno, tnewloadg As Integer
        Dim newloadg, tcnt As Long
        ' Running totals for the grand-total row. Several are paired, such as gdisc1/gnpstot and
        ' gtdiscamt1/gtotaln9, and each member of a pair receives the same amounts.
        Dim gdisc1, gpstot1, gpstot, gnpstot, gtdis, gtdisc2, gtbef, gtbefex, gasw As Double
        Dim gtdiscamt1, gtotaln9, gdisc2, gtotaln8, gnetamount, gmo, gldisc As Double
        Dim gcdis, gnetp, gfre, gnetfre, gotherp, gnotadj, groundedoff, gnroundedoff, ggross, gtotaln As Double
        Dim gamtt, gamtt2, tValS, tValS2, tgamtt, ttValS, gtotamttax, gtotamttax2 As Double
        Dim gdisc, gnet, gpur, gtexfree, gless, gadd, gtax1, gtax2, gtax3, gtax4 As Double
        Dim Pmatm As Double
        Dim LAmt, LesAmt, gqty1 As Double
        Dim gval10, gdisc10, gbq10, gfq10, prat10, drate10, bpricwdly, bpric As Double, gtax10 As String
        Dim octaxamt, ocdays, vladtottaxr As Double
        ' Working values for one detail line's tax walk: trtc and ocdays sum the tax so far,
        ' obstaxamt is the current tax row's amount, chkTaxAmts its taxable base, and tupq the
        ' base the percent is applied to.
        Dim obstaxamt, chkTaxAmts, octxitc, trtc, otaxamt1, tupq, totTs, ograwstaxamt, tUndividedTaxAmt, tTax As Double
        Dim ptaxper, lgtax, itaxper, IitaxF, PTaxPer1, lesstaxper As Double
        Dim GRATE10, ZovTc, gstTP, taxonamt, lstax20, taxamt As Double

        ' ''''
        Dim CGST, SGST, IGST, cess As Double
        ' Report-wide GST totals that are never reset inside the loop, used for the last four
        ' cells of the grand-total row.
        Dim cgst15, sgst15, igst15, cess15 As Double
        Dim CGSTt, SGSTt, IGSTt, cesst As Double


        'for Bef Tax, Less, Sur & Other Tax
        Dim gpername() As Object
        Dim gpacno() As Object
        Dim gptpr() As Object
        Dim gptsuramt() As Object
        Dim gptsursub() As Object
        Dim gptsurtotamt() As Object
        Dim gptonamt() As Object
        Dim gpqty() As Object
        Dim gpnetpur() As Object
        Dim gpnetpurtot() As Object
        Dim gpnetpurall() As Object
        Dim gptafbef() As Object
        Dim gptcalc() As Object
        Dim gptpurval() As Object
        Dim gpontax() As Object
        Dim gpontaxtot() As Object
        Dim gpontaxall() As Object


        'Table Declarations 

        Dim dTbl As New System.Data.DataTable
        qryStr = ""
        Dim dtbleg As New DataTable, dtAcc, dtPar, dtIn, dtDet, dtTax As DataTable
        Dim cmdString As String = ""

        ' dtc is still 0 here; it only receives five times the tax-account count after the account
        ' query runs.
        Dim dtc As Integer
        Dim gtot(dtc + 31 + 3) As Object

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()


        'For TAXPLAN STRUCTURE 
        qryStr = "select count(structurename) as mr from taxplanstructure"
        dTbl = pmsFillTable(qryStr, D)

        dg.Rows.Add()

        ' Looks up the stored report date format; the branches below fall back to dd/MM/yy when
        ' none is available.
        qryStr = "select * from parameter2 where ucase(FieldName1)='REPORTDATEFORMAT'"
        dtbleg = pmsFillTable(qryStr, D)
        dg.Rows.Add()

        If dg.Rows.Count > 0 Then
            If dg.Rows(CInt("FiledValue2")).ToString <> "" Then
                Rdf = dg.Rows(CInt("FiledValue2")).ToString
            Else
                Rdf = "dd/MM/yy"
            End If
        Else
            Rdf = "dd/MM/yy"
        End If
        ' dtPar's LocalTaxName and CentralTaxName supply the headers of the two party tax-number
        ' columns.
        qryStr = "select medicinecode,LocalTaxName,CentralTaxName,tinreportword from parameter"
        dtPar = pmsFillTable(qryStr, D)
        dg.Rows.Add()
        ' Derives the account list from the data: the distinct tax plan accounts used on
        ' reverse-charge purchase detail whose purchase date lies between P_Dt1 and P_Dt2.
        If Trtax = True Then
            N3 = "select distinct taxplan.account as acc_cd from (purchase inner join purrevchargedetail on purchase.sno=purrevchargedetail.sno) inner join taxplan on purrevchargedetail.taxplan=taxplan.taxname where purchase.sdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# "
            N4 = "" 'Insert Concatenation
            N5 = "" 'GTGst Concatenation
            ' Each branch appends N4 or N5 only when they are non-empty, so with both empty every
            ' qtype other than 2 and 3 leaves N3 as the purchase query. qtype 2 replaces N3 with
            ' N4 unconditionally.
            If qtype = 7 Then
                If N4 <> "" And N5 <> "" Then
                    N3 = N3 & " union " & N4 & " union " & N5
                End If
            ElseIf qtype = 6 Then
                If N4 <> "" Then
                    N3 = N3 & " union " & N4
                End If
            ElseIf qtype = 5 Then
                If N5 <> "" Then
                    N3 = N3 & " union " & N5
                End If
            ElseIf qtype = 4 Then
                N3 = N3
            ElseIf qtype = 3 Then
                If N4 <> "" And N5 <> "" Then
                    N3 = N4 & " union " & N5
                End If
            ElseIf qtype = 2 Then
                N3 = N4
            ElseIf qtype = 1 Then
                If N5 <> "" Then
                    N3 = N5
                End If
            End If


            ' Builds P_Account row by row. For example, accounts 101 and 205 give "101,205".
            dtbleg = pmsFillTable(N3, D)
            dg.Rows.Add()
            P_Account = ""
            P_Sp = " "
            For i = 0 To dtbleg.Rows.Count - 1
                If P_Account = "" Then
                    P_Account = dtbleg.Rows(CInt("acc_cd")).ToString
                Else
                    P_Account = P_Account & "," & dtbleg.Rows(CInt("acc_cd")).ToString
                End If
            Next
            ' With no accounts there is nothing to report, so the user is told and the routine
            ' returns before any column is built.
            If P_Account = "" Then
                MsgBox("No Transaction Exist")
                Exit Sub
            End If

            ' The caller's P_tax is discarded in favour of the derived list.
            P_tax = ""
            P_tax = P_Account
        End If

        '''

        P_tax = MR_AccountCodeList(P_tax)

        ' P_tax here is the list returned by MR_AccountCodeList, so only integer codes appear
        ' inside these IN(...) lists.
        qryStr = "select count(*) as qq from party where accounttype=20 AND PARTY.PCODE IN(" & P_tax & ")"
        dtbleg = pmsFillTable(qryStr, D)
        dtbleg.Rows.Add()

        qryStr = "select count(*) as tt from purchase where (invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# )"
        dtIn = pmsFillTable(qryStr, D)
        dtbleg.Rows.Add()

        'To ensure Addition of colums
        dtc = dtbleg.Rows(0)("qq")
        ' Five columns per tax account, and the per-account arrays are sized from this. For
        ' example, 3 accounts give dtc 15 and arrays indexed 0 to 15, of which positions 1 to 4
        ' are touched.
        dtc = dtc * 5

        ' Ordered by pcode. This order fixes both the left-to-right order of the account column
        ' groups and the itax index each account gets in the arrays.
        qryStr = "select party.* from party where accounttype=20 AND PARTY.PCODE IN(" & P_tax & ") order by pcode"
        dtAcc = pmsFillTable(qryStr, D)
        dtbleg.Rows.Add()
        '''

        Dim sortstring As String = "order by revdate,invdate,invno"


        ' Each subquery lists the document numbers whose reverse-charge detail uses a tax plan
        ' posted to one of the listed accounts; the source queries keep only those documents.
        Dim strpurreversechargesno As String = "SELECT DISTINCT purrevchargedetail.sno FROM taxplan INNER JOIN purrevchargedetail ON taxplan.taxname = purrevchargedetail.taxplan WHERE  taxplan.account in (" & P_tax & ")"
        Dim strvoucherreversechargesno As String = "SELECT DISTINCT voucherrevchargedetail.sno FROM taxplan INNER JOIN voucherrevchargedetail ON taxplan.taxname = voucherrevchargedetail.taxplan WHERE  taxplan.account in (" & P_tax & ")"
        Dim strmjournalreversechargesno As String = "SELECT DISTINCT mjournalrevchargedetail.sno FROM taxplan INNER JOIN mjournalrevchargedetail ON taxplan.taxname = mjournalrevchargedetail.taxplan WHERE  taxplan.account in (" & P_tax & ")"

        ' Purchase source. Constants fill the columns that purchases lack so that all three
        ' sources line up column for column in a union. type defaults to PUR, and only products of
        ' category 0, 1 or none are kept.
        Dim strSalesType1 As String = "select distinct Purchase.sno,sdate,invno,invdate,purrevchargedetail.uidno,purrevchargedetail.revdate,purrevchargedetail.pno1,purrevchargedetail.productpos,pcode, purchase.ReverseChargeBasisAmount as gross,purrevchargedetail.total,0 AS kotamt,purrevchargedetail.discountamount AS proddis,0 AS frieght,remarks,0 AS roundedoff,iif(isnull(Purchase.type),'PUR',Purchase.type) as type,0 AS cashdiscountamount,0 AS exciseamt,0 AS otheradj,0 AS noitem,iif(purchase.invoicetype=1  , 'CASH' , 'CREDIT')  as invtype from ((purchase left join purrevchargedetail on purchase.sno=purrevchargedetail.sno) left join product on purrevchargedetail.pno1=product.pno1)  where (Product.gstProdCategory=0 or Product.gstProdCategory=1 or  Product.gstProdCategory is null) and revdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#   and  Purchase.sno in (" & strpurreversechargesno & ") "
        ' Voucher source. The voucher number doubles as sno and invno and its date as sdate and
        ' invdate. Only vouchers in state 2 are taken, with pcode taken from the Dr detail lines,
        ' and type defaults to VHR.
        Dim strSalesType2 As String = "select distinct voucher.mno as sno,voucher.mdate as sdate,voucher.mno as invno,voucher.mdate as invdate,voucherrevchargedetail.uidno,voucherrevchargedetail.revdate,voucherrevchargedetail.pno1,voucherrevchargedetail.productpos,voucherdetail.pcode,voucher.ReverseChargeBasisAmount as gross,voucherrevchargedetail.total ,0 as kotamt,voucherrevchargedetail.discountamount as proddis,0 as frieght,'' as remarks,voucher.revroundedoff as roundedoff,iif(isnull(voucher.type),'VHR',voucher.type) as type,0 as cashdiscountamount,0 as exciseamt,0 as otheradj,0 as noitem,''  as invtype from ((voucher left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno) left join ProductServe on voucherrevchargedetail.pno1=ProductServe.itemno)left join voucherdetail on voucher.mno=voucherdetail.mno  where (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and voucherdetail.acctype='Dr' and voucher.voucherstate=2  and   revdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#   and  voucher.mno in (" & strvoucherreversechargesno & ") "
        ' Journal source, shaped like the voucher one, with pcode from the DR detail lines and
        ' type fixed as MJRL.
        Dim strSalesType3 As String = "select distinct mjournal.mno as sno,mjournal.mdate as sdate,mjournal.mno as invno,mjournal.mdate as invdate,mjournalrevchargedetail.uidno,mjournalrevchargedetail.revdate,mjournalrevchargedetail.pno1,mjournalrevchargedetail.productpos,mjournaldetail.pcode,mjournal.ReverseChargeBasisAmount as gross,mjournalrevchargedetail.total ,0 as kotamt,mjournalrevchargedetail.discountamount as proddis,0 as frieght,'' as remarks,mjournal.revroundedoff as roundedoff,'MJRL' as type,0 as cashdiscountamount,0 as exciseamt,0 as otheradj,0 as noitem,''  as invtype from ((mjournal left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno) left join ProductServe on mjournalrevchargedetail.pno1=ProductServe.itemno)left join mjournaldetail on mjournal.mno=mjournaldetail.mno  where mjournaldetail.acctype='DR'  and (ProductServe.gstProdCategory=0 or ProductServe.gstProdCategory=1 or  ProductServe.gstProdCategory is null) and  revdate between #" & P_Dt1 & "# and #" & P_Dt2 & "#   and  mjournal.mno in (" & strmjournalreversechargesno & ") "
        ' qtype selects the sources: 7 all three, 6 purchase and voucher, 5 purchase and journal,
        ' 4 purchase only, 3 voucher and journal, 2 voucher only, 1 journal only. Every choice
        ' except 6 uses UNION ALL, so duplicate rows across sources are kept.
        If qtype = 7 Then
            N6 = strSalesType1 & " union all " & strSalesType2 & " union all " & strSalesType3 & " order by revdate,invdate,invno"
        ElseIf qtype = 6 Then
            ' Plain UNION here removes rows identical in every column between the purchase and
            ' voucher sets.
            N6 = strSalesType1 & " union " & strSalesType2 & " order by revdate,uidno,invdate,invno"
        ElseIf qtype = 5 Then
            N6 = strSalesType1 & " union all " & strSalesType3 & " order by revdate,uidno,invdate,invno"
        ElseIf qtype = 4 Then
            N6 = strSalesType1 & " order by revdate,uidno,invdate,invno"
        ElseIf qtype = 3 Then
            N6 = strSalesType2 & " union all " & strSalesType3 & " order by revdate,uidno,invdate,invno"
        ElseIf qtype = 2 Then
            N6 = strSalesType2 & " order by revdate,uidno,voucher.mdate,voucher.mno"
        ElseIf qtype = 1 Then
            N6 = strSalesType3 & " order by revdate,uidno,mjournal.mdate,mjournal.mno"
        End If

        ' An empty record set ends the routine with a message before any column or row is created.
        dtbleg = pmsFillTable(N6, D)
        If dtbleg.Rows.Count > 0 Then
        Else
            MsgBox("No Record Found!!")
            Exit Sub
        End If

        ' There are 20 fixed columns at indices 0 to 19. Their keys skip "6", but cells are always
        ' addressed by index, so the NAME column is cell 5, ADDRESS cell 6, CITY cell 7, and so
        ' on.
        dg.Columns.Add("0", "SELF INV NO")
        dg.Columns.Add("1", "INV NO")
        dg.Columns.Add("2", "INV DATE")
        dg.Columns.Add("3", "REC NO")
        dg.Columns.Add("4", "REC DT")
        dg.Columns.Add("5", "NAME")
        dg.Columns.Add("7", "ADDRESS")
        dg.Columns.Add("8", "CITY")
        dg.Columns.Add("9", "INV TYPE")
        dg.Columns.Add("10", "DL NO")
        ' Cells 10 and 11 hold the party's bstno and cstno under these two header names.
        dg.Columns.Add("11", dtPar.Rows(0)("LocalTaxname"))
        dg.Columns.Add("12", dtPar.Rows(0)("CentralTaxName"))
        dg.Columns.Add("13", "STOCK TRS")
        dg.Columns.Add("14", "PURCHASE")
        dg.Columns.Add("15", "DISC1")
        dg.Columns.Add("16", "DISC2")
        dg.Columns.Add("17", "TOT DISC")
        dg.Columns.Add("18", "TOTAL")
        dg.Columns.Add("19", "EXS & OT")
        dg.Columns.Add("20", "FREE VAL")
        If dtbleg.Rows.Count > 0 Then
            ' One group of five columns per tax account, in dtAcc order: PUR VAL, NET PUR, ON AMT,
            ' the tax amount headed by the account name, and ON AMT plus tax. Account k starts at
            ' index 20 + 5(k-1).
            For Each r As DataRow In dtAcc.Rows
                i = i + 1
                dg.Columns.Add("i", "PUR VAL")
                i = i + 1
                dg.Columns.Add("i", "NET PUR")
                i = i + 1
                dg.Columns.Add("i", "ON AMT")
                i = i + 1
                dg.Columns.Add("i", r("Pname"))
                i = i + 1
                dg.Columns.Add("ON AMT+", r("Pname"))
            Next
        End If
        ' 16 trailing columns follow the account groups. With 2 accounts they occupy indices 30 to
        ' 45, and the last four are always the GST columns.
        i = i + 1
        dg.Columns.Add("i", "CASH DISC")
        i = i + 1
        dg.Columns.Add("i", "FREIGHT/OTHER ADJ")
        i = i + 1
        dg.Columns.Add("i", "OTHER ADJ")
        i = i + 1
        dg.Columns.Add("i", "ROUND OFF")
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
        dg.Columns.Add("i", "PUR TYPE")
        i = i + 1
        dg.Columns.Add("i", "CGST")
        i = i + 1
        dg.Columns.Add("i", "SGST")
        i = i + 1
        dg.Columns.Add("i", "IGST")
        i = i + 1
        dg.Columns.Add("i", "CESS")
        ' This is the first grid row that can actually be added, because columns now exist; it
        ' becomes row 0 for the first record.
        dg.Rows.Add()

        ' packs starts empty; a non-empty medicinecode value presets it and sets packFlag so it
        ' stays fixed for all records.
        tpackFlag = ""
        packs = ""
        packFlag = 0
        If IsDBNull(dtbleg.Rows(i)("medicinecode").Value) = False Then
            If Len(dtbleg.Rows(i)("medicinecode").Value) > 0 Then
                packs = LTrim(RTrim(dtbleg.Rows(i)("medicinecode").Value))
                packFlag = 1
            End If
        End If

        ' Sized from dtc, which is always at least one more than the account count when any
        ' account exists, so index count+1, reached by the column-writing loop below, is in range.
        ReDim gpername(dtc)
        ReDim gpacno(dtc)
        ReDim gptpr(dtc)
        ReDim gptsuramt(dtc)
        ReDim gptsursub(dtc)
        ReDim gptsurtotamt(dtc)
        ReDim gptonamt(dtc)
        ReDim gpqty(dtc)
        ReDim gpnetpur(dtc)
        ReDim gpnetpurtot(dtc)
        ReDim gpnetpurall(dtc)
        ReDim gptafbef(dtc)
        ReDim gptcalc(dtc)
        ReDim gptpurval(dtc)
        ReDim gpontax(dtc)
        ReDim gpontaxtot(dtc)
        ReDim gpontaxall(dtc)

        ' All report totals start at zero. The per-record accumulators are reset inside the loop
        ' instead.
        i = 1
        na = 0
        pack = ""
        gtotamttax = 0
        gtax4 = 0
        gtotaln = 0
        gdisc1 = 0
        gpstot1 = 0
        gtax3 = 0
        gtax2 = 0
        gtax1 = 0
        gtdisc2 = 0
        groundedoff = 0
        gcdis = 0
        gotherp = 0
        gasw = 0
        gfre = 0
        gtdiscamt1 = 0
        gdisc2 = 0
        gtdis = 0
        gadd = 0
        gpstot = 0
        gnpstot = 0
        gtotaln9 = 0
        gtotaln8 = 0
        gless = 0
        gtbef = 0
        gtbefex = 0
        gldisc = 0
        gnetp = 0
        gnetfre = 0
        gnotadj = 0
        gnroundedoff = 0
        ggross = 0
        gtexfree = 0
        gpur = 0
        gtotamttax2 = 0
        gdisc = 0
        tmpsno = ""
        gnet = 0
        tcnt = 0
        lastsno = ""

        ' One pass per record. Each pass writes grid row i and ends by adding the row that the
        ' next pass, or the grand-total row, writes into.
        For i = 0 To dtbleg.Rows.Count - 1
            granttotal = granttotal + 1
            countsno += 1
            newsno = newsno + 1
            newloadg = i
            ' itax ends this reset at account count + 1, and the later column loop runs up to that
            ' value.
            itax = 1
            If dtbleg.Rows.Count > 0 Then
                For na = 0 To dtAcc.Rows.Count - 1
                    ' Only the per-record arrays are cleared here; the running arrays keep growing
                    ' across records for the total row.
                    gpername(itax) = dtAcc.Rows(na)("pname")
                    gpacno(itax) = 0
                    gptsursub(itax) = 0
                    gpnetpur(itax) = 0
                    gpqty(itax) = 0
                    gptafbef(itax) = 0
                    gpontax(itax) = 0
                    itax = itax + 1
                Next
            End If

            tnewloadg = tnewloadg + 1


            ' SELF INV NO and INV NO come straight from the record.
            dg.Rows(i).Cells(0).Value = dtbleg.Rows(i)("uidno").ToString
            dg.Rows(i).Cells(1).Value = dtbleg.Rows(i)("invno").ToString

            ' sno keys the detail and quantity queries below; it is trimmed and quoted there.
            sno = dtbleg.Rows(i)("sno")

            If IsDBNull(dg.Rows(CInt("invdate")).ToString) = False Then
                ' Invoice date formatted with Rdf.
                dg.Rows(i).Cells(2).Value = Format(dtbleg.Rows(i)("invdate"), Rdf)
            End If

            ' Builds REC NO from the type and number. For type VHR and sno "12", Str gives " 12"
            ' and the trims leave "12", so the cell reads "VHR--12". Purchases insert pack between
            ' the prefix and the number.
            If dtbleg.Rows(i)("type").ToString = "PUR" Then
                dg.Rows(i).Cells(3).Value = "PUR-" + LTrim(RTrim(pack)) + RTrim(LTrim(Str(dtbleg.Rows(i)("sno").ToString)))

            ElseIf dtbleg.Rows(i)("type").ToString = "VHR" Then
                dg.Rows(i).Cells(3).Value = "VHR--" + RTrim(LTrim(Str(dtbleg.Rows(i)("sno").ToString)))
            ElseIf dtbleg.Rows(i)("type").ToString = "MJRL" Then
                dg.Rows(i).Cells(3).Value = "MJRL--" + RTrim(LTrim(Str(dtbleg.Rows(i)("sno").ToString)))
            End If
            dg.Rows(i).Cells(4).Value = Format(dtbleg.Rows(i)("sdate"), Rdf)

            ' pcode is the party of the record; the same variable is reused as scratch and as a
            ' column offset further down.
            pcode = dtbleg.Rows(i)("pcode").ToString

            ' A missing party leaves the name, address, city and tax number cells as empty strings
            ' instead of stale values.
            qryStr = "select * from party where pcode=" & pcode & ""
            dtIn = pmsFillTable(qryStr, D)

            ' Cell 9 gets dlno, while cells 10 and 11 get the local and central tax numbers.
            If dtIn.Rows.Count > 0 Then
                dg.Rows(i).Cells(5).Value = dtIn.Rows(0)("pname").ToString
                dg.Rows(i).Cells(6).Value = dtIn.Rows(0)("Address1").ToString
                dg.Rows(i).Cells(7).Value = dtIn.Rows(0)("city").ToString
                dg.Rows(i).Cells(9).Value = dtIn.Rows(0)("dlno").ToString
                dg.Rows(i).Cells(10).Value = dtIn.Rows(0)("bstno").ToString
                dg.Rows(i).Cells(11).Value = dtIn.Rows(0)("cstno").ToString
            Else
                dg.Rows(i).Cells(5).Value = ""
                dg.Rows(i).Cells(6).Value = ""
                dg.Rows(i).Cells(7).Value = ""
                dg.Rows(i).Cells(9).Value = ""
                dg.Rows(i).Cells(10).Value = ""
                dg.Rows(i).Cells(11).Value = ""
            End If
            ' The INV TYPE cell is always left blank.
            dg.Rows(i).Cells(8).Value = ""
            Dim Amount As Double = 0.0
            Dim Amount1 As Double = 0.0
            ' Amount is total plus kotamt, and kotamt is a constant 0 in all three sources. It
            ' goes to PURCHASE, while STOCK TRS is always 0.00.
            If dtbleg.Rows(i)("type").ToString = "PUR" Then
                Amount = dtbleg.Rows(i)("total") + dtbleg.Rows(i)("kotamt")
                dg.Rows(i).Cells(13).Value = Format(Amount, "########0.00")
                Amount1 = 0.0
                dg.Rows(i).Cells(12).Value = Format(Amount1, "########0.00")
                ' Purchase amounts go to gdisc1 and the voucher and journal amounts to gpstot1;
                ' the total row shows their sum. For example, purchases of 1000 and a voucher of
                ' 250 give 1250.00.
                gdisc1 = gdisc1 + Amount
                gnpstot = gnpstot + Amount

            Else
                If dtbleg.Rows(i)("type").ToString = "VHR" Then
                    Amount = dtbleg.Rows(i)("total") + dtbleg.Rows(i)("kotamt")
                    dg.Rows(i).Cells(13).Value = Format(Amount, "########0.00")
                    gpstot1 = gpstot1 + Amount
                    gpstot = gpstot + Amount
                    Amount1 = 0.0
                    dg.Rows(i).Cells(12).Value = Format(Amount1, "########0.00")
                ElseIf dtbleg.Rows(i)("type").ToString = "MJRL" Then
                    Amount = dtbleg.Rows(i)("total") + dtbleg.Rows(i)("kotamt")
                    dg.Rows(i).Cells(13).Value = Format(Amount, "########0.00")
                    gpstot1 = gpstot1 + Amount
                    gpstot = gpstot + Amount
                    Amount1 = 0.0
                    dg.Rows(i).Cells(12).Value = Format(Amount1, "########0.00")
                End If

            End If
            ' DISC1 and TOT DISC show the line discount and DISC2 shows 0; a batch discount split
            ' may overwrite DISC1 and DISC2 later.
            dg.Rows(i).Cells(14).Value = Format(dtbleg.Rows(i)("proddis"), "########0.00")

            dg.Rows(i).Cells(15).Value = Format(0, "########0.00")
            dg.Rows(i).Cells(16).Value = Format(dtbleg.Rows(i)("proddis"), "########0.00")
            gtdis = gtdis + Format(dtbleg.Rows(i)("proddis"), "########0.00")
            ' TOTAL is Amount less discount. For example, 1000 with 50 discount gives 950.00.
            dg.Rows(i).Cells(17).Value = Format(Amount - dtbleg.Rows(i)("proddis"), "########0.00")
            gtdisc2 = gtdisc2 + (Amount - dtbleg.Rows(i)("proddis"))
            gtbef = gtbef + (Amount - dtbleg.Rows(i)("proddis"))
            ' exciseamt is a constant 0 in every source query.
            dg.Rows(i).Cells(18).Value = Format(dtbleg.Rows(i)("exciseamt"), "########0.00")
            gasw = gasw + dtbleg.Rows(i)("exciseamt")
            gtbefex = gtbefex + dtbleg.Rows(i)("exciseamt")



            ' pcode is scratch from here on; it no longer holds the party.
            pcode = 18
            ''------------------------Add Tax To Net Amt
            gqtyBill = 0

            ' Fetches the detail line matching this record's product and position within the same
            ' document, choosing the table by record type.
            If dtbleg.Rows(i)("type").ToString = "PUR" Then
                qryStr = "select purrevchargedetail.*,'' as batchtoprint, iif(IsNull(product.ProdPack),'Blank',product.ProdPack)as PRODPACK from purrevchargedetail left join product on purrevchargedetail.pno1=product.pno1 where  purrevchargedetail.pno1=" + dtbleg.Rows(i)("pno1").ToString + " and purrevchargedetail.productpos= " + dtbleg.Rows(i)("productpos").ToString + " and  sno ='" + LTrim(RTrim((sno))) + "' order by purrevchargedetail.pno1"
                dtDet = pmsFillTable(qryStr, D)

                ' qtbill sums quantity over the whole document, not just this line, so several
                ' records from one document each show the document's full quantity. A null sum
                ' leaves 0.
                qryStr = "select sum(quantity) as qtbill from purrevchargedetail where sno ='" + LTrim(RTrim((sno))) + "'"
                dtIn = pmsFillTable(qryStr, D)
                If IsDBNull(dtIn.Rows(0)("qtbill")) = False Then
                    gqtyBill = dtIn.Rows(0)("qtbill")
                End If

            ElseIf dtbleg.Rows(i)("type").ToString = "VHR" Then
                qryStr = "select voucherrevchargedetail.*,'' as batchtoprint, '' as PRODPACK from voucherrevchargedetail left join ProductServe on voucherrevchargedetail.pno1=ProductServe.itemno where  voucherrevchargedetail.pno1=" + dtbleg.Rows(i)("pno1").ToString + " and voucherrevchargedetail.productpos= " + dtbleg.Rows(i)("productpos").ToString + " and  Sno ='" + LTrim(RTrim((sno))) + "' order by voucherrevchargedetail.pno1"
                dtDet = pmsFillTable(qryStr, D)

                qryStr = "select  sum(quantity) as qtbill from voucherrevchargedetail where sno ='" + LTrim(RTrim((sno))) + "'"
                dtIn = pmsFillTable(qryStr, D)
                If IsDBNull(dtIn.Rows(0)("qtbill")) = False Then
                    gqtyBill = dtIn.Rows(0)("qtbill")
                End If


            ElseIf dtbleg.Rows(i)("type").ToString = "MJRL" Then
                qryStr = "select mjournalrevchargedetail.*,'' as batchtoprint, '' as PRODPACK from mjournalrevchargedetail left join ProductServe on mjournalrevchargedetail.pno1=ProductServe.itemno where  mjournalrevchargedetail.pno1=" + dtbleg.Rows(i)("pno1").ToString + " and mjournalrevchargedetail.productpos= " + dtbleg.Rows(i)("productpos").ToString + " and  Sno ='" + LTrim(RTrim((sno))) + "' order by mjournalrevchargedetail.pno1"
                dtDet = pmsFillTable(qryStr, D)

                qryStr = "select  sum(quantity) as qtbill from mjournalrevchargedetail where sno ='" + LTrim(RTrim((sno))) + "'"
                dtIn = pmsFillTable(qryStr, D)
                If IsDBNull(dtIn.Rows(0)("qtbill")) = False Then
                    gqtyBill = dtIn.Rows(0)("qtbill")
                End If
            End If

            ' The batch discount accumulators restart for each record.
            LdampP = 0
            tbatchcode = 0
            BatchToPrint = ""
            ' Without a preset pack, packs is rebuilt for each record.
            If packFlag = 0 Then
                tpackFlag = "" : packs = ""
            End If


            ' The tax walk runs only when exactly one detail line matches; with none or several,
            ' the record keeps zero account amounts.
            If dtDet.Rows.Count = 1 Then
                For na = 0 To dtDet.Rows.Count - 1
                    BatchToPrint = dtbleg.Rows(CInt("batchtoprint")).ToString
                    If BatchToPrint <> "" Then
                        ' A batch text such as "10+5" splits into two percents. With quantity 10
                        ' and rate 20, the first discount is 200 × 10% = 20 and the second is (200
                        ' - 20) × 5% = 9.
                        bbate = InStr(BatchToPrint, "+", CompareMethod.Binary)
                        If bbate > 0 Then
                            conv1 = Mid(BatchToPrint, 1, (bbate - 1))
                            conv2 = Mid(BatchToPrint, (bbate + 1))
                            LAmt = 0
                            LAmt = Format(((dtbleg.Rows(CInt("quantity")).ToString * dtbleg.Rows(CInt("purchaserate")).ToString * conv1) / 100), "########0.00")
                            LdampP = LdampP + LAmt
                            LesAmt = 0
                            LesAmt = Format(((dtbleg.Rows(CInt("quantity")).ToString * dtbleg.Rows(CInt("purchaserate")).ToString - LAmt) * conv2) / 100, "#########0.00")
                            tbatchcode = tbatchcode + LesAmt
                        End If

                    End If
                    ' A pack is appended, comma separated, only when it differs from the one
                    ' appended just before.
                    If packFlag = 0 Then
                        If tpackFlag <> dtbleg.Rows(CInt("PRODPACK")).ToString And IsDBNull(dtbleg.Rows(CInt("PRODPACK")).ToString) = False Then
                            If packs = "" Then
                                packs = packs + dtbleg.Rows(CInt("PRODPACK")).ToString
                            Else
                                packs = packs + "," + dtbleg.Rows(CInt("PRODPACK")).ToString
                            End If
                            tpackFlag = ""
                            tpackFlag = dtbleg.Rows(CInt("PRODPACK")).ToString
                        End If
                    End If

                    ' gqty1 is the report-wide quantity shown in the total row's TOTAL QTY cell.
                    gqty1 = gqty1 + dtbleg.Rows(CInt("quantity")).ToString
                    gval10 = dtbleg.Rows(CInt("total")).ToString + 0
                    gdisc10 = dtbleg.Rows(CInt("discountamount")).ToString
                    ocdays = 0
                    ' gtax10 is the tax plan name that selects the tax rows below. gbq10, gfq10,
                    ' prat10 and drate10 are billed quantity, free quantity, rate and discount
                    ' percent.
                    gtax10 = dtDet.Rows(na)("taxplan").ToString
                    gbq10 = dtDet.Rows(na)("quantity").ToString
                    gfq10 = dtDet.Rows(na)("freequantity").ToString
                    prat10 = dtDet.Rows(na)("purchaserate").ToString
                    drate10 = dtDet.Rows(na)("discountper").ToString
                    bpricwdly = 0
                    bpricwdly = dtDet.Rows(na)("mrp").ToString

                    ' bpric is the MRP used by the MRP-based tax bases.
                    If bpricwdly <> 0 Then
                        bpric = bpricwdly
                    Else
                        bpric = dtDet.Rows(na)("mrp").ToString
                    End If
                    octaxamt = 0
                    ' Free goods value, taken before prat10 is replaced below. For example, rate
                    ' 12.5 × 4 free gives 50, shown as FREE VAL.
                    gnetamount = gnetamount + (prat10 * gfq10)

                    ' All rows of the line's tax plan, each joined to its account's name and
                    ' GSTTYPE, are processed in orderby sequence, because later rows can build on
                    ' tax already computed.
                    qryStr = "select distinct taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" + LTrim(RTrim((gtax10))) + "' order by orderby"
                    dtTax = pmsFillTable(qryStr, D)
                    vladtottaxr = 0

                    ' From here prat10 holds the rate RG_GetSaleRate returns for this tax plan,
                    ' and that rate is the base for taxonrate 1.
                    prat10 = RG_GetSaleRate(D, vladtottaxr, dtDet.Rows(na)("purchaserate").ToString, dtTax)
                    ' Per-line tax state is zeroed so one detail line's taxes never carry into
                    ' another's.
                    obstaxamt = 0
                    chkTaxAmts = 0
                    octxitc = 0
                    trtc = 0
                    otaxamt1 = 0
                    tupq = 0
                    ocdays = 0
                    totTs = 0

                    ' Each tax row computes its base from its own settings, applies its percent
                    ' and posts the result to the matching account column.
                    For ggi As Integer = 0 To dtTax.Rows.Count - 1
                        totTs = totTs + trtc
                        ptaxper = dtTax.Rows(ggi)("taxsur").ToString
                        lgtax = dtTax.Rows(ggi)("afterbefore").ToString
                        itaxper = dtTax.Rows(ggi)("taxonrate").ToString
                        IitaxF = dtTax.Rows(ggi)("taxonfree").ToString
                        PTaxPer1 = dtTax.Rows(ggi)("calculateon").ToString
                        lesstaxper = dtTax.Rows(ggi)("lessperonamt").ToString
                        ' taxonrate 1 taxes rate × quantity, 2 taxes MRP × quantity, and 3 taxes
                        ' MRP with the percent backed out. A non-zero taxonfree adds the free
                        ' quantity.
                        If itaxper = 1 Then
                            If IitaxF = 0 Then
                                gstTP = prat10 * gbq10
                                ZovTc = prat10 * gbq10
                            Else
                                gstTP = prat10 * (gbq10 + gfq10)
                                ZovTc = prat10 * (gbq10 + gfq10)
                            End If
                            ' With GRATE10 not positive, the discount is the discount percent of
                            ' the rate value. For example, 600 at 10% gives 60.
                            If GRATE10 > 0 Then
                                gdisc10 = GRATE10
                            Else
                                gdisc10 = ZovTc * drate10 / 100
                            End If


                        ElseIf itaxper = 2 Then
                            If IitaxF = 0 Then
                                gstTP = bpric * gbq10
                            Else
                                gstTP = bpric * (gbq10 + gfq10)
                            End If
                            gdisc10 = 0
                        ElseIf itaxper = 3 Then
                            If IitaxF = 0 Then
                                ' Backs the tax out of MRP. For example, MRP 112 at 12% for 10
                                ' units gives 100/112 × 112 × 10 = 1000.
                                gstTP = 100 / (100 + Val(dtTax.Rows(ggi)("percent").ToString)) * bpric * gbq10
                            Else
                                gstTP = 100 / (100 + Val(dtTax.Rows(ggi)("percent").ToString)) * bpric * (gbq10 + gfq10)
                            End If
                            gdisc10 = 0
                        End If
                        ' Unless calculateon is 2, tax from earlier rows is added to the base. For
                        ' example, 9% on 1000 gives 90; a second 9% row then taxes 1090, giving
                        ' 98.10, while calculateon 2 keeps 1000 and gives 90.
                        If PTaxPer1 = 2 Then
                            gstTP = gstTP
                        Else
                            gstTP = gstTP + trtc

                        End If

                        ' lessperonamt lowers the base by that percent. For example, 20 on 1000
                        ' leaves 800.
                        If lesstaxper <> 0 Then
                            gstTP = gstTP - (gstTP * (lesstaxper / 100))
                        End If

                        If itaxper = 1 Then
                            If octaxamt <> 0 Then
                                gstTP = gstTP + (octaxamt * gbq10)
                            End If
                        End If

                        If lstax20 > 0 Then
                            gdisc10 = gdisc10 - ((gdisc10 * lstax20) / 100)
                        End If
                        obstaxamt = 0
                        ' taxonamt starts as the base and absorbs each row's tax; tupq is the
                        ' amount the percent is applied to.
                        taxonamt = gstTP
                        tupq = taxonamt


                        If Val(dtTax.Rows(ggi)("percent").ToString) >= 0 Then

                            ' A taxsur 2 row is charged on tax instead of value: on the first
                            ' row's tax when calculateon is 2, otherwise on all tax so far. For
                            ' example, 10% on a prior 90 gives 9.
                            If dtTax.Rows(ggi)("taxsur").ToString = 2 Then
                                If PTaxPer1 = 2 Then
                                    tupq = otaxamt1
                                Else
                                    tupq = ocdays
                                End If
                            End If

                            ' pcode only holds the rounded base here; nothing reads this value
                            ' before pcode is set to 19.
                            If dtTax.Rows(ggi)("afterbefore").ToString = 1 Then
                                pcode = CInt(tupq - gdisc10)
                            Else
                                pcode = CInt(tupq)
                            End If
                            ' With afterbefore 1, the discount is removed before the percent. For
                            ' example, (600 - 60) × 5% = 27; otherwise the full 600 gives 30.
                            If dtTax.Rows(ggi)("afterbefore").ToString = 1 Then

                                ' taxsur 3 amounts are subtracted from taxonamt and kept in
                                ' tUndividedTaxAmt. obstaxamt stays 0 in this case, so nothing
                                ' reaches the account columns unless TAXINQTY is set.
                                If dtTax.Rows(ggi)("taxsur").ToString = 3 Then
                                    ograwstaxamt = ocdays - ograwstaxamt + ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                    tUndividedTaxAmt = tUndividedTaxAmt + ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                    taxonamt = taxonamt - ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                Else
                                    ' Normal rows add their tax to the running totals. obstaxamt
                                    ' becomes the amount posted to the account and chkTaxAmts the
                                    ' taxable base shown as ON AMT.
                                    ocdays = ocdays - ograwstaxamt + ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                    trtc = trtc + ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                    obstaxamt = ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                    taxonamt = taxonamt + ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                    chkTaxAmts = (tupq - gdisc10)
                                End If
                            Else
                                If dtTax.Rows(ggi)("taxsur").ToString = 3 Then
                                    ograwstaxamt = ocdays - ograwstaxamt + ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                    tUndividedTaxAmt = tUndividedTaxAmt + ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                    taxonamt = taxonamt - ((tupq - gdisc10) * dtTax.Rows(ggi)("percent").ToString / 100)
                                Else
                                    ocdays = ocdays - ograwstaxamt + (tupq) * dtTax.Rows(ggi)("percent").ToString / 100
                                    trtc = trtc + (tupq) * dtTax.Rows(ggi)("percent").ToString / 100
                                    obstaxamt = (tupq) * dtTax.Rows(ggi)("percent").ToString / 100
                                    taxonamt = taxonamt + (tupq) * dtTax.Rows(ggi)("percent").ToString / 100
                                    chkTaxAmts = (tupq)
                                End If
                            End If

                            ' otaxamt1 captures the running tax after the first row that produced
                            ' tax, which later taxsur 2 rows with calculateon 2 use as their base.
                            If otaxamt1 = 0 Then otaxamt1 = trtc
                            If dtTax.Rows(ggi)("taxsur").ToString = 1 Then
                                tupq = taxonamt
                            ElseIf dtTax.Rows(ggi)("taxsur").ToString = 3 Then
                                tupq = taxonamt
                            End If
                            tTax = 0
                            ' A positive TAXINQTY replaces the computed tax with a per-unit
                            ' amount. For example, 2 per unit × 10 units gives 20.
                            tTax = IIf(IsDBNull(dtTax.Rows(ggi)("TAXINQTY").ToString) = True, 0, dtTax.Rows(ggi)("TAXINQTY").ToString)

                            If tTax > 0 Then
                                obstaxamt = 0
                                obstaxamt = gbq10 * dtTax.Rows(ggi)("TAXINQTY").ToString
                            End If

                            ' The tax row's account is resolved to its party name, because the
                            ' account columns are matched by name.
                            qryStr = "select Pname from party where pcode=" + dtTax.Rows(ggi)("account").ToString + ""
                            dtIn = pmsFillTable(qryStr, D)

                            taxamt = 0
                            itax = 1

                            ' Matching is by name, so every dtAcc position whose name equals the
                            ' tax row's account name receives the amounts.
                            For dtv1 As Integer = 0 To dtAcc.Rows.Count - 1
                                If gpername(itax) = dtIn.Rows(0)("pname").ToString Then
                                    ' Each amount is rounded to two decimals before it is added.
                                    ' GSTTYPE 0 feeds IGST, 1 SGST, 2 CGST and 4 cess, and any
                                    ' other value adds to none of them.
                                    If dTbl.Rows(0)("mr").ToString > 0 Then
                                        If dtTax.Rows(ggi)("GSTTYPE").ToString = 0 Then
                                            IGST = Val(IGST) + Val(Format(Val(obstaxamt), "########0.00"))
                                            igst15 = Val(igst15) + Val(Format(Val(obstaxamt), "########0.00"))
                                        ElseIf dtTax.Rows(ggi)("GSTTYPE").ToString = 1 Then
                                            SGST = Val(SGST) + Val(Format(Val(obstaxamt), "########0.00"))
                                            sgst15 = Val(sgst15) + Val(Format(Val(obstaxamt), "########0.00"))
                                        ElseIf dtTax.Rows(ggi)("GSTTYPE").ToString = 2 Then
                                            CGST = Val(CGST) + Val(Format(Val(obstaxamt), "########0.00"))
                                            cgst15 = Val(cgst15) + Val(Format(Val(obstaxamt), "########0.00"))
                                        ElseIf dtTax.Rows(ggi)("GSTTYPE").ToString = 4 Then
                                            cess = Val(cess) + Val(Format(Val(obstaxamt), "########0.00"))
                                            cess15 = Val(cess15) + Val(Format(Val(obstaxamt), "########0.00"))
                                        End If
                                    End If
                                    ' gpacno is the per-record tax for this account and gptpr its
                                    ' running total, both shown in the account-name column.
                                    gpacno(itax) = gpacno(itax) + Format(Val(obstaxamt), "########0.00")
                                    gptpr(itax) = gptpr(itax) + Val(obstaxamt)
                                    gptsuramt(itax) = gptsuramt(itax) + Val(obstaxamt)

                                    ' The taxable base counts toward ON AMT for every GSTTYPE
                                    ' except 0 and 3, for which nothing is added.
                                    If dtTax.Rows(ggi)("GSTTYPE").ToString = 2 Then
                                        gptsursub(itax) = gptsursub(itax) + Val(chkTaxAmts)
                                        gptsurtotamt(itax) = gptsurtotamt(itax) + Val(chkTaxAmts)
                                        gptonamt(itax) = gptonamt(itax) + Val(chkTaxAmts)
                                    Else
                                        If dtTax.Rows(ggi)("GSTTYPE").ToString = 0 Then
                                            gptsursub(itax) = gptsursub(itax) + 0
                                            gptsurtotamt(itax) = gptsurtotamt(itax) + 0
                                            gptonamt(itax) = gptonamt(itax) + 0
                                        ElseIf dtTax.Rows(ggi)("GSTTYPE").ToString = 3 Then
                                            gptsursub(itax) = gptsursub(itax) + 0
                                            gptsurtotamt(itax) = gptsurtotamt(itax) + 0
                                            gptonamt(itax) = gptonamt(itax) + 0
                                        Else
                                            gptsursub(itax) = gptsursub(itax) + Val(chkTaxAmts)
                                            gptsurtotamt(itax) = gptsurtotamt(itax) + Val(chkTaxAmts)
                                            gptonamt(itax) = gptonamt(itax) + Val(chkTaxAmts)
                                        End If
                                    End If


                                    ' PUR VAL takes the line total and NET PUR takes total less
                                    ' discount. They are added once per tax row posted to this
                                    ' account, not once per line.
                                    gptafbef(itax) = gptafbef(itax) + dtDet.Rows(na)("total")
                                    gptcalc(itax) = gptcalc(itax) + dtDet.Rows(na)("total")
                                    gptpurval(itax) = gptpurval(itax) + dtDet.Rows(na)("total")
                                    gpnetpur(itax) = gpnetpur(itax) + dtDet.Rows(na)("total") - dtDet.Rows(na)("discountamount")
                                    gpnetpurtot(itax) = gpnetpurtot(itax) + dtDet.Rows(na)("total") - dtDet.Rows(na)("discountamount")
                                    gpnetpurall(itax) = gpnetpurall(itax) + dtDet.Rows(na)("total") - dtDet.Rows(na)("discountamount")
                                    gpqty(itax) = gpqty(itax) + dtDet.Rows(na)("quantity")


                                    ' With tbq at its default of 0, the last branch runs, and ON
                                    ' AMT plus tax becomes the taxable base plus this row's tax.
                                    If tbq = 1 Then
                                        gpontax(itax) = gpontax(itax) + (dtbleg.Rows(CInt("total")).ToString + Val(obstaxamt))
                                        gpontaxtot(itax) = gpontaxtot(itax) + (dtbleg.Rows(CInt("total")).ToString + Val(obstaxamt))
                                        gpontaxall(itax) = gpontaxall(itax) + (dtbleg.Rows(CInt("total")).ToString + Val(obstaxamt))

                                    ElseIf tbq = 2 Then
                                        gpontax(itax) = gpontax(itax) + (dtbleg.Rows(CInt("total")).ToString - dtbleg.Rows(CInt("discountamount")).ToString + Val(obstaxamt))
                                        gpontaxtot(itax) = gpontaxtot(itax) + Format(dtbleg.Rows(CInt("total")).ToString - dtbleg.Rows(CInt("discountamount")).ToString + Val(obstaxamt), "")
                                        gpontaxall(itax) = gpontaxall(itax) + Format(dtbleg.Rows(CInt("total")).ToString - dtbleg.Rows(CInt("discountamount")).ToString + Val(obstaxamt), "")

                                    Else
                                        gpontax(itax) = gpontax(itax) + chkTaxAmts + Val(obstaxamt)
                                        gpontaxtot(itax) = gpontaxtot(itax) + chkTaxAmts + Val(obstaxamt)
                                        gpontaxall(itax) = gpontaxall(itax) + chkTaxAmts + Val(obstaxamt)
                                    End If
                                End If
                                itax = itax + 1
                            Next
                        End If

                    Next

                Next
            End If
            ' When a batch split was found, its two discounts replace the cells 14 and 15 written
            ' earlier; otherwise the line discount alone feeds the DISC1 total.
            If BatchToPrint <> "" Then
                dg.Rows(i).Cells(14).Value = Format(LdampP, "########0.00")
                dg.Rows(i).Cells(15).Value = Format(LdampP, "########0.00")
                gtdiscamt1 = gtdiscamt1 + LdampP
                gtotaln9 = gtotaln9 + LdampP

                gdisc2 = gdisc2 + tbatchcode
                gtotaln8 = gtotaln8 + tbatchcode
            Else
                gtdiscamt1 = gtdiscamt1 + Format(dtbleg.Rows(CInt("proddis")).ToString, "########0.00")
                gtotaln9 = gtotaln9 + Format(dtbleg.Rows(CInt("proddis")).ToString, "########0.00")
            End If
            ' FREE VAL shows this record's free goods value, which is then cleared for the next
            ' record.
            dg.Rows(i).Cells(19).Value = Format(gnetamount, "########0.00")
            gmo = gmo + gnetamount
            gldisc = gldisc + gnetamount
            gnetamount = 0

            ' 19 is the last fixed column, so account group k starts at pcode + 1 + 5(k-1).
            pcode = 19
            j = 1

            Pmatm = j
            ' itax is account count + 1 here, so the loop writes one group past the last account.
            ' For example, with 2 accounts Pmatm runs 1 to 3 and j ends at 16.
            While Pmatm <= itax
                dg.Rows(i).Cells(pcode + j).Value = Format(gptafbef(Pmatm), "########0.00")
                dg.Rows(i).Cells(pcode + j + 1).Value = Format(gpnetpur(Pmatm), "########0.00")
                dg.Rows(i).Cells(pcode + j + 2).Value = Format(gptsursub(Pmatm), "########0.00")
                dg.Rows(i).Cells(pcode + j + 3).Value = Format(gpacno(Pmatm), "########0.00")
                dg.Rows(i).Cells(pcode + j + 4).Value = Format(gpontax(Pmatm), "########0.00")

                ' gamtt sums the record's ON AMT cells and tValS its tax cells, which together
                ' give the ON AMT(T), TAX(T) and ON AMT+TAX values.
                If IsDBNull(gptsursub(Pmatm)) = False Then
                    gamtt = gamtt + Format(Val(gptsursub(Pmatm)), "########0.00")
                    gamtt2 = gamtt2 + Format(Val(gptsursub(Pmatm)), "########0.00")
                End If
                If IsDBNull(gpacno(Pmatm)) = False Then
                    tValS = tValS + Format(Val(gpacno(Pmatm)), "########0.00")
                    tValS2 = tValS2 + Format(Val(gpacno(Pmatm)), "########0.00")
                End If
                Pmatm = Pmatm + 1
                j = j + 5
            End While


            ' Stepping back 5 puts pcode + j on the first trailing column, CASH DISC, at index 20
            ' + 5n (30 for 2 accounts), so the extra group's cells are overwritten by the trailing
            ' values.
            j = j - 5
            ' The trailing cells are written left to right: CASH DISC, freight, OTHER ADJ, ROUND
            ' OFF, GROSS and NARRATION, each also added to its report total.
            dg.Rows(i).Cells(pcode + j).Value = Format(dg.Rows(CInt("cashdiscountamount")).ToString, "########0.00")
            j = j + 1
            gcdis = gcdis + Format(dg.Rows(CInt("cashdiscountamount")).ToString, "########0.00")
            gnetp = gnetp + Format(dg.Rows(CInt("cashdiscountamount")).ToString, "########0.00")
            dg.Rows(i).Cells(pcode + j).Value = Format(dg.Rows(CInt("frieght")).ToString, "########0.00")
            j = j + 1
            gfre = gfre + Format(dg.Rows(CInt("frieght")).ToString, "########0.00")
            gnetfre = gnetfre + Format(dg.Rows(CInt("frieght")).ToString, "########0.00")
            dg.Rows(i).Cells(pcode + j).Value = Format(dg.Rows(CInt("otheradj")).ToString, "########0.00")
            j = j + 1
            gotherp = gotherp + Format(dg.Rows(CInt("otheradj")).ToString, "########0.00")
            gnotadj = gnotadj + Format(dg.Rows(CInt("otheradj")).ToString, "########0.00")
            dg.Rows(i).Cells(pcode + j).Value = Format(dg.Rows(CInt("roundedoff")).ToString, "########0.00")
            j = j + 1
            groundedoff = groundedoff + Format(dg.Rows(CInt("roundedoff")).ToString, "########0.00")
            gnroundedoff = gnroundedoff + Format(dg.Rows(CInt("roundedoff")).ToString, "########0.00")
            dg.Rows(i).Cells(pcode + j).Value = Format(dg.Rows(CInt("gross")).ToString, "########0.00")
            j = j + 1
            dg.Rows(i).Cells(pcode + j).Value = dg.Rows(CInt("remarks")).ToString
            j = j + 1
            ' For example, ON AMT of 1000 and 500 with tax of 90 and 45 gives 1500.00, 135.00 and
            ' 1635.00.
            dg.Rows(i).Cells(pcode + j).Value = Format(gamtt, "########0.00")
            j = j + 1
            dg.Rows(i).Cells(pcode + j).Value = Format(tValS, "########0.00")
            j = j + 1
            dg.Rows(i).Cells(pcode + j).Value = Format(gamtt + tValS, "########0.00")
            j = j + 1
            ' TOTAL QTY holds the whole document's billed quantity from qtbill.
            dg.Rows(i).Cells(pcode + j).Value = gqtyBill
            j = j + 1
            ' packs goes under PRODUCT CODE, and the second increment leaves the PUR TYPE column
            ' blank.
            dg.Rows(i).Cells(j + pcode).Value = packs
            j = j + 1
            j = j + 1
            ' The last four cells take this record's GST amounts, written in the order CGST, IGST,
            ' SGST, cess.
            dg.Rows(i).Cells(j + pcode).Value = Format(Val(CGST), "########0.00")
            CGSTt = CGSTt + CGST
            j = j + 1
            dg.Rows(i).Cells(j + pcode).Value = Format(Val(IGST), "########0.00")
            IGSTt = IGSTt + IGST
            j = j + 1
            dg.Rows(i).Cells(j + pcode).Value = Format(Val(SGST), "########0.00")
            SGSTt = SGSTt + SGST
            j = j + 1
            dg.Rows(i).Cells(j + pcode).Value = Format(Val(cess), "########0.00")
            cesst = cesst + cess

            ' Only the per-record GST values are cleared; the 15-suffixed totals keep growing.
            CGST = 0
            IGST = 0
            SGST = 0
            cess = 0
            ' Running tax totals feed the total row's ON AMT(T), TAX(T) and ON AMT+TAX cells; the
            ' per-record sums are then cleared.
            gtotamttax = gtotamttax + Format(gamtt + tValS, "########0.00")
            gtotamttax2 = gtotamttax2 + Format(gamtt + tValS, "########0.00")
            tgamtt = tgamtt + gamtt
            ttValS = ttValS + tValS
            gamtt = 0
            tValS = 0
            ggross = ggross + Format(dg.Rows(CInt("gross")).ToString, "########0.00")
            ' Adds the row that the next pass writes into. After the last pass this becomes the
            ' grand-total row, because i then equals the record count.
            dg.Rows.Add()
        Next
        ' Grand-total row. Amount cells take the running totals collected in the loop.
        dg.Rows(i).Cells(1).Value = "G TOTAL : " & granttotal
        dg.Rows(i).Cells(12).Value = "0.00"
        ' PURCHASE total is purchases plus voucher and journal amounts.
        dg.Rows(i).Cells(13).Value = Format(gdisc1 + gpstot1, "########0.00")
        dg.Rows(i).Cells(14).Value = Format(gtdiscamt1, "########0.00")
        dg.Rows(i).Cells(15).Value = Format(gdisc2, "########0.00")
        dg.Rows(i).Cells(16).Value = Format(gtdis, "########0.00")
        dg.Rows(i).Cells(17).Value = Format(gtdisc2, "########0.00")
        dg.Rows(i).Cells(18).Value = Format(gasw, "########0.00")
        dg.Rows(i).Cells(19).Value = Format(gmo, "########0.00")
        ' Account group totals come from the running arrays, which are never cleared per record.
        ' pcode is still 19, so group k again starts at 20 + 5(k-1).
        j = 1
        Pmatm = 1
        For un As Integer = 0 To dtAcc.Rows.Count - 1
            dg.Rows(i).Cells(pcode + j).Value = Format(gptcalc(Pmatm), "########0.00")
            dg.Rows(i).Cells(pcode + j + 1).Value = Format(gpnetpurtot(Pmatm), "########0.00")
            dg.Rows(i).Cells(pcode + j + 2).Value = Format(gptsurtotamt(Pmatm), "########0.00")
            dg.Rows(i).Cells(pcode + j + 3).Value = Format(gptpr(Pmatm), "########0.00")
            dg.Rows(i).Cells(pcode + j + 4).Value = Format(gpontaxtot(Pmatm), "########0.00")
            ' tempPr is never set in this routine, so the step is always 5, and after the last
            ' group j points at CASH DISC without any back-off.
            If tempPr = 1 Then
                j = j + 6

            Else
                j = j + 5
            End If

            Pmatm = Pmatm + 1
        Next
        ' Trailing totals in column order; the step of 2 after GROSS leaves NARRATION empty.
        dg.Rows(i).Cells(j + pcode).Value = Format(gcdis, "########0.00")
        j = j + 1
        dg.Rows(i).Cells(j + pcode).Value = Format(gfre, "########0.00")
        j = j + 1
        dg.Rows(i).Cells(j + pcode).Value = Format(gotherp, "########0.00")
        j = j + 1
        dg.Rows(i).Cells(j + pcode).Value = Format(groundedoff, "########0.00")
        j = j + 1
        dg.Rows(i).Cells(j + pcode).Value = Format(gtotaln, "########0.00")
        j = j + 2


        dg.Rows(i).Cells(j + pcode).Value = Format(tgamtt, "########0.00")
        j = j + 1
        dg.Rows(i).Cells(j + pcode).Value = Format(ttValS, "########0.00")
        j = j + 1
        dg.Rows(i).Cells(j + pcode).Value = Format(gtotamttax, "########0.00")
        j = j + 1
        ' gqty1 sums the billed quantity of each processed detail line.
        dg.Rows(i).Cells(j + pcode).Value = gqty1
        ' The GST totals are placed by offset from ColumnCount, so their position does not depend
        ' on how many account groups were added.
        dg.Rows(i).Cells(dg.ColumnCount - 4).Value = Format(cgst15, "########0.00")
        dg.Rows(i).Cells(dg.ColumnCount - 3).Value = Format(igst15, "########0.00")
        dg.Rows(i).Cells(dg.ColumnCount - 2).Value = Format(sgst15, "########0.00")
        dg.Rows(i).Cells(dg.ColumnCount - 1).Value = Format(cess15, "########0.00")
        ' All queries are done, so the shared connection is closed before formatting.
        D.Close()

        ' Only the first 19 columns get explicit widths; the rest keep the grid's defaults.
        dg.Columns(0).Width = 150
        dg.Columns(1).Width = 250
        dg.Columns(2).Width = 150
        dg.Columns(3).Width = 150
        dg.Columns(4).Width = 150
        dg.Columns(5).Width = 150
        dg.Columns(6).Width = 150
        dg.Columns(7).Width = 250
        dg.Columns(8).Width = 150
        dg.Columns(9).Width = 150
        dg.Columns(10).Width = 150
        dg.Columns(11).Width = 150
        dg.Columns(12).Width = 150
        dg.Columns(13).Width = 150
        dg.Columns(14).Width = 150
        dg.Columns(15).Width = 150
        dg.Columns(16).Width = 250
        dg.Columns(17).Width = 150
        dg.Columns(18).Width = 150
        ' The header alignment is set only for the same fixed columns as the widths above.
        dg.Columns(0).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(4).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(5).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(6).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(7).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(8).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(9).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(10).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(11).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(12).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(13).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(14).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft

        dg.Columns(15).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(16).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(17).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        dg.Columns(18).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleLeft

    End Sub

    ''' <summary>
    ''' Turns a comma list into one holding only integer codes, in order and with duplicates kept.
    ''' For example, " 12, x,007" gives "12,7", and empty or null input gives "".
    ''' </summary>
    Private Function MR_AccountCodeList(ByVal codes As String) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        ' Appending "" turns a null argument into an empty string, which splits into one empty
        ' item that fails to parse and is dropped.
        For Each item As String In Split(codes & "", ",")
            Dim code As Long
            ' Parsing with the invariant culture accepts an optional sign and surrounding spaces.
            ' Non-numeric items and values beyond the Long range are dropped, and "007" is written
            ' back as "7".
            If Long.TryParse(Trim(item), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, code) Then
                parts.Add(code.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        ' Items are rejoined with bare commas, ready to be placed inside an SQL IN list.
        Return String.Join(",", parts)
    End Function

End Module
