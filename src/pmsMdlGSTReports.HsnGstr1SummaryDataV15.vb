' Produces the GSTR-1 HSN summary for the period by filling a caller-supplied DataTable with one
' row per product pack, using queries run through the OleDb connection. A single routine first
' reads the option flags and a party chooser to decide whether sales, stock transfers or both are
' read, and whether credit notes are netted in. It then gathers the tax accounts and product packs
' used in the period. For each pack it runs every detail line through its tax-plan components,
' routing each component's amount to IGST, CGST, SGST or cess by GSTTYPE. Per-pack figures become
' a row, and running totals are written at the end into the second row of the table.
Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports Newtonsoft.Json.JsonConvert
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Builds one row in dtMain for each distinct product pack (the HSN key) that has outward sale
    ''' or stock-transfer quantity in the period. When lcr or lcrall is set, credit-note figures are
    ''' netted against that row, and a pack that has only credit notes gets a row of its own. Grand
    ''' totals go into dtMain.Rows(1). That row must already exist, so dtMain has to hold at least
    ''' two rows before the call.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR7_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False)
        ' A failing step, such as a failed query or a null where a number is read, ends the
        ' routine with its message.
        On Error GoTo DataFailed
        Dim dtLg As New DataTable
        Dim dtAddLess As New DataTable
        Dim dtServFunc As New DataTable
        Dim dtBillComm As New DataTable
        Dim dtSaleSum As New DataTable
        Dim dtr2 As DataRow
        Dim dtH As New DataTable
        Dim dtHQty As New DataTable
        Dim dtHSer As New DataTable
        Dim dtHSerMax As New DataTable
        Dim dtHGrp As New DataTable
        Dim dt_ As New DataTable
        Dim TaxsSum As Double
        Dim lgross As Double = 250000
        Dim saleRate As Double
        Dim orgrate As Double
        Dim schemeAmt As Double
        Dim cusrep As Integer
        Dim rowsNo As Integer
        Dim i As Integer
        Dim sqr As String
        Dim sqr1 As String
        Dim cusSelect As String
        Dim cusLimit As String
        Dim cusFlag As String
        Dim dtTxp As New DataTable
        Dim dtTxPext As New DataTable
        Dim dtPartyExt As New DataTable
        Dim dtCompani As New DataTable
        ' pmsFillTable takes a select string and the open connection, and its result is assigned
        ' straight to a DataTable. Every lookup and action query in this routine goes through it,
        ' including the temp-table delete and inserts further down.
        dtTxp = pmsFillTable("Select * from taxplan", asCon)
        ' lgross is the invoice limit used by the lcr filter. It is read from parameter2 under
        ' GSTUNREGINVOICEVALUE. When that entry is missing or not positive, it falls back to
        ' 250000.
        sqr = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        ' Only the first row's ugross is consulted. If several parameter2 rows carry the same
        ' field name, the rest are ignored.
        dtLg = pmsFillTable(sqr, asCon)
        If dtLg.Rows.Count > 0 Then
            ' Val turns a non-numeric or empty FieldValue1 into 0. Such an entry therefore falls
            ' through to the default limit just as a negative one does: a stored value of abc
            ' gives 0, and lgross stays 250000.
            If Val(dtLg.Rows(0).Item("ugross")) > 0 Then
                ' The raw field is assigned and converted to Double implicitly. A value that
                ' passed the Val test, such as 300000, becomes the limit every lcr credit filter
                ' compares sale.gross against.
                lgross = dtLg.Rows(0).Item("ugross")
                Call dtLg.Dispose()
            Else
                lgross = 250000
            End If
        Else
            lgross = 250000
        End If
        dtTxPext = pmsFillTable("select * from taxplanstructure", asCon)
        dtPartyExt = pmsFillTable("select * from Party", asCon)
        ' The first Company row supplies STATECODE for the lcr credit filters below. It is read
        ' only inside those filters, so an empty Company table raises an error only when lcr is
        ' set and the routine reaches one of them.
        dtCompani = pmsFillTable("select * from Company", asCon)
        ' These scheme parts are Object, so InStr, Len, Mid and Val results stored in them are
        ' late-bound. The additions and divisions in the credit scheme split therefore run through
        ' runtime conversion rather than fixed Double arithmetic.
        Dim schemeStr As Object
        Dim plusPos As Object
        Dim schemeLen As Object
        Dim schemeQty As Object
        Dim schemeFree As Object
        Dim schemeTotal As Object
        Dim noTaxOnFree As Boolean
        Dim totval As Double
        Dim taxvaluetot As Double
        Dim totTaxableRow As Double
        Dim totExtra As Double
        Dim taxableAmt As Double
        Dim TaxAmt As Double
        Dim netamount As Double
        Dim addPerQty As Double
        Dim taxsur As Double
        Dim afterbefore As Double
        Dim lessperonamt As Double
        Dim calculateon As Double
        Dim taxonfree As Double
        Dim taxonrate As Double
        Dim fixedDisc As Double
        Dim sumAmount As Double
        Dim sumDiscount As Double
        Dim sumFreeValue As Double
        Dim pqty As Double
        Dim totamount As Double
        Dim taxRun As Double
        Dim taxTotal As Double
        Dim baseAmt As Double
        Dim firstTax As Double
        Dim surTotal As Double
        Dim surRun As Double
        Dim discount2 As Double
        Dim lessDiscPer As Double
        Dim mrp As Double
        Dim linedisc As Double
        Dim gross2 As Double
        Dim tmpVal1 As Double
        Dim tmpVal2 As Double
        Dim less1 As Double
        Dim less2 As Double
        Dim less3 As Double
        Dim detTotal1 As Double
        Dim detTotal2 As Double
        Dim amount2 As Double
        Dim freeqty As Double
        Dim dicper As Double
        Dim saleQty As Double
        Dim taxQtyTmp As Double
        Dim saleFreeQty As Double
        Dim saleReplQty As Double
        Dim creditQty As Double
        Dim sumCol1 As Double
        Dim sumCol2 As Double
        Dim sumCol3 As Double
        Dim sumCol4 As Double
        Dim sumCol5 As Double
        Dim sumCol6 As Double
        Dim colIdx As Integer
        Dim rowNo As Integer
        Dim nc As Integer
        Dim taxInQty As Integer
        Dim curCol As Integer
        Dim firstIdx As Integer
        Dim curIdx As Integer
        Dim startCol As Integer
        Dim cnt1 As Integer
        Dim cnt2 As Integer
        Dim partyCols As Integer
        Dim resetCount As Integer
        Dim EXEADD As String
        Dim EXEADDS As String
        Dim EXEADDB As String
        Dim EXEADDH As String
        Dim sqfs As String
        Dim sqfb As String
        Dim sqfh As String
        Dim sqfs1 As String
        Dim sqrAcc As String
        Dim sqrCr As String
        Dim acList As String
        Dim sqPno As String
        Dim taxtype As String
        Dim arrCol1(), arrTax(), arrTaxSum(), arrTaxable(), arrTaxableSum(), arrCol6(), arrCol7(), arrNet(), arrNetSum(), arrCol10(), arrCol11(), arrCol12(), arrCol13(), arrCol14(), arrCol15(), arrCol16(), arrCol17(), arrCol18(), arrCol19(), arrCol20() As Object
        Dim pMsg As String = ""
        ' The dates passed in are replaced here, so the period always comes from
        ' JK_ModCommonForAll.P_Dt1 and P_Dt2.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)
        Dim rowExtra As Double
        Dim taxableRow As Double
        Dim exemptRow As Double
        Dim cgstAmt As Double
        Dim sgstAmt As Double
        Dim igstAmt As Double
        Dim cessAmt As Double
        Dim totCgst As Double
        Dim totSgst As Double
        Dim totIgst As Double
        Dim totCess As Double
        Dim prodPack As String
        Dim totQty As Double
        Dim totQty2 As Double
        ' These tables are refilled as the loops run: dtDetail once per emitted row, dtCrDetail
        ' once per row when credits are included, and dtTx once per detail line being costed.
        Dim dtDetail As New DataTable
        Dim dtCrDetail As New DataTable
        Dim dtTaxParty As New DataTable
        Dim dtTx As New DataTable
        Dim k1 As Integer
        Dim j As Integer
        Dim j1 As Integer
        Dim j2 As Integer
        ' incExempt, incNil and incNonGst decide whether an untaxed outward line adds its value to
        ' exemptRow. Only ExNilAll, ExAll and NilAll set any of them. NonGstAll changes only the
        ' product filter and leaves all three flags alone.
        Dim incExempt As Boolean = False
        Dim incNil As Boolean = False
        Dim incNonGst As Boolean = False
        ' EXEADDS and EXEADDB are spliced into every product filter after EXEADD. Nothing here
        ' gives them anything but an empty string, so the extra categories in each filter come
        ' from EXEADD alone.
        resetCount = 0
        partyCols = 0
        creditQty = 0
        EXEADD = ""
        EXEADDS = ""
        EXEADDB = ""
        EXEADDH = ""
        sqfs = ""
        sqfb = ""
        sqfh = ""
        sqfs1 = ""
        ' Each option assigns EXEADD rather than adding to it, so when several are set only the
        ' last one applies. The Hsn options and NonOpt clear the clause. incExempt and incNil stay
        ' true even after a later option has cleared EXEADD.
        If ExNilAll Then
            ' Categories 1 and 0 are always included. This clause adds categories 3 and 2 to every
            ' product filter below.
            EXEADD = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
            incExempt = True
            incNil = True
        End If
        ' ExNilHsn, like the other Hsn options and NonOpt, empties every clause. An option later
        ' in this sequence can still set EXEADD again, so passing ExNilHsn together with ExAll
        ' leaves category 3 included.
        If ExNilHsn Then
            EXEADD = ""
            EXEADDS = ""
            EXEADDB = ""
            EXEADDH = ""
            sqfs = ""
            sqfb = ""
            sqfh = ""
            sqfs1 = ""
        End If
        ' ExAll adds only category 3. Passed together with ExNilAll, it replaces that clause, so
        ' category 2 drops out of the product filter while incNil, already set to True, stays
        ' True.
        If ExAll Then
            EXEADD = " or product.gstProdCategory=3 "
            incExempt = True
        End If
        If ExHsn Then
            EXEADD = ""
            EXEADDS = ""
            EXEADDB = ""
            EXEADDH = ""
            sqfs = ""
            sqfb = ""
            sqfh = ""
            sqfs1 = ""
        End If
        ' NilAll adds only category 2. Set after ExAll, it overwrites the category 3 clause in the
        ' same way, although incExempt remains True from the earlier option.
        If NilAll Then
            EXEADD = " or product.gstProdCategory=2 "
            incNil = True
        End If
        If NilHsn Then
            EXEADD = ""
            EXEADDS = ""
            EXEADDB = ""
            EXEADDH = ""
            sqfs = ""
            sqfb = ""
            sqfh = ""
            sqfs1 = ""
        End If
        ' NonGstAll brings category 4 products into the filter but sets no inclusion flag. Their
        ' untaxed lines therefore add to exemptRow only when ExNilAll, ExAll or NilAll was also
        ' passed and left its flag set.
        If NonGstAll Then
            EXEADD = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn Then
            EXEADD = ""
            EXEADDS = ""
            EXEADDB = ""
            EXEADDH = ""
            sqfs = ""
            sqfb = ""
            sqfh = ""
            sqfs1 = ""
        End If
        ' NonOpt is tested last. When it is set, the filter is back to categories 1, 0 and null,
        ' whatever options were passed before it.
        If NonOpt Then
            EXEADD = ""
            EXEADDS = ""
            EXEADDB = ""
            EXEADDH = ""
            sqfs = ""
            sqfb = ""
            sqfh = ""
            sqfs1 = ""
        End If
        cusrep = 1
        ' cusrep chooses the source tables: 1 is sales, 2 is stock transfers and 3 is both.
        ' Without the chooser, and when neither grid row is ticked, it stays 1.
        If useCusParty Then
            ' sqr1, cusSelect, cusLimit and cusFlag exist only to be passed into the chooser call.
            ' sqr1 is overwritten later for the cusrep 3 queries, so its value here matters only
            ' to that call.
            sqr1 = "|SL|SALE,TRANSFEROUT"
            cusSelect = "Select All"
            cusLimit = "1000"
            cusFlag = "1"
            ' This shows the party chooser. Its grid rows 0 and 1 are read below, and closing the
            ' form with JK_Close set ends the routine without touching dtMain.
            JK_ModCusparty.JK_LoadCusparty(sqr1, 1, cusSelect, cusLimit, cusFlag, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            If My.Forms.JK_FrmCusparty.JK_Close Then
                Exit Sub
            End If
            ' Grid row 0 stands for sales and row 1 for transfers, matching the cusrep codes. Both
            ' ticks give 3. The grid must hold at least two rows, or the index raises an error
            ' that ends the routine through DataFailed.
            If My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                cusrep = 3
            ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                cusrep = 1
            ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                cusrep = 2
            End If
            ' The chooser is closed only after both grid ticks have been read, because the choice
            ' is taken straight from its grid and not copied anywhere else first.
            My.Forms.JK_FrmCusparty.Close()
        Else
            cusrep = 1
        End If
        ' sqrCr stays empty unless lcr or lcrall asks for credit notes. In that case the account
        ' query covers only the chosen outward tables.
        sqrAcc = ""
        sqrCr = ""
        Dim dtAcc As New DataTable
        ' Each branch collects the distinct taxplan.account codes that detail lines used in the
        ' period. Sale and transfer lines reach taxplan through taxper, and credit lines through
        ' taxtype, both matched against taxplan.taxname.
        If cusrep = 1 Then
            ' Jet date literals between # marks are read month first, so the format must stay
            ' MM/dd/yyyy whatever the machine's locale. UNION removes accounts repeated across
            ' sales, transfers and credits.
            sqrAcc = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ' lcr and lcrall widen the account list in the same way. The lcr linked-sale test
            ' applies only to the credit sums and credit lines read later, not to this account
            ' query, so every credit in the period can add accounts here.
            If lcr Or lcrall Then
                sqrCr = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                sqrAcc = sqrAcc & " UNION " & sqrCr
            End If
        ElseIf cusrep = 2 Then
            ' Transfers are dated and keyed by their own invdate and invno, and they reach taxplan
            ' through taxper just as sales do.
            sqrAcc = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                sqrCr = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                sqrAcc = sqrAcc & " UNION " & sqrCr
            End If
        ElseIf cusrep = 3 Then
            ' For cusrep 3, sqr and sqr1 hold the sale and transfer halves and UNION merges them.
            ' With credits included, the credit query is appended as a third UNION member.
            sqr = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            sqr1 = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            sqrAcc = sqr & " UNION " & sqr1
            If lcr Or lcrall Then
                sqrCr = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                sqrAcc = sqrAcc & " UNION " & sqrCr
            End If
        End If
        ' dtAcc has a single acc_cd column. For example, accounts 101 and 102 produce the list
        ' 101,102 in the loop below.
        dtAcc = pmsFillTable(sqrAcc, asCon)
        acList = ""
        Dim dtPnoA As DataTable
        Dim strPno As String
        Dim dtPack As DataTable
        Dim dtTrSum As DataTable
        Dim dtCrSum As DataTable
        Dim dtTemp As DataTable
        Dim dtPName As DataTable
        Dim dtGross As DataTable
        Dim sqrPno As String
        Dim sqrPnoCr As String
        Dim dtDistinct As DataTable
        ' The codes are joined in dtAcc order. Because UNION already removed duplicates across the
        ' source tables, each account appears once in the list.
        For i = 0 To dtAcc.Rows.Count - 1
            If acList = "" Then
                acList = CStr(dtAcc.Rows(i)("acc_cd"))
            Else
                ' The account codes are joined without quotes, so the IN lists below expect
                ' numeric pcodes.
                acList = acList & "," & CStr(dtAcc.Rows(i)("acc_cd"))
            End If
        Next
        ' When no tax account is used in the period, only a message is shown. dtMain and its
        ' summary row are left unchanged.
        If acList = "" Then
            MsgBox("No Transaction Exist", MsgBoxStyle.OkOnly)
        Else
            ' Only parties with accounttype 20 among the accounts found become tax columns. The
            ' arrays are sized to three times that count, which leaves room for indexes 1 to
            ' count.
            dtTaxParty = pmsFillTable("select count(*) as qq from party where accounttype=20 and pcode in (" & acList & ")", asCon)
            ' count(*) returns exactly one row, so Rows(0) exists even when no party qualifies. A
            ' qq of 0 makes partyCols 0, each array then has only index 0, and the colIdx loops
            ' below do not run because dtTaxParty is empty.
            partyCols = dtTaxParty.Rows(0)("qq")
            partyCols = partyCols * 3
            dtTaxParty.Dispose()
            ' The pcode order here fixes the column positions used by every colIdx loop below.
            dtTaxParty = pmsFillTable("select party.* from party where accounttype=20 and pcode in (" & acList & ") order by pcode", asCon)
            ' These accumulators cover the whole report. totQty gathers quantities, totval and
            ' taxvaluetot the total and taxable values, and totIgst, totCgst, totSgst and totCess
            ' the tax split. They are set once here and grow across every pack.
            totQty = 0
            totQty2 = 0
            sumCol1 = 0
            sumCol2 = 0
            sumCol3 = 0
            sumCol4 = 0
            sumCol5 = 0
            sumCol6 = 0
            ReDim arrCol1(partyCols)
            ReDim arrTax(partyCols)
            ReDim arrTaxSum(partyCols)
            ReDim arrTaxable(partyCols)
            ReDim arrTaxableSum(partyCols)
            ReDim arrCol6(partyCols)
            ReDim arrCol7(partyCols)
            ReDim arrNet(partyCols)
            ReDim arrNetSum(partyCols)
            ReDim arrCol10(partyCols)
            ReDim arrCol11(partyCols)
            ReDim arrCol12(partyCols)
            ReDim arrCol13(partyCols)
            ReDim arrCol14(partyCols)
            ReDim arrCol15(partyCols)
            ReDim arrCol16(partyCols)
            ReDim arrCol17(partyCols)
            ReDim arrCol18(partyCols)
            ReDim arrCol19(partyCols)
            ReDim arrCol20(partyCols)
            ' rowNo is advanced once per added row. Placement comes from dtMain.Rows.Add, which
            ' appends after any rows the caller already put there, including the summary row 1.
            rowNo = 1
            totIgst = 0
            totCess = 0
            totCgst = 0
            totSgst = 0
            totval = 0
            taxvaluetot = 0
            cgstAmt = 0
            sgstAmt = 0
            igstAmt = 0
            cessAmt = 0
            dtPnoA = New DataTable
            dtPack = New DataTable
            dtTrSum = New DataTable
            dtCrSum = New DataTable
            dtTemp = New DataTable
            dtPName = New DataTable
            dtGross = New DataTable
            sqrPno = ""
            sqrPnoCr = ""
            ' This default is replaced in every branch below.
            sqrPno = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            ' Each sqrPno branch mirrors the account query above: it lists pno1 from the detail
            ' tables of the chosen source. When lcr or lcrall is set, products from all credit
            ' notes in the period are added by UNION, before any lcr filter is applied.
            If cusrep = 1 Then
                sqrPno = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                If lcr Or lcrall Then
                    sqrPnoCr = "select pno1 from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    sqrPno = sqrPno & " UNION " & sqrPnoCr
                End If
            ElseIf cusrep = 2 Then
                sqrPno = "select pno1 from transferoutdetail where invno in (select invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                If lcr Or lcrall Then
                    sqrPnoCr = "select pno1 from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    sqrPno = sqrPno & " UNION " & sqrPnoCr
                End If
            ElseIf cusrep = 3 Then
                ' For cusrep 3, the sale and transfer product lists are joined by UNION, which
                ' removes duplicate pno1 values even before the outer DISTINCT.
                sqrPno = "select pno1 from saledetail where invno in (select invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) Union select pno1 from transferoutdetail where invno in (select invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                If lcr Or lcrall Then
                    sqrPnoCr = "select pno1 from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    sqrPno = sqrPno & " UNION " & sqrPnoCr
                End If
            End If
            strPno = ""
            sqPno = ""
            ' The union of sale, transfer and credit products is reduced to distinct pno1 values.
            ' When there are none, "0" keeps the IN list from being empty.
            sqPno = "Select distinct pno1 from (" & sqrPno & ")"
            dtPnoA = pmsFillTable(sqPno, asCon)
            If dtPnoA.Rows.Count > 0 Then
                For i = 0 To dtPnoA.Rows.Count - 1
                    If strPno = "" Then
                        strPno = CStr(dtPnoA.Rows(i)("pno1"))
                    Else
                        ' pno1 values are joined without quotes, so the product IN list expects
                        ' numeric pno1. CStr is applied only to the first value, and later ones
                        ' are appended through implicit conversion.
                        strPno = strPno & "," & dtPnoA.Rows(i)("pno1")
                    End If
                Next
            Else
                strPno = "0"
            End If
            ' Null or empty packs are renamed Blank so that they survive DISTINCT and the
            ' temp-table round trip. A pack stored as the text Blank is treated the same as an
            ' empty one.
            sqr = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','Blank',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & strPno & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "
            ' The query keeps products whose pno1 appeared in the period and whose category passes
            ' the filter. A pack whose products all fall in excluded categories therefore never
            ' gets a row. The outer select applies only DISTINCT and ordering over the renamed
            ' packs.
            dtPack = pmsFillTable(sqr, asCon)
            sqr = ""
            ' The temp table is emptied and refilled with the pack list. It is then read back
            ' sorted and distinct, and that order sets the order of the rows in dtMain.
            sqr = "delete * from temp"
            ' pmsFillTable also runs the delete and the inserts here. The tables it hands back for
            ' these action queries are not read, since dtTemp is reassigned each time.
            dtTemp = pmsFillTable(sqr, asCon)
            ' One insert is issued per pack from the distinct list, so the temp table ends up
            ' holding each pack found above exactly once.
            For i = 0 To dtPack.Rows.Count - 1
                ' Doubling single quotes keeps a pack containing an apostrophe from ending the SQL
                ' literal.
                sqr = "insert into temp(dstring1) values('" & Replace(dtPack.Rows(i)("ProdPack").ToString(), "'", "''") & "')"
                dtTemp = pmsFillTable(sqr, asCon)
            Next
            ' Reading back from temp yields the same packs. The column is renamed ProdPack so that
            ' the loop below reads it by the same name as the first query.
            sqr = "select distinct dstring1 as ProdPack from temp order by dstring1"
            dtPack = pmsFillTable(sqr, asCon)
            tmpVal1 = 0
            ' Each pass produces at most one dtMain row. Quantities are summed first because they
            ' decide between the outward branch and the credit-only branch. Detail and tax work
            ' happens only inside the branch that is chosen.
            For i = 0 To dtPack.Rows.Count - 1
                ' These per-pack tax sums are cleared for every pack. taxableRow, rowExtra and
                ' exemptRow are cleared only after a row is added.
                cgstAmt = 0
                sgstAmt = 0
                igstAmt = 0
                cessAmt = 0
                ' prodPack is escaped once here, and every later query embeds it directly. dtr2(0)
                ' uses the raw column instead, so the report shows the unescaped text. The queries
                ' read a null pack and one stored as Blank as empty, so the Blank row takes them all.
                prodPack = IIf(dtPack.Rows(i)("ProdPack") = "Blank", "", dtPack.Rows(i)("ProdPack"))
                prodPack = Replace(prodPack, "'", "''")
                ' The quantity and value sums restart for each pack. Only saleQty, saleFreeQty and
                ' saleReplQty decide the branch. sumAmount, sumDiscount and sumFreeValue are
                ' gathered alongside them from the same queries.
                saleQty = 0
                creditQty = 0
                saleFreeQty = 0
                saleReplQty = 0
                sumAmount = 0
                sumDiscount = 0
                sumFreeValue = 0
                colIdx = 1
                ' The per-column arrays restart at index 1 for each pack, matching the colIdx
                ' loops that fill them.
                If dtTaxParty.Rows.Count > 0 Then
                    ' Only arrTax, arrTaxable and arrNet are zeroed per pack. arrTaxSum,
                    ' arrTaxableSum and arrNetSum are never cleared here, so they keep growing
                    ' across packs as run-wide per-column totals.
                    For k1 = 0 To dtTaxParty.Rows.Count - 1
                        arrTax(colIdx) = 0
                        arrTaxable(colIdx) = 0
                        arrNet(colIdx) = 0
                        taxQtyTmp = 0
                        colIdx = colIdx + 1
                    Next
                End If
                ' With cusrep 3, the sale and transfer sums go into the same totals, so each pack
                ' produces one combined row.
                If cusrep = 3 Then
                    ' Each sum query returns a single row even when no line matches. The sums are
                    ' then Null, ToString gives an empty string, and Val turns that into 0, which
                    ' keeps the additions below working for a pack with no lines in one source.
                    dtSaleSum = pmsFillTable("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from saledetail where invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null ))", asCon)
                    If Not IsDBNull(dtSaleSum.Rows(0)("ss").ToString()) Then
                        saleQty += Val(dtSaleSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("ssfree").ToString()) Then
                        saleFreeQty += Val(dtSaleSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("ssrepl").ToString()) Then
                        saleReplQty += Val(dtSaleSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("SSS").ToString()) Then
                        sumAmount += Val(dtSaleSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("sssdis").ToString()) Then
                        sumDiscount += Val(dtSaleSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("esssfree").ToString()) Then
                        sumFreeValue += Val(dtSaleSum.Rows(0)("esssfree").ToString())
                    End If
                    ' The transfer sums are added on top of the sale sums rather than replacing
                    ' them. For cusrep 3, a pack with 10 sold and 5 transferred shows 15 in column
                    ' 3.
                    dtTrSum = pmsFillTable("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null ))", asCon)
                    If Not IsDBNull(dtTrSum.Rows(0)("ss").ToString()) Then
                        saleQty += Val(dtTrSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("ssfree").ToString()) Then
                        saleFreeQty += Val(dtTrSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("ssrepl").ToString()) Then
                        saleReplQty += Val(dtTrSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("SSS").ToString()) Then
                        sumAmount += Val(dtTrSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("sssdis").ToString()) Then
                        sumDiscount += Val(dtTrSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("esssfree").ToString()) Then
                        sumFreeValue += Val(dtTrSum.Rows(0)("esssfree").ToString())
                    End If
                ElseIf cusrep = 1 Then
                    sqr = "select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from saledetail where invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null ))"
                    dtSaleSum = pmsFillTable(sqr, asCon)
                    If Not IsDBNull(dtSaleSum.Rows(0)("ss").ToString()) Then
                        saleQty += Val(dtSaleSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("ssfree").ToString()) Then
                        saleFreeQty += Val(dtSaleSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("ssrepl").ToString()) Then
                        saleReplQty += Val(dtSaleSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("SSS").ToString()) Then
                        sumAmount += Val(dtSaleSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("sssdis").ToString()) Then
                        sumDiscount += Val(dtSaleSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtSaleSum.Rows(0)("esssfree").ToString()) Then
                        sumFreeValue += Val(dtSaleSum.Rows(0)("esssfree").ToString())
                    End If
                ElseIf cusrep = 2 Then
                    dtTrSum = pmsFillTable("select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(freequantity*rate) as esssfree from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) ", asCon)
                    If Not IsDBNull(dtTrSum.Rows(0)("ss").ToString()) Then
                        saleQty += Val(dtTrSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("ssfree").ToString()) Then
                        saleFreeQty += Val(dtTrSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("ssrepl").ToString()) Then
                        saleReplQty += Val(dtTrSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("SSS").ToString()) Then
                        sumAmount += Val(dtTrSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("sssdis").ToString()) Then
                        sumDiscount += Val(dtTrSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtTrSum.Rows(0)("esssfree").ToString()) Then
                        sumFreeValue += Val(dtTrSum.Rows(0)("esssfree").ToString())
                    End If
                End If
                ' A pack gets a row here when it has paid, free or replacement quantity. A pack
                ' with none of these can still get a credit-only row in the branch below.
                If saleQty > 0 Or saleFreeQty > 0 Or saleReplQty > 0 Then
                    ' NewRow creates a detached row with dtMain's schema, and it joins the table
                    ' only at Rows.Add once all columns are filled. An error part-way through
                    ' jumps to DataFailed and leaves dtMain without the half-built row.
                    dtr2 = dtMain.NewRow()
                    ' The HSN column holds the pack text, with the Blank placeholder turned back
                    ' into an empty string.
                    dtr2(0) = If(dtPack.Rows(i)("ProdPack").ToString() = "Blank", "", dtPack.Rows(i)("ProdPack"))
                    If cusrep = 3 Then
                        ' Only the first result row is read, so with cusrep 3 the transfer half of
                        ' the UNION ALL is used only if the sale half yields nothing.
                        sqr = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and saledetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                        sqr1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferoutdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                        sqr = sqr & " UNION ALL " & sqr1
                    ElseIf cusrep = 1 Then
                        sqr = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and saledetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                    ElseIf cusrep = 2 Then
                        sqr = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferoutdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                    End If
                    ' last() is an aggregate with no GROUP BY, so each half returns one row even
                    ' with no match. Its values are Null then, and ToString below turns them into
                    ' empty text.
                    dtPName = pmsFillTable(sqr, asCon)
                    If cusrep = 3 Then
                        sqr = "SELECT  sum(saledetail.netamount) AS gross from (sale left join saledetail on sale.invno=saledetail.invno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        sqr1 = "SELECT  sum(transferoutdetail.netamount) AS gross from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        sqr = "Select sum(gross) as gross from ( " & sqr & " UNION ALL " & sqr1 & " )"
                    ElseIf cusrep = 1 Then
                        sqr = "SELECT  sum(saledetail.netamount) AS gross from (sale left join saledetail on sale.invno=saledetail.invno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    ElseIf cusrep = 2 Then
                        sqr = "SELECT  sum(transferoutdetail.netamount) AS gross from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    End If
                    dtGross = pmsFillTable(sqr, asCon)
                    If dtPack.Rows(i)("ProdPack").ToString() = "Blank" Then
                        ' The product name is shown only for packs without an HSN. The characters
                        ' *, (, ) and / are removed from it.
                        dtr2(1) = dtPName.Rows(0)("ProductName").ToString().Replace("*", "").Replace("(", "").Replace(")", "").Replace("/", "")
                    Else
                        dtr2(1) = ""
                    End If
                    ' Because last() picks a single value across all matching lines, a pack that
                    ' spans several products shows the unit, and for Blank packs the name, of only
                    ' one of those products.
                    dtr2(2) = mdlCommon.findstr(dtPName.Rows(0)("unitname").ToString())
                    If saleQty > 0 Then
                        If Not (Int(saleQty) - saleQty = 0) Then
                            saleQty = Val(saleQty)
                        End If
                        ' Column 3 holds the paid quantity only. Free or replacement quantity can
                        ' make the pack qualify for a row while column 3 still shows 0.
                        dtr2(3) = Val(saleQty)
                        totQty += Val(saleQty)
                    Else
                        dtr2(3) = 0
                    End If
                    ' The net quantity is written without its sign. Sales of 10 with credits of 4
                    ' give 6, and sales of 4 with credits of 10 also give 6. The column is
                    ' rewritten only when some credit quantity exists.
                    If lcrall Then
                        ' lcrall takes every credit line of the pack in the period, with no test
                        ' on the party or on the linked sale.
                        dtCrSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,sum(qtyrepl) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select credit.creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) ", asCon)
                        If Not IsDBNull(dtCrSum.Rows(0)("ss").ToString()) Then
                            creditQty += Val(dtCrSum.Rows(0)("ss").ToString())
                        End If
                        If creditQty > 0 Then
                            If saleQty - creditQty > 0 Then
                                dtr2(3) = Val(saleQty - creditQty)
                                totQty += Val(saleQty - creditQty)
                            Else
                                dtr2(3) = Val(-(saleQty - creditQty))
                                totQty += Val(-(saleQty - creditQty))
                            End If
                        End If
                    ElseIf lcr Then
                        ' lcr keeps only credit notes whose linked sale passes a test. retinvno is
                        ' matched against sale.invno either whole or less a "SALE-" or "TOUT-" prefix.
                        ' If the party has an empty bstno and a STATECODE different from the
                        ' company's, the sale's gross must exceed lgross, so 300000 passes a limit
                        ' of 250000. Any other party must have a non-empty bstno.
                        dtCrSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,sum(qtyrepl) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompani.Rows(0)("STATECODE") & "',sale.gross >" & lgross & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) ", asCon)
                        If Not IsDBNull(dtCrSum.Rows(0)("ss").ToString()) Then
                            creditQty += Val(dtCrSum.Rows(0)("ss").ToString())
                        End If
                        If creditQty > 0 Then
                            If saleQty - creditQty > 0 Then
                                dtr2(3) = Val(saleQty - creditQty)
                                totQty += Val(saleQty - creditQty)
                            Else
                                dtr2(3) = Val(-(saleQty - creditQty))
                                totQty += Val(-(saleQty - creditQty))
                            End If
                        End If
                    End If
                    cnt1 = 0
                    cnt2 = 0
                    startCol = 7
                    less3 = 0
                    taxQtyTmp = 0
                    If cusrep = 3 Then
                        ' UNION ALL keeps identical lines that appear in both the sale and
                        ' transfer tables. UNION would collapse them and understate the totals.
                        sqr = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from saledetail where invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                        sqr1 = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                        sqr = sqr & " UNION ALL " & sqr1
                    ElseIf cusrep = 1 Then
                        sqr = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from saledetail where invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                    ElseIf cusrep = 2 Then
                        sqr = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from transferoutdetail where invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                    End If
                    ' dtDetail holds one row per outward line of the pack, with the source columns
                    ' aliased with a 2 suffix. The tax loop below reads them by those aliases.
                    dtDetail = pmsFillTable(sqr, asCon)
                    If lcrall Then
                        ' Credit lines are given the sale column names, with zero line discounts,
                        ' so that the shared loop can read them unchanged. Their free quantity
                        ' column is quantityfree2.
                        sqr = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                        ' dtCrDetail is refilled only when credits are included. Otherwise it
                        ' keeps whatever an earlier pass left, and the credit loop below is
                        ' skipped anyway.
                        dtCrDetail = pmsFillTable(sqr, asCon)
                    ElseIf lcr Then
                        sqr = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompani.Rows(0)("STATECODE") & "',sale.gross >" & lgross & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                        dtCrDetail = pmsFillTable(sqr, asCon)
                    End If
                    detTotal1 = 0
                    detTotal2 = 0
                    j = 0
                    ' Each outward line is costed afresh from rate, quantity, MRP and discount
                    ' through the tax plan named in its taxper, rather than from any stored tax
                    ' figure. The stored amount and discount are used only for arrNet.
                    For j = 0 To dtDetail.Rows.Count - 1
                        ' These fields are assigned directly from the row, so a Null in any of
                        ' them raises a conversion error that ends the routine through DataFailed.
                        ' Only disfornet2 and discountrs2 pass through txcNum first.
                        amount2 = dtDetail.Rows(j)("amount2")
                        discount2 = dtDetail.Rows(j)("discount2")
                        taxRun = 0
                        ' taxtype is trimmed and its quotes doubled before it is embedded in the
                        ' tax-plan query, so a tax name containing an apostrophe still matches its
                        ' taxplan rows.
                        taxtype = dtDetail.Rows(j)("taxper")
                        pqty = dtDetail.Rows(j)("quantity2")
                        freeqty = dtDetail.Rows(j)("freequantity2")
                        saleRate = dtDetail.Rows(j)("rate")
                        dicper = dtDetail.Rows(j)("discountper")
                        mrp = dtDetail.Rows(j)("mrp")
                        ' linedisc gathers the two rupee discounts of the line. They are added on
                        ' top of the percentage discount only in taxonrate 1 components, because
                        ' the MRP-based branches set discount2 to zero.
                        linedisc = txcNum(dtDetail.Rows(j)("disfornet2")) + txcNum(dtDetail.Rows(j)("discountrs2"))
                        ' The tax-plan rows must arrive sorted by orderby. taxTotal, taxRun and
                        ' firstTax carry from one component to the next, so a different order
                        ' changes compounded and tax-on-tax amounts.
                        sqr = "select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxtype)), "'", "''") & "' order by orderby"
                        ' The inner joins keep only components whose account exists in party and
                        ' has a taxplanstructure row. A component missing either is dropped and
                        ' contributes nothing to the row.
                        dtTx = pmsFillTable(sqr, asCon)
                        orgrate = 0
                        ' A null orgrate is passed to mdlCommon.RG_GetSaleRate as zero. The rate
                        ' returned replaces the stored rate for all tax math on this line.
                        If Not IsDBNull(dtDetail.Rows(j)("orgrate")) Then
                            orgrate = Val(dtDetail.Rows(j)("orgrate"))
                        End If
                        saleRate = mdlCommon.RG_GetSaleRate(asCon, orgrate, dtDetail.Rows(j)("rate"), dtTx)
                        ' These running values must start at zero for every line. Otherwise the
                        ' compounding from the previous line would leak into this one.
                        less3 = 0
                        taxableAmt = 0
                        less2 = 0
                        less1 = 0
                        baseAmt = 0
                        taxTotal = 0
                        taxRun = 0
                        netamount = 0
                        TaxsSum = 0
                        j1 = 0
                        taxableAmt = 0
                        less2 = 0
                        less1 = 0
                        baseAmt = 0
                        taxTotal = 0
                        firstTax = 0
                        taxRun = 0
                        netamount = 0
                        TaxsSum = 0
                        tmpVal2 = 0
                        ' A tax name with no matching tax-plan rows is treated as untaxed. Such a
                        ' line can only reach exemptRow.
                        If dtTx.Rows.Count > 0 Then
                            ' Within one line, each component recomputes netamount from the rate
                            ' or the MRP. Earlier components affect later ones only through
                            ' taxTotal, taxRun, firstTax and the sur figures.
                            For j1 = 0 To Val(dtTx.Rows.Count - 1)
                                tmpVal1 = 0
                                TaxsSum += taxTotal
                                ' These reads assign column values to Double variables, so a Null
                                ' taxsur, afterbefore, taxonrate, taxonfree, calculateon or
                                ' lessperonamt ends the routine through DataFailed.
                                taxsur = dtTx.Rows(j1)("taxsur")
                                afterbefore = dtTx.Rows(j1)("afterbefore")
                                taxonrate = dtTx.Rows(j1)("taxonrate")
                                taxonfree = dtTx.Rows(j1)("taxonfree")
                                calculateon = dtTx.Rows(j1)("calculateon")
                                lessperonamt = dtTx.Rows(j1)("lessperonamt")
                                ' taxonrate picks the base. 1 is the sale rate times quantity with
                                ' a percentage discount, 2 is MRP times quantity, and 3 is MRP
                                ' with this component's percent backed out. Any other value leaves
                                ' netamount and discount2 as they stood: zero and the stored
                                ' discount for the first component, or the previous component's
                                ' values after that.
                                If taxonrate = 1 Then
                                    ' noTaxOnFree keeps its default False in this routine, so a
                                    ' non-zero taxonfree always adds free units. With 10 paid and
                                    ' 2 free units at rate 50, netamount and gross2 become 600.
                                    If taxonfree = 0 Then
                                        ' gross2 is the pre-discount value that the percentage
                                        ' discount is taken from. netamount starts equal to it and
                                        ' then receives the compounding and adjustments below.
                                        netamount = saleRate * pqty
                                        gross2 = saleRate * pqty
                                    Else
                                        If Not noTaxOnFree Then
                                            netamount = saleRate * (pqty + freeqty)
                                            gross2 = saleRate * (pqty + freeqty)
                                        Else
                                            netamount = saleRate * pqty
                                            gross2 = saleRate * pqty
                                        End If
                                    End If
                                    If fixedDisc > 0 Then
                                        discount2 = fixedDisc
                                    Else
                                        ' The discount is a percent of gross2 rounded to two
                                        ' decimals. A positive fixedDisc replaces it, and line
                                        ' discounts are added on top. 1000 at 5 percent with a
                                        ' line discount of 20 gives 70.
                                        discount2 = Format(gross2 * dicper / 100, "##########0.00")
                                    End If
                                    If linedisc > 0 Then
                                        discount2 += linedisc
                                    End If
                                ElseIf taxonrate = 2 Then
                                    ' taxonrate 2 bases the component on MRP, and the same
                                    ' taxonfree rule decides whether free units count. With an MRP
                                    ' of 20, 5 paid units and taxonfree 0, netamount is 100.
                                    If taxonfree = 0 Then
                                        netamount = mrp * pqty
                                    Else
                                        If noTaxOnFree Then
                                            netamount = mrp * pqty
                                        Else
                                            netamount = mrp * (pqty + freeqty)
                                        End If
                                    End If
                                    ' MRP-based components are always computed without any
                                    ' discount.
                                    discount2 = 0
                                ElseIf taxonrate = 3 Then
                                    If taxonfree = 0 Then
                                        ' Tax-inclusive MRP is turned back into a pre-tax value
                                        ' using this component's own percent. With an MRP of 112,
                                        ' a percent of 12 and a quantity of 1, the result is 100 /
                                        ' 112 * 112 = 100.
                                        netamount = 100 / (100 + Val(dtTx.Rows(j1)("percent"))) * mrp * pqty
                                    Else
                                        If noTaxOnFree Then
                                            netamount = 100 / (100 + Val(dtTx.Rows(j1)("percent"))) * mrp * pqty
                                        Else
                                            netamount = 100 / (100 + Val(dtTx.Rows(j1)("percent"))) * mrp * (pqty + freeqty)
                                        End If
                                    End If
                                    discount2 = 0
                                End If
                                If calculateon = 2 Then
                                    netamount = netamount
                                Else
                                    ' When calculateon is not 2, the tax already accumulated for
                                    ' this line is added to the amount, so later components
                                    ' compound. With 9 percent on 1000, the first component gives
                                    ' 90 and the next component starts from 1090.
                                    netamount += taxTotal
                                End If
                                If lessperonamt <> 0 Then
                                    ' lessperonamt cuts the amount by a percentage before tax. For
                                    ' example, 1000 with 10 becomes 900.
                                    netamount -= netamount * lessperonamt / 100
                                End If
                                If addPerQty <> 0 Then
                                    netamount += addPerQty * pqty
                                End If
                                If lessDiscPer > 0 Then
                                    discount2 -= discount2 * lessDiscPer / 100
                                End If
                                TaxAmt = 0
                                ' totamount starts at the component's amount. It is moved up by a
                                ' charged tax or down by a taxsur 3 deduction, and baseAmt is then
                                ' replaced for taxsur 2 components before any charge is taken.
                                totamount = netamount
                                baseAmt = totamount
                                ' A component with a negative percent is skipped completely. It
                                ' adds nothing to the tax, the taxable value or the columns.
                                If Val(dtTx.Rows(j1)("percent")) >= 0 Then
                                    ' A taxsur 2 component is charged on tax already computed, not
                                    ' on the goods value. Its base is firstTax when calculateon is
                                    ' 2 and the running taxRun otherwise. A first component of 90
                                    ' and a 10 percent taxsur 2 row with calculateon 2 gives 9.
                                    If dtTx.Rows(j1)("taxsur") = 2 Then
                                        If calculateon = 2 Then
                                            baseAmt = firstTax
                                        Else
                                            baseAmt = taxRun
                                        End If
                                    End If
                                    ' When afterbefore is 1, the tax is charged on the base less
                                    ' discount2, and that net figure becomes taxableAmt. Any other
                                    ' value charges tax on the full base. With a base of 1000, a
                                    ' discount of 50 and 12 percent, the tax is 114 in the first
                                    ' case and 120 in the second.
                                    If dtTx.Rows(j1)("afterbefore") = 1 Then
                                        If dtTx.Rows(j1)("taxsur") = 3 Then
                                            surRun = taxRun - surRun + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            surTotal = surTotal + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            totamount = totamount - (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                        Else
                                            ' While surRun is 0, taxRun simply accumulates. Two 9
                                            ' percent components on 1000 with calculateon 2 give
                                            ' 90 and then 180. An amount held in surRun is taken
                                            ' away before the next charged tax is added, which
                                            ' lowers the base a later taxsur 2 component reads
                                            ' when calculateon is not 2.
                                            taxRun = taxRun - surRun + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            taxTotal = taxTotal + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            ' TaxAmt holds only this component's own charge, and
                                            ' that is what the GST columns receive. taxTotal holds
                                            ' the line's charged sum, which feeds the compounding
                                            ' and firstTax.
                                            TaxAmt = (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            totamount = totamount + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            ' taxableAmt is overwritten by each charged component.
                                            ' When a line has several, the value booked for a
                                            ' component is the one set in its own pass, since
                                            ' booking happens in the same pass as the charge.
                                            taxableAmt = baseAmt - discount2
                                        End If
                                    Else
                                        ' A taxsur 3 component is deducted from totamount and
                                        ' tallied only in surRun and surTotal. TaxAmt stays zero,
                                        ' so it reaches the GST columns only if TAXINQTY overrides
                                        ' the amount below.
                                        If dtTx.Rows(j1)("taxsur") = 3 Then
                                            surRun = taxRun - surRun + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            surTotal = surTotal + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            totamount = totamount - (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                        Else
                                            taxRun = taxRun - surRun + baseAmt * dtTx.Rows(j1)("percent") / 100
                                            taxTotal = taxTotal + baseAmt * dtTx.Rows(j1)("percent") / 100
                                            TaxAmt = baseAmt * dtTx.Rows(j1)("percent") / 100
                                            totamount = totamount + baseAmt * dtTx.Rows(j1)("percent") / 100
                                            taxableAmt = baseAmt
                                        End If
                                    End If
                                    ' firstTax captures the first non-zero running tax total of
                                    ' the line. It stays zero while the leading components produce
                                    ' nothing.
                                    If firstTax = 0 Then
                                        firstTax = taxTotal
                                    End If
                                    If dtTx.Rows(j1)("taxsur") = 1 Then
                                        baseAmt = totamount
                                    ElseIf dtTx.Rows(j1)("taxsur") = 3 Then
                                        baseAmt = totamount
                                    End If
                                    taxInQty = 0
                                    ' A Null TAXINQTY becomes 0, so the percentage amount stands.
                                    ' taxInQty is an Integer, so a fractional value is rounded on
                                    ' assignment: 0.4 becomes 0, and the per-unit charge is then
                                    ' not applied even though the field is non-zero.
                                    taxInQty = IIf(IsDBNull(dtTx.Rows(j1)("TAXINQTY")), 0, dtTx.Rows(j1)("TAXINQTY"))
                                    ' A positive TAXINQTY replaces the percentage amount with a
                                    ' fixed amount per unit. For example, 5 units at 2 give 10.
                                    ' taxableAmt keeps the value computed above.
                                    If taxInQty > 0 Then
                                        TaxAmt = 0
                                        TaxAmt = pqty * dtTx.Rows(j1)("TAXINQTY")
                                    End If
                                    nc = 0
                                    colIdx = 1
                                    j2 = 0
                                    ' A tax amount lands in the column whose party name in
                                    ' dtTaxParty matches the component's account name. colIdx
                                    ' follows dtTaxParty's pcode order and starts at 1, matching
                                    ' the reset loop above.
                                    For j2 = 0 To dtTaxParty.Rows.Count - 1
                                        ' Matching is by pname, not by code, and the loop does not
                                        ' stop at a match. Each dtTaxParty row that carries the
                                        ' component's account name therefore receives the amount
                                        ' in its own column.
                                        If dtTx.Rows(j1)("tx") = dtTaxParty.Rows(j2)("pname") Then
                                            ' GSTTYPE decides the column: 0 goes to SGST, 1 to
                                            ' IGST, 2 to CGST, and 3 or 4 to cess. The
                                            ' empty-string test is needed because Val of an empty
                                            ' GSTTYPE is also zero, and without it untyped rows
                                            ' would be booked as SGST. Each component is rounded
                                            ' to two decimals before it is added, so 45.004 plus
                                            ' 45.004 gives 90.00, not the 90.01 that rounding the
                                            ' sum would give.
                                            If Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 0 And dtTx.Rows(j1)("GSTTYPE").ToString() <> "" Then
                                                sgstAmt += Format(Val(TaxAmt), "########0.00")
                                                totSgst += Format(Val(TaxAmt), "########0.00")
                                            ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 1 Then
                                                igstAmt += Format(Val(TaxAmt), "########0.00")
                                                totIgst += Format(Val(TaxAmt), "########0.00")
                                            ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 2 Then
                                                cgstAmt += Format(Val(TaxAmt), "########0.00")
                                                totCgst += Format(Val(TaxAmt), "########0.00")
                                            ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 4 Or Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 3 Then
                                                cessAmt += Format(Val(TaxAmt), "########0.00")
                                                totCess += Format(Val(TaxAmt), "########0.00")
                                            End If
                                            ' arrTax receives the amount for every matched
                                            ' component, including an untyped one that none of the
                                            ' four GSTTYPE branches above took.
                                            arrTax(colIdx) = Val(arrTax(colIdx)) + Format(Val(TaxAmt), "########0.00")
                                            ' Only CGST and the fall-through branch add to the
                                            ' taxable base. SGST and cess add nothing, because
                                            ' CGST and SGST share one base. An intrastate line of
                                            ' 1000 with 90 CGST and 90 SGST adds 1000 to
                                            ' taxableRow, not 2000. The fall-through branch covers
                                            ' GSTTYPE 1 and also any empty or unlisted type.
                                            If Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 0 And dtTx.Rows(j1)("GSTTYPE").ToString() <> "" Then
                                                taxableRow += 0
                                            ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 2 Then
                                                taxableRow += Val(taxableAmt)
                                            ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 4 Or Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 3 Then
                                                taxableRow += 0
                                            Else
                                                taxableRow += Val(taxableAmt)
                                            End If
                                            arrTaxable(colIdx) = Val(arrTaxable(colIdx)) + Format(Val(taxableAmt), "########0.00")
                                            ' arrNet takes the stored line amount less the stored
                                            ' discount, not the recomputed figures. Every matching
                                            ' component adds it again.
                                            arrNet(colIdx) = Val(arrNet(colIdx)) + (dtDetail.Rows(j)("amount2") - dtDetail.Rows(j)("discount2"))
                                            arrTaxSum(colIdx) = Val(arrTaxSum(colIdx)) + Format(Val(TaxAmt), "########0.00")
                                            arrTaxableSum(colIdx) = Val(arrTaxableSum(colIdx)) + Format(Val(taxableAmt), "########0.00")
                                            arrNetSum(colIdx) = Val(arrNetSum(colIdx)) + (dtDetail.Rows(j)("amount2") - dtDetail.Rows(j)("discount2"))
                                        End If
                                        colIdx = colIdx + 1
                                    Next
                                End If
                            Next
                        Else
                            ' The untaxed value is counted only when an exempt or nil option was
                            ' chosen. For example, 10 units at 50 less a discount of 20 add 480.
                            If Val(dtDetail.Rows(j)("quantity2").ToString()) > 0 And (incExempt Or incNil Or incNonGst) Then
                                exemptRow += Val(dtDetail.Rows(j)("quantity2").ToString()) * Val(dtDetail.Rows(j)("rate")) - Val(dtDetail.Rows(j)("discount2").ToString())
                            End If
                        End If
                    Next
                    curCol = startCol
                    firstIdx = 1
                    curIdx = firstIdx
                    If lcr Or lcrall Then
                        detTotal1 = 0
                        detTotal2 = 0
                        j = 0
                        ' Credit-note lines go through the same tax engine as sales. Their tax and
                        ' taxable amounts are subtracted, so they reduce both this pack's row and
                        ' the grand totals.
                        For j = 0 To dtCrDetail.Rows.Count - 1
                            ' The credit query renamed its columns to the sale aliases, so
                            ' amount2, discount2 and quantity2 are read under those names.
                            ' linedisc adds disfornet2 and discountrs2 without txcNum, which works
                            ' here because both are the literal 0 from the query.
                            amount2 = dtCrDetail.Rows(j)("amount2")
                            discount2 = dtCrDetail.Rows(j)("discount2")
                            taxRun = 0
                            taxtype = dtCrDetail.Rows(j)("taxtype")
                            pqty = dtCrDetail.Rows(j)("quantity2")
                            freeqty = dtCrDetail.Rows(j)("quantityfree2")
                            saleRate = dtCrDetail.Rows(j)("rate1")
                            dicper = dtCrDetail.Rows(j)("discountper")
                            mrp = dtCrDetail.Rows(j)("mrp")
                            linedisc = dtCrDetail.Rows(j)("disfornet2") + dtCrDetail.Rows(j)("discountrs2")
                            ' The tax-plan lookup is the same query used for sales, keyed on the
                            ' credit line's trimmed and quote-escaped taxtype.
                            dtTx = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxtype)), "'", "''") & "' order by orderby", asCon)
                            orgrate = 0
                            If Not IsDBNull(dtCrDetail.Rows(j)("orgrate")) Then
                                orgrate = Val(dtCrDetail.Rows(j)("orgrate"))
                            End If
                            ' The rate from MR_GetSaleRate holds only for statuses other than F,
                            ' B, E and P, because those statuses overwrite it just below.
                            saleRate = MR_GetSaleRate(orgrate, dtCrDetail.Rows(j)("rate"), dtTx)
                            ' For scheme statuses F, B and E, the rate is spread over paid plus
                            ' free units. A scheme of 10+2 with rate1 60 and quantity 12 gives
                            ' schemeAmt = 10 * 60 / 12 * 12 = 600, so saleRate becomes 50. An
                            ' empty scheme leaves saleRate equal to rate1.
                            If dtCrDetail.Rows(j)("status").ToString = "F" Or dtCrDetail.Rows(j)("status").ToString = "B" Or dtCrDetail.Rows(j)("status").ToString = "E" Then
                                schemeStr = dtCrDetail.Rows(j)("scheme").ToString
                                If schemeStr = "" Or InStr(schemeStr, "+") = 0 Then
                                    ' A scheme with no plus sign, such as 10, is handled like an
                                    ' empty one. schemeAmt is rate1 times quantity, so the
                                    ' division below gives back rate1: 12 units at 60 give 720,
                                    ' and 720 / 12 = 60.
                                    schemeAmt = dtCrDetail.Rows(j)("rate1") * dtCrDetail.Rows(j)("quantity2")
                                Else
                                    ' InStr returns the 1-based position of the first plus, so for
                                    ' 10+2 plusPos is 3, schemeQty is Val of 10 and schemeFree is
                                    ' Val of 2. Mid with the trimmed length as its count simply
                                    ' runs to the end of the text.
                                    plusPos = InStr(schemeStr, "+")
                                    schemeLen = Len(LTrim(RTrim(schemeStr)))
                                    schemeQty = Val(Mid(schemeStr, 1, plusPos - 1))
                                    schemeFree = Val(Mid(schemeStr, plusPos + 1, schemeLen))
                                    schemeTotal = schemeQty + schemeFree
                                    schemeAmt = 0
                                    ' A scheme such as 0+0 gives schemeTotal 0. schemeAmt then
                                    ' stays 0, and for a non-zero quantity saleRate becomes 0, so
                                    ' taxonrate 1 components add no tax, while MRP-based
                                    ' components still compute from mrp.
                                    If schemeTotal > 0 Then
                                        schemeAmt = schemeQty * dtCrDetail.Rows(j)("rate1") / schemeTotal * dtCrDetail.Rows(j)("quantity2")
                                    End If
                                End If
                                saleRate = schemeAmt / dtCrDetail.Rows(j)("quantity2")
                            ElseIf dtCrDetail.Rows(j)("status").ToString = "P" Then
                                ' Status P reverses only the price difference per unit. For
                                ' example, rate2 120 and rate1 100 give 20.
                                saleRate = dtCrDetail.Rows(j)("rate2") - dtCrDetail.Rows(j)("rate1")
                            End If
                            less3 = 0
                            taxableAmt = 0
                            less2 = 0
                            less1 = 0
                            baseAmt = 0
                            taxTotal = 0
                            taxRun = 0
                            netamount = 0
                            TaxsSum = 0
                            j1 = 0
                            taxableAmt = 0
                            less2 = 0
                            less1 = 0
                            baseAmt = 0
                            taxTotal = 0
                            firstTax = 0
                            taxRun = 0
                            netamount = 0
                            TaxsSum = 0
                            tmpVal2 = 0
                            ' This is the sale component loop repeated on the credit line. The
                            ' difference is at column booking, where each matched amount is
                            ' subtracted from the pack's GST figures and the grand totals.
                            If dtTx.Rows.Count > 0 Then
                                For j1 = 0 To Val(dtTx.Rows.Count - 1)
                                    tmpVal1 = 0
                                    TaxsSum += taxTotal
                                    taxsur = dtTx.Rows(j1)("taxsur")
                                    afterbefore = dtTx.Rows(j1)("afterbefore")
                                    taxonrate = dtTx.Rows(j1)("taxonrate")
                                    taxonfree = dtTx.Rows(j1)("taxonfree")
                                    calculateon = dtTx.Rows(j1)("calculateon")
                                    lessperonamt = dtTx.Rows(j1)("lessperonamt")
                                    If taxonrate = 1 Then
                                        If taxonfree = 0 Then
                                            netamount = saleRate * pqty
                                            gross2 = saleRate * pqty
                                        Else
                                            If Not noTaxOnFree Then
                                                netamount = saleRate * (pqty + freeqty)
                                                gross2 = saleRate * (pqty + freeqty)
                                            Else
                                                netamount = saleRate * pqty
                                                gross2 = saleRate * pqty
                                            End If
                                        End If
                                        If fixedDisc > 0 Then
                                            discount2 = fixedDisc
                                        Else
                                            discount2 = Format(gross2 * dicper / 100, "##########0.00")
                                        End If
                                        If linedisc > 0 Then
                                            discount2 += linedisc
                                        End If
                                    ElseIf taxonrate = 2 Then
                                        If taxonfree = 0 Then
                                            netamount = mrp * pqty
                                        Else
                                            If noTaxOnFree Then
                                                netamount = mrp * pqty
                                            Else
                                                netamount = mrp * (pqty + freeqty)
                                            End If
                                        End If
                                        discount2 = 0
                                    ElseIf taxonrate = 3 Then
                                        If taxonfree = 0 Then
                                            netamount = 100 / (100 + Val(dtTx.Rows(j1)("percent"))) * mrp * pqty
                                        Else
                                            If noTaxOnFree Then
                                                netamount = 100 / (100 + Val(dtTx.Rows(j1)("percent"))) * mrp * pqty
                                            Else
                                                netamount = 100 / (100 + Val(dtTx.Rows(j1)("percent"))) * mrp * (pqty + freeqty)
                                            End If
                                        End If
                                        discount2 = 0
                                    End If
                                    If calculateon = 2 Then
                                        netamount = netamount
                                    Else
                                        netamount += taxTotal
                                    End If
                                    If lessperonamt <> 0 Then
                                        netamount -= netamount * lessperonamt / 100
                                    End If
                                    If addPerQty <> 0 Then
                                        netamount += addPerQty * pqty
                                    End If
                                    If lessDiscPer > 0 Then
                                        discount2 -= discount2 * lessDiscPer / 100
                                    End If
                                    TaxAmt = 0
                                    totamount = netamount
                                    baseAmt = totamount
                                    If Val(dtTx.Rows(j1)("percent")) >= 0 Then
                                        If dtTx.Rows(j1)("taxsur") = 2 Then
                                            If calculateon = 2 Then
                                                baseAmt = firstTax
                                            Else
                                                baseAmt = taxRun
                                            End If
                                        End If
                                        If dtTx.Rows(j1)("afterbefore") = 1 Then
                                            If dtTx.Rows(j1)("taxsur") = 3 Then
                                                surRun = taxRun - surRun + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                surTotal = surTotal + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                totamount = totamount - (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            Else
                                                taxRun = taxRun - surRun + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                taxTotal = taxTotal + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                TaxAmt = (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                totamount = totamount + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                taxableAmt = baseAmt - discount2
                                            End If
                                        Else
                                            If dtTx.Rows(j1)("taxsur") = 3 Then
                                                surRun = taxRun - surRun + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                surTotal = surTotal + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                totamount = totamount - (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                            Else
                                                taxRun = taxRun - surRun + baseAmt * dtTx.Rows(j1)("percent") / 100
                                                taxTotal = taxTotal + baseAmt * dtTx.Rows(j1)("percent") / 100
                                                TaxAmt = baseAmt * dtTx.Rows(j1)("percent") / 100
                                                totamount = totamount + baseAmt * dtTx.Rows(j1)("percent") / 100
                                                taxableAmt = baseAmt
                                            End If
                                        End If
                                        If firstTax = 0 Then
                                            firstTax = taxTotal
                                        End If
                                        If dtTx.Rows(j1)("taxsur") = 1 Then
                                            baseAmt = totamount
                                        ElseIf dtTx.Rows(j1)("taxsur") = 3 Then
                                            baseAmt = totamount
                                        End If
                                        taxInQty = 0
                                        taxInQty = IIf(IsDBNull(dtTx.Rows(j1)("TAXINQTY")), 0, dtTx.Rows(j1)("TAXINQTY"))
                                        If taxInQty > 0 Then
                                            TaxAmt = 0
                                            TaxAmt = pqty * dtTx.Rows(j1)("TAXINQTY")
                                        End If
                                        nc = 0
                                        colIdx = 1
                                        j2 = 0
                                        For j2 = 0 To dtTaxParty.Rows.Count - 1
                                            If dtTx.Rows(j1)("tx") = dtTaxParty.Rows(j2)("pname") Then
                                                If Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 0 And dtTx.Rows(j1)("GSTTYPE").ToString() <> "" Then
                                                    ' Credit tax lowers both the pack figures and the
                                                    ' running grand totals, using the same GSTTYPE
                                                    ' mapping and rounding as sales.
                                                    sgstAmt -= Format(Val(TaxAmt), "########0.00")
                                                    totSgst -= Format(Val(TaxAmt), "########0.00")
                                                ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 1 Then
                                                    igstAmt -= Format(Val(TaxAmt), "########0.00")
                                                    totIgst -= Format(Val(TaxAmt), "########0.00")
                                                ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 2 Then
                                                    cgstAmt -= Format(Val(TaxAmt), "########0.00")
                                                    totCgst -= Format(Val(TaxAmt), "########0.00")
                                                ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 4 Or Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 3 Then
                                                    cessAmt -= Format(Val(TaxAmt), "########0.00")
                                                    totCess -= Format(Val(TaxAmt), "########0.00")
                                                End If
                                                arrTax(colIdx) = Val(arrTax(colIdx)) + Format(Val(TaxAmt), "########0.00")
                                                If Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 0 And dtTx.Rows(j1)("GSTTYPE").ToString() <> "" Then
                                                    taxableRow -= 0
                                                ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 2 Then
                                                    taxableRow -= Val(taxableAmt)
                                                ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 4 Or Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 3 Then
                                                    taxableRow -= 0
                                                Else
                                                    taxableRow -= Val(taxableAmt)
                                                End If
                                            End If
                                            colIdx = colIdx + 1
                                        Next
                                    End If
                                Next
                            Else
                                If (Val(dtCrDetail.Rows(j)("quantity2")) And (incExempt Or incNil Or incNonGst)) > 0 Then
                                    exemptRow = exemptRow - (dtCrDetail.Rows(j)("quantity2") * dtCrDetail.Rows(j)("rate1") - dtCrDetail.Rows(j)("discount2"))
                                End If
                            End If
                        Next
                    End If
                    ' The columns are 0 for HSN, 1 for description, 2 for unit, 3 for quantity, 4
                    ' for total value, 5 for taxable value, 6 for IGST, 7 for CGST, 8 for SGST and
                    ' 9 for cess.
                    dtr2(7) = Format(Val(cgstAmt), "########0.00")
                    dtr2(8) = Format(Val(sgstAmt), "########0.00")
                    dtr2(9) = Format(Val(cessAmt), "########0.00")
                    dtr2(6) = Format(Val(igstAmt), "########0.00")
                    ' A row with quantity but no taxable value and no tax shows exemptRow as both
                    ' its total and its taxable value.
                    If Val(dtr2(3)) > 0 And Val(Val(taxableRow) + Val(cgstAmt) + Val(sgstAmt) + Val(igstAmt) + Val(cessAmt)) = 0 Then
                        dtr2(4) = Format(Val(exemptRow), "########0.00")
                        dtr2(5) = Format(Val(exemptRow), "########0.00")
                        ' The grand totals take the rounded strings converted back with Val, so
                        ' they add exactly the two-decimal figures shown in this row.
                        taxvaluetot += Val(Format(Val(exemptRow), "########0.00"))
                        totval += Val(Format(Val(exemptRow), "########0.00"))
                    Else
                        ' The total is the taxable value plus the untaxed value plus every tax. A
                        ' taxable value of 1000 with 90 CGST and 90 SGST gives 1180 total and 1000
                        ' taxable.
                        dtr2(4) = Format(Val(taxableRow) + Val(exemptRow) + Val(cgstAmt) + Val(sgstAmt) + Val(igstAmt) + Val(cessAmt), "########0.00")
                        dtr2(5) = Format(Val(taxableRow) + Val(exemptRow), "########0.00")
                        taxvaluetot += Val(Format(Val(taxableRow) + Val(exemptRow), "########0.00"))
                        totval += Val(Format(Val(taxableRow) + Val(exemptRow) + Val(cgstAmt) + Val(sgstAmt) + Val(igstAmt) + Val(cessAmt), "########0.00"))
                    End If
                    totTaxableRow += taxableRow
                    totExtra += rowExtra
                    ' These must be zeroed here, because the start of the next pack does not clear
                    ' them.
                    taxableRow = 0
                    rowExtra = 0
                    exemptRow = 0
                    ' Rows.Add attaches the filled row at the end of dtMain. Rows follow the
                    ' sorted pack order because the packs are visited in that order.
                    dtMain.Rows.Add(dtr2)
                    rowNo = rowNo + 1
                Else
                    ' This branch handles packs that have only credit-note lines in the period.
                    ' Their credit quantity is shown as positive, while their tax and taxable
                    ' amounts come out negative.
                    If lcr Or lcrall Then
                        ' dtTrSum is reused for the credit sums. They are added into saleQty,
                        ' saleFreeQty and saleReplQty, which here hold outward sums that failed
                        ' the outward test, normally zero. lcrall takes every credit line of the
                        ' pack, while lcr keeps only lines passing the linked-sale test.
                        If lcrall Then
                            dtTrSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,sum(qtyrepl) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select credit.creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) ", asCon)
                        ElseIf lcr Then
                            dtTrSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,sum(qtyrepl) as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompani.Rows(0)("STATECODE") & "',sale.gross >" & lgross & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) ", asCon)
                        End If
                        If Not IsDBNull(dtTrSum.Rows(0)("ss").ToString()) Then
                            saleQty += Val(dtTrSum.Rows(0)("ss").ToString())
                        End If
                        If Not IsDBNull(dtTrSum.Rows(0)("ssfree").ToString()) Then
                            saleFreeQty += Val(dtTrSum.Rows(0)("ssfree").ToString())
                        End If
                        If Not IsDBNull(dtTrSum.Rows(0)("ssrepl").ToString()) Then
                            saleReplQty += Val(dtTrSum.Rows(0)("ssrepl").ToString())
                        End If
                        If Not IsDBNull(dtTrSum.Rows(0)("SSS").ToString()) Then
                            sumAmount += Val(dtTrSum.Rows(0)("SSS").ToString())
                        End If
                        If Not IsDBNull(dtTrSum.Rows(0)("sssdis").ToString()) Then
                            sumDiscount += Val(dtTrSum.Rows(0)("sssdis").ToString())
                        End If
                        If Not IsDBNull(dtTrSum.Rows(0)("esssfree").ToString()) Then
                            sumFreeValue += Val(dtTrSum.Rows(0)("esssfree").ToString())
                        End If
                        ' The credit-only row is added only when the credit quantities are
                        ' positive. A pack with no qualifying outward lines and no qualifying
                        ' credit lines produces no row at all.
                        If saleQty > 0 Or saleFreeQty > 0 Or saleReplQty > 0 Then
                            dtr2 = dtMain.NewRow()
                            dtr2(0) = If(dtPack.Rows(i)("ProdPack").ToString() = "Blank", "", dtPack.Rows(i)("ProdPack"))
                            ' Name and unit come from the credit lines, since there are no outward
                            ' lines to take them from. The same last() rule picks one product's
                            ' values.
                            sqr = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and creditdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                            dtPName = pmsFillTable(sqr, asCon)
                            sqr = "SELECT  sum(creditdetail.amount) AS gross from (credit left join creditdetail on credit.creditno=creditdetail.creditno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                            dtGross = pmsFillTable(sqr, asCon)
                            If dtPack.Rows(i)("ProdPack").ToString() = "Blank" Then
                                dtr2(1) = dtPName.Rows(0)("ProductName").ToString().Replace("*", "").Replace("(", "").Replace(")", "").Replace("/", "")
                            Else
                                dtr2(1) = ""
                            End If
                            dtr2(2) = mdlCommon.findstr(dtPName.Rows(0)("unitname").ToString())
                            If saleQty > 0 Then
                                If Not (Int(saleQty) - saleQty = 0) Then
                                    saleQty = Val(saleQty)
                                End If
                                ' No netting happens here, because there is no outward quantity to
                                ' net against. Column 3 and totQty take the summed credit
                                ' quantity.
                                dtr2(3) = Val(saleQty)
                                totQty += Val(saleQty)
                            Else
                                dtr2(3) = 0
                            End If
                            cnt1 = 0
                            cnt2 = 0
                            startCol = 7
                            less3 = 0
                            taxQtyTmp = 0
                            If lcrall Then
                                ' These columns keep their own names, unlike the credit query
                                ' above. The loop below reads amount, quantity and quantityfree to
                                ' match.
                                sqr = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                                dtCrDetail = pmsFillTable(sqr, asCon)
                            ElseIf lcr Then
                                sqr = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompani.Rows(0)("STATECODE") & "',sale.gross >" & lgross & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & EXEADD & " " & EXEADDS & " " & EXEADDB & "  or product.gstProdCategory is null )) "
                                dtCrDetail = pmsFillTable(sqr, asCon)
                            End If
                            curCol = startCol
                            firstIdx = 1
                            curIdx = firstIdx
                            If lcr Or lcrall Then
                                detTotal1 = 0
                                detTotal2 = 0
                                j = 0
                                For j = 0 To dtCrDetail.Rows.Count - 1
                                    amount2 = dtCrDetail.Rows(j)("amount")
                                    discount2 = dtCrDetail.Rows(j)("discount")
                                    taxRun = 0
                                    taxtype = dtCrDetail.Rows(j)("taxtype")
                                    pqty = dtCrDetail.Rows(j)("quantity")
                                    freeqty = dtCrDetail.Rows(j)("quantityfree")
                                    saleRate = dtCrDetail.Rows(j)("rate1")
                                    dicper = dtCrDetail.Rows(j)("discountper")
                                    mrp = dtCrDetail.Rows(j)("mrp")
                                    linedisc = dtCrDetail.Rows(j)("disfornet") + dtCrDetail.Rows(j)("discountrs")
                                    ' Each credit line fetches its own tax components by taxtype,
                                    ' exactly as the other credit loop does.
                                    dtTx = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxtype)), "'", "''") & "' order by orderby", asCon)
                                    orgrate = 0
                                    If Not IsDBNull(dtCrDetail.Rows(j)("orgrate")) Then
                                        orgrate = Val(dtCrDetail.Rows(j)("orgrate"))
                                    End If
                                    ' MR_GetSaleRate receives the rate column, which in this query
                                    ' is an alias of rate1.
                                    saleRate = MR_GetSaleRate(orgrate, dtCrDetail.Rows(j)("rate"), dtTx)
                                    If dtCrDetail.Rows(j)("status").ToString = "F" Or dtCrDetail.Rows(j)("status").ToString = "B" Or dtCrDetail.Rows(j)("status").ToString = "E" Then
                                        schemeStr = dtCrDetail.Rows(j)("scheme").ToString
                                        If schemeStr = "" Or InStr(schemeStr, "+") = 0 Then
                                            schemeAmt = dtCrDetail.Rows(j)("rate1") * dtCrDetail.Rows(j)("quantity")
                                        Else
                                            plusPos = InStr(schemeStr, "+")
                                            schemeLen = Len(LTrim(RTrim(schemeStr)))
                                            schemeQty = Val(Mid(schemeStr, 1, plusPos - 1))
                                            schemeFree = Val(Mid(schemeStr, plusPos + 1, schemeLen))
                                            schemeTotal = schemeQty + schemeFree
                                            schemeAmt = 0
                                            If schemeTotal > 0 Then
                                                schemeAmt = schemeQty * dtCrDetail.Rows(j)("rate1") / schemeTotal * dtCrDetail.Rows(j)("quantity")
                                            End If
                                        End If
                                        ' This division uses the quantity column name, because
                                        ' this query does not alias it to quantity2.
                                        saleRate = schemeAmt / dtCrDetail.Rows(j)("quantity")
                                    ElseIf dtCrDetail.Rows(j)("status").ToString = "P" Then
                                        saleRate = dtCrDetail.Rows(j)("rate2") - dtCrDetail.Rows(j)("rate1")
                                    End If
                                    less3 = 0
                                    taxableAmt = 0
                                    less2 = 0
                                    less1 = 0
                                    baseAmt = 0
                                    taxTotal = 0
                                    taxRun = 0
                                    netamount = 0
                                    TaxsSum = 0
                                    j1 = 0
                                    taxableAmt = 0
                                    less2 = 0
                                    less1 = 0
                                    baseAmt = 0
                                    taxTotal = 0
                                    firstTax = 0
                                    taxRun = 0
                                    netamount = 0
                                    TaxsSum = 0
                                    tmpVal2 = 0
                                    ' This is the same component loop again. Each matched
                                    ' component's tax is subtracted from the pack figures and the
                                    ' grand totals, with the same GSTTYPE routing and two-decimal
                                    ' rounding.
                                    If dtTx.Rows.Count > 0 Then
                                        For j1 = 0 To Val(dtTx.Rows.Count - 1)
                                            tmpVal1 = 0
                                            TaxsSum += taxTotal
                                            taxsur = dtTx.Rows(j1)("taxsur")
                                            afterbefore = dtTx.Rows(j1)("afterbefore")
                                            taxonrate = dtTx.Rows(j1)("taxonrate")
                                            taxonfree = dtTx.Rows(j1)("taxonfree")
                                            calculateon = dtTx.Rows(j1)("calculateon")
                                            lessperonamt = dtTx.Rows(j1)("lessperonamt")
                                            If taxonrate = 1 Then
                                                If taxonfree = 0 Then
                                                    netamount = saleRate * pqty
                                                    gross2 = saleRate * pqty
                                                Else
                                                    If Not noTaxOnFree Then
                                                        netamount = saleRate * (pqty + freeqty)
                                                        gross2 = saleRate * (pqty + freeqty)
                                                    Else
                                                        netamount = saleRate * pqty
                                                        gross2 = saleRate * pqty
                                                    End If
                                                End If
                                                If fixedDisc > 0 Then
                                                    discount2 = fixedDisc
                                                Else
                                                    discount2 = Format(gross2 * dicper / 100, "##########0.00")
                                                End If
                                                If linedisc > 0 Then
                                                    discount2 += linedisc
                                                End If
                                            ElseIf taxonrate = 2 Then
                                                If taxonfree = 0 Then
                                                    netamount = mrp * pqty
                                                Else
                                                    If noTaxOnFree Then
                                                        netamount = mrp * pqty
                                                    Else
                                                        netamount = mrp * (pqty + freeqty)
                                                    End If
                                                End If
                                                discount2 = 0
                                            ElseIf taxonrate = 3 Then
                                                If taxonfree = 0 Then
                                                    netamount = 100 / (100 + Val(dtTx.Rows(j1)("percent"))) * mrp * pqty
                                                Else
                                                    If noTaxOnFree Then
                                                        netamount = 100 / (100 + Val(dtTx.Rows(j1)("percent"))) * mrp * pqty
                                                    Else
                                                        netamount = 100 / (100 + Val(dtTx.Rows(j1)("percent"))) * mrp * (pqty + freeqty)
                                                    End If
                                                End If
                                                discount2 = 0
                                            End If
                                            If calculateon = 2 Then
                                                netamount = netamount
                                            Else
                                                netamount += taxTotal
                                            End If
                                            If lessperonamt <> 0 Then
                                                netamount -= netamount * lessperonamt / 100
                                            End If
                                            If addPerQty <> 0 Then
                                                netamount += addPerQty * pqty
                                            End If
                                            If lessDiscPer > 0 Then
                                                discount2 -= discount2 * lessDiscPer / 100
                                            End If
                                            TaxAmt = 0
                                            totamount = netamount
                                            baseAmt = totamount
                                            If Val(dtTx.Rows(j1)("percent")) >= 0 Then
                                                If dtTx.Rows(j1)("taxsur") = 2 Then
                                                    If calculateon = 2 Then
                                                        baseAmt = firstTax
                                                    Else
                                                        baseAmt = taxRun
                                                    End If
                                                End If
                                                If dtTx.Rows(j1)("afterbefore") = 1 Then
                                                    If dtTx.Rows(j1)("taxsur") = 3 Then
                                                        surRun = taxRun - surRun + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                        surTotal = surTotal + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                        totamount = totamount - (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                    Else
                                                        taxRun = taxRun - surRun + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                        taxTotal = taxTotal + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                        TaxAmt = (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                        totamount = totamount + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                        taxableAmt = baseAmt - discount2
                                                    End If
                                                Else
                                                    If dtTx.Rows(j1)("taxsur") = 3 Then
                                                        surRun = taxRun - surRun + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                        surTotal = surTotal + (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                        totamount = totamount - (baseAmt - discount2) * dtTx.Rows(j1)("percent") / 100
                                                    Else
                                                        taxRun = taxRun - surRun + baseAmt * dtTx.Rows(j1)("percent") / 100
                                                        taxTotal = taxTotal + baseAmt * dtTx.Rows(j1)("percent") / 100
                                                        TaxAmt = baseAmt * dtTx.Rows(j1)("percent") / 100
                                                        totamount = totamount + baseAmt * dtTx.Rows(j1)("percent") / 100
                                                        taxableAmt = baseAmt
                                                    End If
                                                End If
                                                If firstTax = 0 Then
                                                    firstTax = taxTotal
                                                End If
                                                If dtTx.Rows(j1)("taxsur") = 1 Then
                                                    baseAmt = totamount
                                                ElseIf dtTx.Rows(j1)("taxsur") = 3 Then
                                                    baseAmt = totamount
                                                End If
                                                taxInQty = 0
                                                taxInQty = IIf(IsDBNull(dtTx.Rows(j1)("TAXINQTY")), 0, dtTx.Rows(j1)("TAXINQTY"))
                                                If taxInQty > 0 Then
                                                    TaxAmt = 0
                                                    TaxAmt = pqty * dtTx.Rows(j1)("TAXINQTY")
                                                End If
                                                nc = 0
                                                colIdx = 1
                                                j2 = 0
                                                For j2 = 0 To dtTaxParty.Rows.Count - 1
                                                    If dtTx.Rows(j1)("tx") = dtTaxParty.Rows(j2)("pname") Then
                                                        If Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 0 And dtTx.Rows(j1)("GSTTYPE").ToString() <> "" Then
                                                            sgstAmt -= Format(Val(TaxAmt), "########0.00")
                                                            totSgst -= Format(Val(TaxAmt), "########0.00")
                                                        ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 1 Then
                                                            igstAmt -= Format(Val(TaxAmt), "########0.00")
                                                            totIgst -= Format(Val(TaxAmt), "########0.00")
                                                        ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 2 Then
                                                            cgstAmt -= Format(Val(TaxAmt), "########0.00")
                                                            totCgst -= Format(Val(TaxAmt), "########0.00")
                                                        ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 4 Or Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 3 Then
                                                            cessAmt -= Format(Val(TaxAmt), "########0.00")
                                                            totCess -= Format(Val(TaxAmt), "########0.00")
                                                        End If
                                                        arrTax(colIdx) = Val(arrTax(colIdx)) + Format(Val(TaxAmt), "########0.00")
                                                        If Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 0 And dtTx.Rows(j1)("GSTTYPE").ToString() <> "" Then
                                                            taxableRow -= 0
                                                        ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 2 Then
                                                            taxableRow -= Val(taxableAmt)
                                                        ElseIf Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 4 Or Val(dtTx.Rows(j1)("GSTTYPE").ToString()) = 3 Then
                                                            taxableRow -= 0
                                                        Else
                                                            taxableRow -= Val(taxableAmt)
                                                        End If
                                                    End If
                                                    colIdx = colIdx + 1
                                                Next
                                            End If
                                        Next
                                    Else
                                        ' Here any positive quantity reduces exemptRow, whatever
                                        ' the exempt or nil options are.
                                        If Val(dtCrDetail.Rows(j)("quantity")) > 0 Then
                                            exemptRow = exemptRow - (dtCrDetail.Rows(j)("quantity") * dtCrDetail.Rows(j)("rate1") - dtCrDetail.Rows(j)("discount"))
                                        End If
                                    End If
                                Next
                            End If
                            dtr2(7) = Format(Val(cgstAmt), "########0.00")
                            dtr2(8) = Format(Val(sgstAmt), "########0.00")
                            dtr2(9) = Format(Val(cessAmt), "########0.00")
                            dtr2(6) = Format(Val(igstAmt), "########0.00")
                            ' Column 5 and the taxable grand total take taxableRow first. The test
                            ' below may then overwrite the column and add exemptRow to the grand
                            ' total as well.
                            dtr2(5) = Format(Val(taxableRow), "########0.00")
                            taxvaluetot += Val(Format(Val(taxableRow), "########0.00"))
                            ' For a credit-only row, taxableRow is usually negative, so the test
                            ' fails and column 4 is the taxable value plus taxes, without
                            ' exemptRow. A credit of 1000 taxable with 90 CGST and 90 SGST gives
                            ' -1180 in column 4 and -1000 in column 5.
                            If Val(dtr2(3)) > 0 And Val(Val(taxableRow) + Val(cgstAmt) + Val(sgstAmt) + Val(igstAmt) + Val(cessAmt)) = 0 Then
                                dtr2(4) = Format(Val(exemptRow), "########0.00")
                                dtr2(5) = Format(Val(exemptRow), "########0.00")
                                taxvaluetot += Val(Format(Val(exemptRow), "########0.00"))
                                totval += Val(Format(Val(exemptRow), "########0.00"))
                            Else
                                dtr2(4) = Format(Val(taxableRow) + Val(cgstAmt) + Val(sgstAmt) + Val(igstAmt) + Val(cessAmt), "########0.00")
                                totval += Val(Format(Val(taxableRow) + Val(cgstAmt) + Val(sgstAmt) + Val(igstAmt) + Val(cessAmt), "########0.00"))
                            End If
                            totTaxableRow += taxableRow
                            totExtra += rowExtra
                            taxableRow = 0
                            rowExtra = 0
                            exemptRow = 0
                            ' The credit-only row is appended in the pack's sorted position, just
                            ' like an outward row.
                            dtMain.Rows.Add(dtr2)
                            rowNo = rowNo + 1
                        End If
                    End If
                End If
            Next
            rowsNo = 0
            ' ToTable with True returns the distinct values of the first column. Rows already in
            ' dtMain before the call count toward that number.
            dtDistinct = dtMain.DefaultView.ToTable(True, New String() {"Summary For HSN(12)"})
            rowsNo = dtDistinct.Rows.Count
            ' Row 1 receives the HSN count and the grand totals, with each total rounded to two
            ' decimals when written.
            dtMain.Rows(1)(0) = rowsNo - 3
            ' Each row's totals were already rounded to two decimals before being added, and the
            ' tax totals were built from rounded components, so this final Format only fixes their
            ' shape for display.
            dtMain.Rows(1)(4) = Format(totval, "#######0.00")
            dtMain.Rows(1)(5) = Format(taxvaluetot, "#######0.00")
            dtMain.Rows(1)(6) = Format(totIgst, "#######0.00")
            dtMain.Rows(1)(7) = Format(totCgst, "#######0.00")
            dtMain.Rows(1)(8) = Format(totSgst, "#######0.00")
            dtMain.Rows(1)(9) = Format(totCess, "#######0.00")
        End If
        ' Without this exit, the normal path would run into the handler below and show a message
        ' box with an empty description.
        Exit Sub
DataFailed:
        ' Only the error's message is shown. Rows added to dtMain before the failure stay there,
        ' and row 1 gets no totals, because they are written only at the very end.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
