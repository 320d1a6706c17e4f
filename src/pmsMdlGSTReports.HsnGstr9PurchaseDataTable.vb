' Produces GST inward-supply summary rows from purchases and transfers in, grouped by product pack
' and tax name, optionally net of debit notes. The steps run in a fixed order. First the source
' picker sets iFlag. The tax accounts used in the period then give the tax parties. Next the
' scratch tables temp1 and temp in the database are emptied and refilled to form the pack list.
' Each pack and tax name then gets its quantity sums, a per-line recomputation of tax through the
' ordered tax plan components, and its debit deductions. Row totals, per-party arrays and grand
' totals are shared variables that the loop resets at set points, and the grand totals reach
' dtMain row 1 only after every pack row has been appended.
Imports brimeRa.mdlCommon
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
#Region "Sales GSTR 9"

    ''' <summary>
    ''' Builds one dtMain row per product pack and tax name from inward purchases, transfers in and,
    ''' when lcr or lcrall is set, debit notes. It then writes grand totals into dtMain row 1.
    ''' dtMain must already hold at least two rows and the columns the code writes by index. Rows
    ''' are only appended, never cleared.
    ''' </summary>
    Private Sub MR_PrepairDataTableForGSTR9(dtMain As DataTable, FromDate As Date, ToDate As Date,
                                         asCon As OleDbConnection, exemptrate As Boolean, nilrate As Boolean, nongstrate As Boolean,
                                         oninvdt As Boolean, Optional useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional lcrall As Boolean = False)
        ' With On Error Resume Next, any failing query, conversion or missing row goes on to the
        ' next statement. A report row can still be added with some cells left unset.
        On Error Resume Next

        ' These tables are filled by assigning the result of pmsFillTable, so the empty instance
        ' made by New is replaced at first use. dtPurSum is refilled for every pack and tax name,
        ' and only its first row is ever read.
        Dim dtUGross As New DataTable
        Dim dtProduct As New DataTable
        Dim dtTemp0 As New DataTable
        Dim dtTemp1 As New DataTable
        Dim dtPurSum As New DataTable
        Dim asDrMain As DataRow
        Dim dtTemp2 As New DataTable
        Dim dtTemp3 As New DataTable
        Dim dtTemp4 As New DataTable
        Dim dtTemp5 As New DataTable
        Dim dtTemp6 As New DataTable
        Dim dtggross As New DataTable

        ' dblUnregLimit is fixed once, before the pack loop, and reused by every lcr query.
        ' dblRate is worked out again for each detail line from RG_GetSaleRate or MR_GetSaleRate.
        ' dblSchemeAmt is only set for debit lines with status F, B or E.
        Dim dblTaxSum, dblUnregLimit, dblRate, dblOrgRate, dblSchemeAmt As Double
        Dim iFlag, intHsnCount, i As Integer
        Dim sQuery, sQuery2, sCaption, sWidth, sOption As String

        Dim dtTaxPlan As New DataTable
        Dim dtTaxPlanStructure As New DataTable
        Dim dtParty As New DataTable
        Dim dtcomp As New DataTable

        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        ' The limit comes from the parameter2 field GSTUNREGINVOICEVALUE. A missing row, or a
        ' value that is not above zero, falls back to 250000. The limit only affects which debit
        ' notes lcr takes in.
        sQuery = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtUGross = pmsFillTable(sQuery, asCon)
        If dtUGross.Rows.Count > 0 Then
            ' Val reads only the leading number of the text, while CDbl on the next line needs the
            ' whole text to be numeric. If CDbl fails, On Error Resume Next passes over the
            ' statement and dblUnregLimit keeps its initial value of 0.
            If Val(dtUGross.Rows(0)("ugross")) > 0 Then
                dblUnregLimit = CDbl(dtUGross.Rows(0)("ugross"))
                ' Only this path disposes dtUGross. The table is not read again on any path once
                ' the limit is set.
                dtUGross.Dispose()
            Else
                ' Example: a stored value of 0, a negative value, or text such as "none" gives Val
                ' 0 or less and lands here with the 250000 default.
                dblUnregLimit = 250000
            End If
        Else
            dblUnregLimit = 250000
        End If
        dtTaxPlanStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        ' dtcomp is read only as Rows(0)("STATECODE") inside the lcr queries. With several Company
        ' rows, the first one decides which parties count as being in another state.
        dtcomp = pmsFillTable("select * from Company", asCon)

        ' These are Object variables, so the arithmetic on them is late bound. They hold the
        ' pieces of a debit line's "billed+free" scheme text and are set only while that text is
        ' parsed.
        Dim objScheme, objPlusPos, objSchemeLen, objSchemeQty, objFreeQty, objSchemeTotal As Object
        Dim blnFreeExempt As Boolean
        ' The dblGrand values run over every row appended in this call. dblTaxableAmt, dblTaxAmt
        ' and dblBaseAmt describe one tax component of one line and are overwritten for each
        ' component.
        Dim dblGrandTotalTax, dblGrandTaxable, dblGrandTaxable2, dblGrandOther, dblTaxableAmt, dblTaxAmt, dblBaseAmt, dblAddPerQty As Double
        Dim dblTaxSur, dblAfterBefore, dblLessPerOnAmt, dblCalculateOn, dblTaxOnFree, dblTaxOnRate, dblFixedDisc As Double
        ' The dblSum values are the quantity and value sums of the current pack and tax name.
        ' dblTaxRun, dblTaxTotal and dblFirstTax carry tax from earlier components of the same
        ' line into the later ones.
        Dim dblSumTotal, dblSumDisc, dblSumFreeAmt, dblQty, dblRunAmt, dblTaxRun, dblTaxTotal, dblTaxOnAmt, dblFirstTax As Double
        ' dblSurRun and dblSurTotal are changed only by taxsur 3 components and are not cleared
        ' anywhere in this method. They therefore carry from one line and one pack to the next,
        ' and dblSurRun also enters every dblTaxRun update.
        Dim dblSurTotal, dblSurRun, dblDisc, dblDiscLessPer, dblMrp, dblNetDisc, dblRateAmt As Double
        Dim dblTemp1, dblTemp2, dblTemp3, dblTemp4, dblTemp5, dblTemp6, dblTemp7, dblAmount, dblFreeQty, dblDiscPer As Double
        Dim dblSumQty, dblTemp8, dblSumFree, dblSumRepl, dblDebitQty, dblRowCess As Double
        Dim dblTot1, dblTot2, dblTot3, dblTot4, dblTot5, dblTot6 As Double
        ' idx is the 1-based party position that addresses the per-party arrays. intTaxInQty only
        ' tests whether TAXINQTY is set; the per-unit amount itself is read from the column again,
        ' unrounded.
        Dim idx, intRowNo, intTemp1, intTaxInQty, intCol, intStart, intStart2, intColBase, intTemp2, intTemp3, intPartyCount, intTemp4 As Integer
        Dim strExempt, strNil, strNonGst, strAccQuery, strDebitAccQuery, strAccounts, strQuery, strTaxQuery, strTaxName As String
        ' These arrays stay unsized until the tax party count is known. ReDim then sizes all
        ' twenty to the same length.
        Dim arrPartyCol(), arrTaxAmt(), arrTaxAmtAll(), arrTaxable(), arrTaxableAll(), arrExtra1(), arrExtra2(), arrNetAmt(), arrNetAmtAll(), arrExtra3() As Object
        Dim arrExtra4(), arrExtra5(), arrExtra6(), arrExtra7(), arrExtra8(), arrExtra9(), arrExtra10(), arrExtra11(), arrExtra12(), arrExtra13() As Object
        Dim strBlank As String = ""

        ' The period always comes from P_Dt1 and P_Dt2. The FromDate and ToDate arguments are
        ' overwritten before any query is built.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)

        Dim dblRowOther, dblRowTaxable, dblRowTax2, dblRowTax0, dblRowTax1, dblGrandTax2, dblGrandTax0, dblGrandTax1, dblGrandCess, dblRateOfTax As Double
        Dim strProdPack As String
        Dim dblTotalQty, dblTotalQty2 As Double
        Dim dtDetail As New DataTable
        Dim dtDebitDetail As New DataTable
        Dim dtTaxParty As New DataTable
        Dim dtTaxRows As New DataTable

        intTemp4 = 0
        intPartyCount = 0
        dblDebitQty = 0
        dblRateOfTax = 0

        Dim iReset, iRow, iTax, iParty As Integer
        ' These hold column names, not dates. They are pasted into the SQL text of every purchase
        ' and transfer query, so both must stay valid Jet column references qualified by their
        ' table.
        Dim strPurDate As String = ""
        Dim strTrfDate As String = ""

        ' oninvdt selects the invoice date instead of the sdate column for purchases and
        ' transfers. Debit notes are always filtered on creditdate.
        If oninvdt Then
            strPurDate = "purchase.invdate"
            strTrfDate = "Transferin.invdate"
        Else
            strPurDate = "purchase.sdate"
            strTrfDate = "Transferin.sdate"
        End If

        ' Each flag widens the product category filter with one more OR term. Categories 0 and 1
        ' and a null test are always in the list, so with all flags off only those are reported.
        strExempt = ""
        strNil = ""
        strNonGst = ""
        If exemptrate Then
            ' Each term starts with " or ", so it can be spliced after "gstProdCategory=0" inside
            ' the parenthesized product filter, and an empty string leaves that filter unchanged.
            ' Example: with exemptrate and nilrate set, the filter reads category 1 or 0 or 3 or 2
            ' or null.
            strExempt = " or product.gstProdCategory=3 "
        End If
        If nilrate Then
            strNil = " or product.gstProdCategory=2 "
        End If
        If nongstrate Then
            strNonGst = " or product.gstProdCategory=4 "
        End If

        ' iFlag selects the sources: 1 is purchases, 2 is transfers in, and 3 is both. It stays 1
        ' when the picker is skipped or when neither of its first two rows is ticked.
        iFlag = 1
        If useCusParty Then
            ' sQuery2 first carries the picker's source list. The same variable is reused later
            ' for transfer SQL when both sources are chosen, so its picker value is not needed
            ' once the call returns.
            sQuery2 = "|SL|PURCHASE,TRANSFERIN"
            sCaption = "Select All"
            sWidth = "1000"
            sOption = "1"
            JK_ModCusparty.JK_LoadCusparty(sQuery2, 1, sCaption, sWidth, sOption, 1, asCon, 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' Closing the picker without confirming ends the method and leaves dtMain untouched.
            If My.Forms.JK_FrmCusparty.JK_Close Then
                Exit Sub
            End If
            ' Grid row 0 stands for purchases and row 1 for transfers in. Ticking both gives 3.
            If My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                iFlag = 3
            ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                iFlag = 1
            ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                iFlag = 2
            End If
            ' The choices are read before Close, because after closing, My.Forms hands out a new
            ' default instance with a fresh grid.
            My.Forms.JK_FrmCusparty.Close()
        Else
            ' Without the picker the report covers purchases only, and the source grid is never
            ' consulted.
            iFlag = 1
        End If

        ' This collects every tax account used by the chosen sources in the period. UNION drops
        ' duplicate account codes. Debit-note accounts join only when lcr or lcrall is set.
        strAccQuery = ""
        strDebitAccQuery = ""
        Dim dtAccounts As New DataTable
        ' All three branches add the same debit part, which filters on creditdate only. With lcr,
        ' the account list therefore also takes in debit notes that the lcr registration test
        ' later leaves out of the sums.
        If iFlag = 1 Then
            ' Jet reads #...# date literals month first, so the MM/dd/yyyy format keeps 03/04 as
            ' March 4 whatever the Windows locale.
            strAccQuery = "select distinct taxplan.account as acc_cd from (PURCHASE inner join PURCHASEdetail on PURCHASE.Sno=PURCHASEdetail.Sno) inner join taxplan on PURCHASEdetail.taxper=taxplan.taxname where " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                ' The \/ escape in the format writes a literal slash; an unescaped / would become
                ' the locale's date separator. BETWEEN takes both ends, but a literal with no time
                ' means midnight, so a stored value with a time of day on ToDate falls outside.
                strDebitAccQuery = "select distinct taxplan.account as acc_cd from (DEBIT inner join DEBITdetail on DEBIT.creditno=DEBITdetail.creditno) inner join taxplan on DEBITdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strAccQuery = strAccQuery & " UNION " & strDebitAccQuery
            End If
        ElseIf iFlag = 2 Then
            ' Transfer lines are keyed by sno like purchase lines. Debit lines are keyed by
            ' creditno and carry their tax name in taxtype instead of taxper, and every query
            ' below keeps this difference.
            strAccQuery = "select distinct taxplan.account as acc_cd from (transferIN inner join transferINdetail on transferIN.Sno=transferINdetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                strDebitAccQuery = "select distinct taxplan.account as acc_cd from (DEBIT inner join DEBITdetail on DEBIT.creditno=DEBITdetail.creditno) inner join taxplan on DEBITdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strAccQuery = strAccQuery & " UNION " & strDebitAccQuery
            End If
        ElseIf iFlag = 3 Then
            sQuery = "select distinct taxplan.account as acc_cd from (PURCHASE inner join PURCHASEdetail on PURCHASE.Sno=PURCHASEdetail.Sno) inner join taxplan on PURCHASEdetail.taxper=taxplan.taxname where " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            sQuery2 = "select distinct taxplan.account as acc_cd from (transferIN inner join transferINdetail on transferIN.Sno=transferINdetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ' UNION removes duplicate codes between the two sources, so an account used by both
            ' purchases and transfers appears once in the IN list built below.
            strAccQuery = sQuery & " UNION " & sQuery2
            If lcr Or lcrall Then
                strDebitAccQuery = "select distinct taxplan.account as acc_cd from (DEBIT inner join DEBITdetail on DEBIT.creditno=DEBITdetail.creditno) inner join taxplan on DEBITdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strAccQuery = strAccQuery & " UNION " & strDebitAccQuery
            End If
        End If
        ' dtAccounts has the single column acc_cd. Nothing else is read from it, and it is only
        ' turned into the comma list.
        dtAccounts = pmsFillTable(strAccQuery, asCon)

        strAccounts = ""
        Dim dtProdTax As DataTable
        Dim strPnoList As String
        Dim dtPack As DataTable
        Dim dtTrfSum As DataTable
        Dim dtDebitSum As DataTable
        Dim dtExec As DataTable
        Dim dtName As DataTable
        Dim dtGross As DataTable
        Dim strDebitTaxQuery As String
        Dim dtDistinct As DataTable

        ' The codes are joined without quotes for the IN lists below, so acc_cd has to be numeric.
        ' Example: codes 12 and 40 give "12,40".
        For i = 0 To dtAccounts.Rows.Count - 1
            If strAccounts = "" Then
                strAccounts = CStr(dtAccounts.Rows(i)("acc_cd"))
            Else
                strAccounts = strAccounts & "," & CStr(dtAccounts.Rows(i)("acc_cd"))
            End If
        Next

        ' No tax account in the period means no purchase, transfer or debit line used a tax plan.
        ' The user gets a message and dtMain is left as it was.
        If strAccounts = "" Then
            ' Everything after this sits in the Else branch. In the empty case, row 1 also gets no
            ' totals and no HSN count.
            MsgBox("No Transaction Exist", MsgBoxStyle.OkOnly)
        Else
            ' The party count times 3 only sizes the per-party arrays. Each party is addressed by
            ' its 1-based position in dtTaxParty, so index 0 and the slots above the count are
            ' never written. Example: 2 tax parties give 6, which means arrays of 7 elements with
            ' indexes 1 and 2 in use.
            dtTaxParty = pmsFillTable("select count(*) as qq from party where accounttype=20 and pcode in (" & strAccounts & ")", asCon)
            intPartyCount = CInt(dtTaxParty.Rows(0)("qq"))
            intPartyCount = intPartyCount * 3
            dtTaxParty.Dispose()
            ' Ordering by pcode keeps each tax party at the same position for every pack, and the
            ' idx counters rely on this.
            dtTaxParty = pmsFillTable("select party.* from party where accounttype=20 and pcode in (" & strAccounts & ") order by pcode", asCon)

            dblTotalQty = 0
            dblTotalQty2 = 0
            dblTot1 = 0
            dblTot2 = 0
            dblTot3 = 0
            dblTot4 = 0
            dblTot5 = 0
            dblTot6 = 0

            ' Every array gets intPartyCount + 1 elements, all starting as Nothing. Values are
            ' read back through Val each time one is added to.
            ReDim arrPartyCol(intPartyCount)
            ReDim arrTaxAmt(intPartyCount)
            ReDim arrTaxAmtAll(intPartyCount)
            ReDim arrTaxable(intPartyCount)
            ReDim arrTaxableAll(intPartyCount)
            ReDim arrExtra1(intPartyCount)
            ReDim arrExtra2(intPartyCount)
            ReDim arrNetAmt(intPartyCount)
            ReDim arrNetAmtAll(intPartyCount)
            ReDim arrExtra3(intPartyCount)
            ReDim arrExtra4(intPartyCount)
            ReDim arrExtra5(intPartyCount)
            ReDim arrExtra6(intPartyCount)
            ReDim arrExtra7(intPartyCount)
            ReDim arrExtra8(intPartyCount)
            ReDim arrExtra9(intPartyCount)
            ReDim arrExtra10(intPartyCount)
            ReDim arrExtra11(intPartyCount)
            ReDim arrExtra12(intPartyCount)
            ReDim arrExtra13(intPartyCount)

            ' intRowNo starts at 1 and goes up by one for each row appended in this call.
            intRowNo = 1
            ' The grand totals start at zero here. Until they are written into row 1, they only
            ' change by adding purchase amounts and subtracting debit amounts.
            dblGrandTax1 = 0
            dblGrandCess = 0
            dblGrandTax2 = 0
            dblGrandTax0 = 0
            dblGrandTotalTax = 0
            dblGrandTaxable = 0
            dblRowTax2 = 0
            dblRowTax0 = 0
            dblRowTax1 = 0
            dblRowCess = 0

            ' Each pmsFillTable call below assigns a new table to one of these variables, so only
            ' the most recent result is ever read.
            dtProdTax = New DataTable
            dtPack = New DataTable
            dtTrfSum = New DataTable
            dtDebitSum = New DataTable
            dtExec = New DataTable
            dtName = New DataTable
            dtGross = New DataTable
            strDebitTaxQuery = ""

            ' This lists each product with the tax name, rate and GST type of every line in the
            ' period. The rate is formatted as two-decimal text so the same rate from different
            ' sources collapses under UNION and DISTINCT. Each iFlag branch below replaces this
            ' string.
            strTaxQuery = "select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join taxplan on purchasedetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where purchasedetail.sno in (select purchase.sno from purchase where " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            If iFlag = 1 Then
                strTaxQuery = "select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join taxplan on purchasedetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where purchasedetail.sno in (select purchase.sno from purchase where " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                If lcr Or lcrall Then
                    strDebitTaxQuery = "select pno1,taxtype as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join taxplan on debitdetail.taxtype=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where debitdetail.creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    ' Debit notes feed the product list with the same four columns. A product seen
                    ' only on a debit note therefore still enters temp1 and can reach the
                    ' debit-only branch of the pack loop.
                    strTaxQuery = strTaxQuery & " UNION " & strDebitTaxQuery
                End If
            ElseIf iFlag = 2 Then
                ' With transfers only, the product list comes from transferin lines, and purchase
                ' lines play no part in which packs are reported.
                strTaxQuery = "select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((transferin left join transferindetail on transferin.sno=transferindetail.sno)left join taxplan on transferindetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where transferindetail.sno in (select transferin.sno from transferin where " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                If lcr Or lcrall Then
                    strDebitTaxQuery = "select pno1,taxtype as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join taxplan on debitdetail.taxtype=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where debitdetail.creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    strTaxQuery = strTaxQuery & " UNION " & strDebitTaxQuery
                End If
            ElseIf iFlag = 3 Then
                ' With both sources the two selects are joined by UNION, so one product, tax name,
                ' rate and GST type found on both purchases and transfers becomes one row.
                strTaxQuery = " select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join taxplan on purchasedetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where purchasedetail.sno in (select purchase.sno from purchase where " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) Union  select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((transferin left join transferindetail on transferin.sno=transferindetail.sno)left join taxplan on transferindetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where transferindetail.sno in (select transferin.sno from transferin where " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                If lcr Or lcrall Then
                    strDebitTaxQuery = "select pno1,taxtype as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join taxplan on debitdetail.taxtype=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where debitdetail.creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    strTaxQuery = strTaxQuery & " UNION " & strDebitTaxQuery
                End If
            End If

            strPnoList = ""
            strQuery = ""
            sQuery = ""
            ' temp1 is a scratch table. It is emptied first so products from an earlier run don't
            ' join the pack list.
            sQuery = "delete * from temp1"
            ' temp1 is a table in the database, not in memory. The delete goes through
            ' pmsFillTable like the selects, and its returned table is not read.
            dtExec = pmsFillTable(sQuery, asCon)
            ' DISTINCT over the union leaves one temp1 row per product, tax name, rate and GST
            ' type.
            strQuery = "Select distinct pno1,taxp,percentg,gsttype from (" & strTaxQuery & ")"
            ' Each row of dtProdTax becomes exactly one temp1 insert, and pno1 is also added to
            ' the product list.
            dtProdTax = pmsFillTable(strQuery, asCon)
            ' If the union returns no rows, nothing is inserted and temp1 stays empty after the
            ' delete.
            If dtProdTax.Rows.Count > 0 Then
                For i = 0 To dtProdTax.Rows.Count - 1
                    ' temp1 holds the product number in dlong, the rate in ddouble1, the tax name
                    ' in dstring and the GST type in dinteger. Tax names have their quotes
                    ' doubled, and the numeric values go in unquoted.
                    strQuery = " Insert into temp1(dlong,ddouble1,dstring,dinteger) values (" & dtProdTax.Rows(i)("pno1") & "," & Val(dtProdTax.Rows(i)("percentg")) & ",'" & dtProdTax.Rows(i)("taxp").ToString().Replace("'", "''") & "'," & dtProdTax.Rows(i)("gsttype") & ") "
                    dtExec = pmsFillTable(strQuery, asCon)
                    ' One product with two tax names is added twice, so product 5 can give "5,5".
                    ' Repeats inside an IN list do not change which products match.
                    If strPnoList = "" Then
                        strPnoList = CStr(dtProdTax.Rows(i)("pno1"))
                    Else
                        strPnoList = strPnoList & "," & dtProdTax.Rows(i)("pno1")
                    End If
                Next
            Else
                ' With no product lines the list becomes "0", so the IN clause below stays valid
                ' SQL.
                strPnoList = "0"
            End If

            ' A null or empty ProdPack is grouped as 'Blank' so it survives DISTINCT and the
            ' insert into temp. It is turned back into an empty string when the row is written.
            ' Tax names with a zero rate, and GST types 3 and 4, are dropped here, so a pack whose
            ' only components are of type 3 or 4 never gets a row.
            sQuery = "select distinct prodpack,dstring,ddouble1,dinteger from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','Blank',product.ProdPack ) as ProdPack,temp1.dstring,temp1.ddouble1,temp1.dinteger  FROM product left join temp1 on product.pno1=temp1.dlong where product.pno1 in (" & strPnoList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null ) order by ProdPack  ) where ddouble1> 0 and dinteger not in(3,4) order by prodpack "
            ' This first dtPack is only a staging result. It is copied row by row into temp and
            ' then replaced by the sorted query on temp.
            dtPack = pmsFillTable(sQuery, asCon)
            sQuery = ""
            ' temp is a second scratch table, emptied and then refilled with one row per pack and
            ' tax name.
            sQuery = "delete * from temp"
            ' temp is cleared for the same reason as temp1, so packs from an earlier run do not
            ' reappear.
            dtExec = pmsFillTable(sQuery, asCon)
            For i = 0 To dtPack.Rows.Count - 1
                ' The 'Blank' marker is stored in temp as literal text, so it comes back in the
                ' sorted pack list and the loop below still recognises it.
                sQuery = "insert into temp(dstring1,dstring,ddouble1,dinteger) values('" & dtPack.Rows(i)("ProdPack").ToString().Replace("'", "''") & "','" & dtPack.Rows(i)("dstring").ToString().Replace("'", "''") & "'," & dtPack.Rows(i)("ddouble1") & "," & dtPack.Rows(i)("dinteger") & ")"
                dtExec = pmsFillTable(sQuery, asCon)
            Next
            ' rateoftax2 doubles the rate for GST types 0 and 2 and is used only for sorting.
            ' Example: a 9.00 rate of type 2 sorts as 18.00, next to an 18.00 rate of type 1.
            ' DISTINCT leaves one row per pack and tax name, so a pack with two tax names gives
            ' two report rows.
            sQuery = "select distinct ProdPack, taxper,rateoftax,rateoftax2 from(select  dstring1 as ProdPack,dstring as taxper,ddouble1 as rateoftax,iif(dinteger=0 or dinteger=2,ddouble1*2,ddouble1) as rateoftax2,dinteger as gsttype  from temp order by dstring1,ddouble1) order by prodpack,rateoftax2"
            ' This final dtPack drives the main loop. Its ProdPack, taxper and rateoftax columns
            ' are read for every row; rateoftax2 only decides the order.
            dtPack = pmsFillTable(sQuery, asCon)

            dblTemp1 = 0
            ' Each iteration handles one pack and tax name and appends at most one row to dtMain.
            For i = 0 To dtPack.Rows.Count - 1
                ' Row totals restart for every pack and tax name. dblRowTaxable is the exception:
                ' it is cleared after the row is written.
                dblRowTax2 = 0
                dblRowTax0 = 0
                dblRowTax1 = 0
                dblRowCess = 0
                ' dblRateOfTax is cleared so a pack with no type 1 or type 2 match writes 0.00 in
                ' the rate column rather than the previous pack's rate.
                dblRateOfTax = 0
                ' strProdPack is the SQL literal for the pack. It is empty for 'Blank' and has its
                ' quotes doubled.
                strProdPack = CStr(IIf(dtPack.Rows(i)("ProdPack") = "Blank", "", dtPack.Rows(i)("ProdPack"))).Replace("'", "''")
                ' The dblSum values are cleared here because every source query below adds to them
                ' with +=.
                dblSumQty = 0
                ' dblDebitQty is per pack and tax name. Only dblTotalQty carries the debit
                ' deduction from one pack to the next.
                dblDebitQty = 0
                dblSumFree = 0
                dblSumRepl = 0
                dblSumTotal = 0
                dblSumDisc = 0
                dblSumFreeAmt = 0
                ' Per-party amounts restart for each pack. The *All arrays are not reset and keep
                ' running over the whole report.
                idx = 1
                If dtTaxParty.Rows.Count > 0 Then
                    For iReset = 0 To dtTaxParty.Rows.Count - 1
                        arrTaxAmt(idx) = 0
                        arrTaxable(idx) = 0
                        arrNetAmt(idx) = 0
                        dblTemp8 = 0
                        idx = idx + 1
                    Next
                End If

                ' These are the quantity and value sums for this pack and tax name. With iFlag 3
                ' the purchase and transfer sums are added together, so the row shows the combined
                ' figure.
                If iFlag = 3 Then
                    ' The pack test maps a null, empty or literal 'Blank' prodpack to the empty
                    ' string. A product whose pack really is named Blank is therefore summed with
                    ' the products that have no pack.
                    sQuery = "select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from purchasedetail where purchasedetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and sno in (select purchase.sno from purchase where  " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null ))"
                    dtPurSum = pmsFillTable(sQuery, asCon)
                    ' IsDBNull is given the ToString() text, which is never DBNull, so Val always
                    ' runs. A SUM over no lines is null, its text is empty, and Val turns that
                    ' into 0.
                    If Not IsDBNull(dtPurSum.Rows(0)("ss").ToString()) Then
                        dblSumQty += Val(dtPurSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("ssfree").ToString()) Then
                        dblSumFree += Val(dtPurSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("ssrepl").ToString()) Then
                        dblSumRepl += Val(dtPurSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("SSS").ToString()) Then
                        dblSumTotal += Val(dtPurSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("sssdis").ToString()) Then
                        dblSumDisc += Val(dtPurSum.Rows(0)("sssdis").ToString())
                    End If
                    ' The free value is qtyfree times purchaserate, worked out per line and summed
                    ' by Jet. Example: 2 free at a rate of 45 adds 90.
                    If Not IsDBNull(dtPurSum.Rows(0)("esssfree").ToString()) Then
                        dblSumFreeAmt += Val(dtPurSum.Rows(0)("esssfree").ToString())
                    End If

                    ' Transfer detail has the same column names as purchase detail, which is why
                    ' one set of aliases fits both. Only the header table and its date column
                    ' differ.
                    sQuery = "select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from transferindetail where transferindetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and sno in (select transferin.sno from transferin where  " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null ))"
                    dtTrfSum = pmsFillTable(sQuery, asCon)
                    If Not IsDBNull(dtTrfSum.Rows(0)("ss").ToString()) Then
                        dblSumQty += Val(dtTrfSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssfree").ToString()) Then
                        dblSumFree += Val(dtTrfSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssrepl").ToString()) Then
                        dblSumRepl += Val(dtTrfSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("SSS").ToString()) Then
                        dblSumTotal += Val(dtTrfSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("sssdis").ToString()) Then
                        dblSumDisc += Val(dtTrfSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("esssfree").ToString()) Then
                        dblSumFreeAmt += Val(dtTrfSum.Rows(0)("esssfree").ToString())
                    End If
                ElseIf iFlag = 1 Then
                    ' A pack that reached dtPack only through debit notes sums to zero here and
                    ' falls through to the debit-only branch further down.
                    sQuery = "select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from purchasedetail where purchasedetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and sno in (select purchase.sno from purchase where  " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null ))"
                    dtPurSum = pmsFillTable(sQuery, asCon)
                    If Not IsDBNull(dtPurSum.Rows(0)("ss").ToString()) Then
                        dblSumQty += Val(dtPurSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("ssfree").ToString()) Then
                        dblSumFree += Val(dtPurSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("ssrepl").ToString()) Then
                        dblSumRepl += Val(dtPurSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("SSS").ToString()) Then
                        dblSumTotal += Val(dtPurSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("sssdis").ToString()) Then
                        dblSumDisc += Val(dtPurSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("esssfree").ToString()) Then
                        dblSumFreeAmt += Val(dtPurSum.Rows(0)("esssfree").ToString())
                    End If
                ElseIf iFlag = 2 Then
                    sQuery = "select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis, sum(qtyfree*purchaserate) as esssfree from transferindetail where transferindetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and sno in (select transferin.sno from transferin where  " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    dtTrfSum = pmsFillTable(sQuery, asCon)
                    If Not IsDBNull(dtTrfSum.Rows(0)("ss").ToString()) Then
                        dblSumQty += Val(dtTrfSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssfree").ToString()) Then
                        dblSumFree += Val(dtTrfSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssrepl").ToString()) Then
                        dblSumRepl += Val(dtTrfSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("SSS").ToString()) Then
                        dblSumTotal += Val(dtTrfSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("sssdis").ToString()) Then
                        dblSumDisc += Val(dtTrfSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("esssfree").ToString()) Then
                        dblSumFreeAmt += Val(dtTrfSum.Rows(0)("esssfree").ToString())
                    End If
                End If

                ' A row is written only when some billed, free or replacement quantity exists.
                ' Otherwise, when debit notes are included, the pack can still get a row made from
                ' debit notes alone in the branch below.
                If dblSumQty > 0 Or dblSumFree > 0 Or dblSumRepl > 0 Then
                    ' NewRow takes dtMain's own columns, and every cell is then set by position,
                    ' so the column order of dtMain is part of this method's contract.
                    asDrMain = dtMain.NewRow()
                    ' Column 0 is the pack code, left empty for the 'Blank' group.
                    asDrMain(0) = If(dtPack.Rows(i)("ProdPack").ToString() = "Blank", "", dtPack.Rows(i)("ProdPack"))
                    If iFlag = 3 Then
                        ' last() takes the name and unit from one line of the group, so a pack
                        ' with several products shows just one of them. Only the first row of the
                        ' result is read; for iFlag 3 that is the purchase side.
                        sQuery = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where purchasedetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and purchasedetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                        sQuery2 = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferindetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferindetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                        sQuery = sQuery & " UNION ALL " & sQuery2
                    ElseIf iFlag = 1 Then
                        ' An aggregate with last() and no GROUP BY returns one row even when no
                        ' line matches. dtName.Rows(0) then holds nulls, and ToString turns those
                        ' into empty text.
                        sQuery = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where purchasedetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and purchasedetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    ElseIf iFlag = 2 Then
                        sQuery = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferindetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferindetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    End If
                    dtName = pmsFillTable(sQuery, asCon)

                    If iFlag = 3 Then
                        sQuery = "SELECT  sum(purchasedetail.netamount) AS gross from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno) where purchasedetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        sQuery2 = "SELECT  sum(transferindetail.netamount) AS gross from (transferin left join transferindetail on transferin.sno=transferindetail.sno) where transferindetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        ' UNION ALL keeps both partial sums even when they are equal, so the outer
                        ' SUM adds them. Example: 500 from purchases and 500 from transfers give
                        ' 1000, where UNION would have left 500.
                        sQuery = "Select sum(gross) as gross from ( " & sQuery & " UNION ALL " & sQuery2 & " )"
                    ElseIf iFlag = 1 Then
                        sQuery = "SELECT  sum(purchasedetail.netamount) AS gross from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno) where purchasedetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    ElseIf iFlag = 2 Then
                        sQuery = "SELECT  sum(transferindetail.netamount) AS gross from (transferin left join transferindetail on transferin.sno=transferindetail.sno) where transferindetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    End If
                    ' dtGross holds one row with the summed netamount of this pack and tax name
                    ' for the period.
                    dtGross = pmsFillTable(sQuery, asCon)

                    ' The product name is written only for the group without a pack code, with *,
                    ' (, ) and / taken out. Packs with a code leave the description empty.
                    If dtPack.Rows(i)("ProdPack").ToString() = "Blank" Then
                        asDrMain(1) = dtName.Rows(0)("ProductName").ToString().Replace("*", "").Replace("(", "").Replace(")", "").Replace("/", "")
                    Else
                        asDrMain(1) = ""
                    End If
                    ' The unit name from the same last() row is passed through findstr before it
                    ' goes into column 2.
                    asDrMain(2) = findstr(dtName.Rows(0)("unitname").ToString())
                    If dblSumQty > 0 Then
                        If Not (Int(dblSumQty) - dblSumQty = 0) Then
                            dblSumQty = Val(dblSumQty)
                        End If
                        ' Column 3 shows the billed quantity only. Free and replacement quantities
                        ' can still cause the row to be written, so 0 billed and 5 free gives a
                        ' row with quantity 0.
                        asDrMain(3) = Val(dblSumQty)
                        ' dblTotalQty adds the billed quantity of every written row and loses the
                        ' returned quantity in the debit steps.
                        dblTotalQty += dblSumQty
                    Else
                        asDrMain(3) = 0
                    End If

                    ' lcrall takes every debit note in the period, while lcr takes only those that
                    ' pass the registration test. lcrall wins when both are set. Returned quantity
                    ' is set against the purchased quantity of this pack and tax name.
                    If lcrall Then
                        ' The debit sum uses the same pack and category filter plus taxtype, so
                        ' returns are matched to this row's tax name. ssrepl is a constant 0
                        ' because the debit lines supply no replacement quantity.
                        dtDebitSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from debitdetail where debitdetail.taxtype='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and creditno in (select debit.creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) ", asCon)
                        If Not IsDBNull(dtDebitSum.Rows(0)("ss").ToString()) Then
                            dblDebitQty += Val(dtDebitSum.Rows(0)("ss").ToString())
                        End If
                        ' The difference is always written as a positive number. Example: 10
                        ' bought and 12 returned shows 2, while dblTotalQty still drops by 12.
                        If dblDebitQty > 0 Then
                            If dblSumQty - dblDebitQty > 0 Then
                                asDrMain(3) = Val(dblSumQty - dblDebitQty)
                            Else
                                asDrMain(3) = Val(-(dblSumQty - dblDebitQty))
                            End If
                            dblTotalQty -= dblDebitQty
                        End If
                    ElseIf lcr Then
                        ' This is the filter for lcr. When the party has an empty bstno and a
                        ' state code other than the company's, the note counts only if the linked
                        ' purchase gross is above the limit. Any other note counts only if the
                        ' party has a bstno. Example with the 250000 default: an out-of-state
                        ' party without a bstno counts for a purchase gross of 300000 but not for
                        ' 200000. The company state code comes from the first Company row.
                        dtDebitSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from debitdetail where debitdetail.taxtype='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and creditno in (select distinct debit.creditno from ((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join purchase on debitdetail.retinvno=purchase.sno )left join party on debit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcomp.Rows(0)("STATECODE").ToString().Replace("'", "''") & "',purchase.gross >" & dblUnregLimit & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) ", asCon)
                        If Not IsDBNull(dtDebitSum.Rows(0)("ss").ToString()) Then
                            dblDebitQty += Val(dtDebitSum.Rows(0)("ss").ToString())
                        End If
                        If dblDebitQty > 0 Then
                            If dblSumQty - dblDebitQty > 0 Then
                                asDrMain(3) = Val(dblSumQty - dblDebitQty)
                            Else
                                asDrMain(3) = Val(-(dblSumQty - dblDebitQty))
                            End If
                            dblTotalQty -= dblDebitQty
                        End If
                    End If

                    ' Columns 5 and 11 always hold "No" and "Add" for rows built here.
                    asDrMain(5) = "No"
                    asDrMain(11) = "Add"
                    intTemp2 = 0
                    intTemp3 = 0
                    intColBase = 7
                    dblTemp5 = 0
                    dblTemp8 = 0

                    If iFlag = 3 Then
                        ' Purchase and transfer lines carry no net discount, rupee discount or
                        ' original rate. These come back as a constant 0 so both sources share one
                        ' column layout with the debit lines.
                        sQuery = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from purchasedetail where purchasedetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and sno in (select purchase.sno from purchase where " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                        ' UNION ALL keeps every line from both sources, so two identical purchase
                        ' and transfer lines are both taxed below; UNION would have dropped one of
                        ' them.
                        sQuery2 = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from transferindetail where transferindetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and sno in (select transferin.sno from transferin where " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                        sQuery = sQuery & " UNION ALL " & sQuery2
                    ElseIf iFlag = 1 Then
                        sQuery = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from purchasedetail where purchasedetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and sno in (select purchase.sno from purchase where " & strPurDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    ElseIf iFlag = 2 Then
                        sQuery = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from transferindetail where transferindetail.taxper='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and sno in (select transferin.sno from transferin where " & strTrfDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    End If
                    dtDetail = pmsFillTable(sQuery, asCon)

                    If lcrall Then
                        ' lcrall applies no registration test, so every debit line of this pack
                        ' and tax name in the period is taxed and subtracted. rate1, rate2,
                        ' orgrate, status and scheme are taken for the rate rules of the debit
                        ' loop.
                        sQuery = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from debitdetail where debitdetail.taxtype='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                        dtDebitDetail = pmsFillTable(sQuery, asCon)
                    ElseIf lcr Then
                        ' The lcr detail repeats the registration test of the lcr quantity sum.
                        ' The tax and the quantity taken off this row therefore come from the same
                        ' set of debit notes.
                        sQuery = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from debitdetail where debitdetail.taxtype='" & dtPack.Rows(i)("taxper").ToString().Replace("'", "''") & "' and creditno in (select distinct debit.creditno from ((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join purchase on  debitdetail.retinvno=purchase.sno)left join party on debit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcomp.Rows(0)("STATECODE").ToString().Replace("'", "''") & "',purchase.gross >" & dblUnregLimit & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                        dtDebitDetail = pmsFillTable(sQuery, asCon)
                    End If

                    dblTemp6 = 0
                    dblTemp7 = 0
                    iRow = 0
                    ' Each line runs through the full tax plan, so the row totals are built from
                    ' per-line, per-component amounts rather than from the sums above.
                    For iRow = 0 To dtDetail.Rows.Count - 1
                        ' If a column here is null, CDbl fails. On Error Resume Next then passes
                        ' over the assignment, and the variable keeps its value from the previous
                        ' line.
                        dblAmount = CDbl(dtDetail.Rows(iRow)("amount2"))
                        dblDisc = CDbl(dtDetail.Rows(iRow)("discount2"))
                        dblTaxRun = 0
                        ' The detail query filters on the pack row's tax name, so strTaxName is
                        ' the same for every line of this row. The components are still looked up
                        ' again for each line.
                        strTaxName = CStr(dtDetail.Rows(iRow)("taxper"))
                        dblQty = CDbl(dtDetail.Rows(iRow)("quantity2"))
                        dblFreeQty = CDbl(dtDetail.Rows(iRow)("freequantity2"))
                        ' For purchase and transfer lines this is purchaserate. It is passed
                        ' through RG_GetSaleRate below rather than used as the base directly.
                        dblRate = CDbl(dtDetail.Rows(iRow)("rate"))
                        dblDiscPer = CDbl(dtDetail.Rows(iRow)("discountper"))
                        dblMrp = CDbl(dtDetail.Rows(iRow)("mrp"))
                        ' disfornet2 and discountrs2 are constant zeros in the purchase and
                        ' transfer queries, so dblNetDisc is 0 for these lines.
                        dblNetDisc = dtDetail.Rows(iRow)("disfornet2") + dtDetail.Rows(iRow)("discountrs2")
                        ' These are the components of the line's tax name in orderby order. The
                        ' order matters because later components can be levied on tax computed by
                        ' earlier ones. The inner joins leave out any component whose account has
                        ' no party or no taxplanstructure row.
                        dtTaxRows = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & LTrim(RTrim(strTaxName)).Replace("'", "''") & "' order by orderby", asCon)
                        dblOrgRate = 0
                        ' orgrate is also a constant 0 in these queries, so RG_GetSaleRate always
                        ' receives an original rate of 0 for purchase and transfer lines.
                        If Not IsDBNull(dtDetail.Rows(iRow)("orgrate")) Then
                            dblOrgRate = Val(dtDetail.Rows(iRow)("orgrate"))
                        End If
                        ' The rate the components use comes from RG_GetSaleRate, given the line's
                        ' original rate and its components, rather than straight from the rate
                        ' column.
                        dblRate = RG_GetSaleRate(asCon, dblOrgRate, CDbl(dtDetail.Rows(iRow)("rate")), dtTaxRows)
                        ' The running values of the component chain are cleared before each line,
                        ' so tax from one line never enters the base of the next. dblSurRun and
                        ' dblSurTotal are not in this list.
                        dblTemp5 = 0
                        dblTaxableAmt = 0
                        dblTemp4 = 0
                        dblTemp3 = 0
                        dblTaxOnAmt = 0
                        dblTaxTotal = 0
                        dblTaxRun = 0
                        dblBaseAmt = 0
                        dblTaxSum = 0
                        iTax = 0
                        dblTaxableAmt = 0
                        dblTemp4 = 0
                        dblTemp3 = 0
                        dblTaxOnAmt = 0
                        dblTaxTotal = 0
                        dblFirstTax = 0
                        dblTaxRun = 0
                        dblBaseAmt = 0
                        dblTaxSum = 0
                        dblTemp2 = 0
                        ' A tax name with no matching components runs this loop zero times, so the
                        ' line adds neither tax nor taxable value.
                        For iTax = 0 To Val(dtTaxRows.Rows.Count - 1)
                            dblTemp1 = 0
                            dblTaxSum += dblTaxTotal
                            ' dblTaxSur and dblAfterBefore are read here as numbers, but the
                            ' branches below test the raw taxsur and afterbefore columns. A change
                            ' to these settings has to be made in both places.
                            dblTaxSur = CDbl(dtTaxRows.Rows(iTax)("taxsur"))
                            dblAfterBefore = CDbl(dtTaxRows.Rows(iTax)("afterbefore"))
                            dblTaxOnRate = CDbl(dtTaxRows.Rows(iTax)("taxonrate"))
                            dblTaxOnFree = CDbl(dtTaxRows.Rows(iTax)("taxonfree"))
                            dblCalculateOn = CDbl(dtTaxRows.Rows(iTax)("calculateon"))
                            dblLessPerOnAmt = CDbl(dtTaxRows.Rows(iTax)("lessperonamt"))
                            ' taxonrate picks the base. 1 uses the line rate and applies the
                            ' discount, 2 uses MRP with no discount, and 3 takes the tax back out
                            ' of MRP. taxonfree 0 leaves free quantity untaxed. blnFreeExempt is
                            ' never set in this method, so any other taxonfree value taxes the
                            ' free quantity as well.
                            If dblTaxOnRate = 1 Then
                                If dblTaxOnFree = 0 Then
                                    ' dblRateAmt keeps the plain rate amount that the percentage
                                    ' discount is worked on. dblBaseAmt can still grow by earlier
                                    ' tax or shrink by lessperonamt.
                                    dblBaseAmt = dblRate * dblQty
                                    dblRateAmt = dblRate * dblQty
                                ElseIf Not blnFreeExempt Then
                                    dblBaseAmt = dblRate * (dblQty + dblFreeQty)
                                    dblRateAmt = dblRate * (dblQty + dblFreeQty)
                                Else
                                    dblBaseAmt = dblRate * dblQty
                                    dblRateAmt = dblRate * dblQty
                                End If
                                ' dblFixedDisc is never assigned in this method, so it stays 0 and
                                ' the discount always comes from discountper.
                                If dblFixedDisc > 0 Then
                                    dblDisc = dblFixedDisc
                                Else
                                    ' The percentage discount is rounded to two places. Example:
                                    ' rate 10 times quantity 3 is 30, and 5% of that gives 1.50.
                                    dblDisc = CDbl(Format(dblRateAmt * dblDiscPer / 100, "##########0.00"))
                                End If
                                ' dblNetDisc is 0 for purchase and transfer lines, so nothing is
                                ' added here for them. For debit lines it is 0 as well, because
                                ' those queries also return constant zeros.
                                If dblNetDisc > 0 Then
                                    dblDisc += dblNetDisc
                                End If
                            ElseIf dblTaxOnRate = 2 Then
                                If dblTaxOnFree = 0 Then
                                    dblBaseAmt = dblMrp * dblQty
                                ElseIf blnFreeExempt Then
                                    dblBaseAmt = dblMrp * dblQty
                                Else
                                    dblBaseAmt = dblMrp * (dblQty + dblFreeQty)
                                End If
                                ' An MRP base clears the discount. With afterbefore 1, the
                                ' component is then levied on the full MRP amount.
                                dblDisc = 0
                            ElseIf dblTaxOnRate = 3 Then
                                If dblTaxOnFree = 0 Then
                                    ' Example: MRP 118, quantity 1 and a component rate of 18 give
                                    ' 100 / 118 × 118 = 100 as the base.
                                    dblBaseAmt = 100 / (100 + Val(dtTaxRows.Rows(iTax)("percent"))) * dblMrp * dblQty
                                ElseIf blnFreeExempt Then
                                    dblBaseAmt = 100 / (100 + Val(dtTaxRows.Rows(iTax)("percent"))) * dblMrp * dblQty
                                Else
                                    dblBaseAmt = 100 / (100 + Val(dtTaxRows.Rows(iTax)("percent"))) * dblMrp * (dblQty + dblFreeQty)
                                End If
                                dblDisc = 0
                            End If
                            ' With calculateon 2 the base stays as it is. Any other value adds the
                            ' tax already computed by earlier components, so the component is
                            ' levied on tax. Example: base 100 and a first component of 10% give
                            ' the second component a base of 110.
                            If dblCalculateOn = 2 Then
                                dblBaseAmt = dblBaseAmt
                            Else
                                ' dblTaxTotal holds only this line's earlier components, because
                                ' it is cleared before each line. For the first component it is 0,
                                ' so calculateon makes no difference there.
                                dblBaseAmt += dblTaxTotal
                            End If
                            ' lessperonamt lowers the base by that percentage. Example: a base of
                            ' 200 with 25 becomes 150.
                            If dblLessPerOnAmt <> 0 Then
                                dblBaseAmt -= dblBaseAmt * dblLessPerOnAmt / 100
                            End If
                            ' dblAddPerQty and dblDiscLessPer are never assigned in this method.
                            ' Both stay 0, so neither step changes the base or the discount.
                            If dblAddPerQty <> 0 Then
                                dblBaseAmt += dblAddPerQty * dblQty
                            End If
                            If dblDiscLessPer > 0 Then
                                dblDisc -= dblDisc * dblDiscLessPer / 100
                            End If
                            dblTaxAmt = 0
                            ' dblRunAmt restarts from the base for every component and is not
                            ' carried from one component to the next. Only dblTaxRun, dblTaxTotal
                            ' and dblFirstTax link the components.
                            dblRunAmt = dblBaseAmt
                            dblTaxOnAmt = dblRunAmt
                            ' Components with a negative rate are skipped entirely and add nothing
                            ' to any column.
                            If Val(dtTaxRows.Rows(iTax)("percent")) >= 0 Then
                                ' taxsur 2 levies this component on tax rather than on the amount.
                                ' It uses the first component's tax when calculateon is 2, and the
                                ' running tax otherwise.
                                If dtTaxRows.Rows(iTax)("taxsur") = 2 Then
                                    If dblCalculateOn = 2 Then
                                        dblTaxOnAmt = dblFirstTax
                                    Else
                                        dblTaxOnAmt = dblTaxRun
                                    End If
                                End If
                                ' With afterbefore 1 the discount comes off before levying, and
                                ' the taxable value is the base less the discount. Any other value
                                ' levies on the full amount. Example: base 1000, discount 50 and
                                ' 5% give 47.50 on a taxable 950, against 50 on 1000.
                                If dtTaxRows.Rows(iTax)("afterbefore") = 1 Then
                                    ' taxsur 3 only lowers the running amount and leaves dblTaxAmt
                                    ' at 0, so it adds no tax to the row unless TAXINQTY is set.
                                    ' dblTaxableAmt keeps the value of the previous component.
                                    If dtTaxRows.Rows(iTax)("taxsur") = 3 Then
                                        dblSurRun = dblTaxRun - dblSurRun + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblSurTotal = dblSurTotal + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblRunAmt = dblRunAmt - (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                    Else
                                        ' Example: base 1000, discount 50 and 9% give a tax of
                                        ' 85.50 on a taxable 950. dblRunAmt becomes 1085.50, and
                                        ' dblTaxTotal rises by 85.50 for the next component.
                                        dblTaxRun = dblTaxRun - dblSurRun + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblTaxTotal = dblTaxTotal + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblTaxAmt = (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblRunAmt = dblRunAmt + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblTaxableAmt = dblTaxOnAmt - dblDisc
                                    End If
                                Else
                                    If dtTaxRows.Rows(iTax)("taxsur") = 3 Then
                                        dblSurRun = dblTaxRun - dblSurRun + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblSurTotal = dblSurTotal + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblRunAmt = dblRunAmt - (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                    Else
                                        ' With taxsur 2 on this path, dblTaxOnAmt is earlier tax,
                                        ' so the taxable value becomes that tax. Example: earlier
                                        ' tax of 90 at 10% gives 9, with a taxable value of 90.
                                        dblTaxRun = dblTaxRun - dblSurRun + dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblTaxTotal = dblTaxTotal + dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblTaxAmt = dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblRunAmt = dblRunAmt + dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                        dblTaxableAmt = dblTaxOnAmt
                                    End If
                                End If
                                ' dblFirstTax keeps the first nonzero running tax of the line.
                                ' Later taxsur 2 components with calculateon 2 are levied on it.
                                If dblFirstTax = 0 Then
                                    dblFirstTax = dblTaxTotal
                                End If
                                If dtTaxRows.Rows(iTax)("taxsur") = 1 Then
                                    dblTaxOnAmt = dblRunAmt
                                ElseIf dtTaxRows.Rows(iTax)("taxsur") = 3 Then
                                    dblTaxOnAmt = dblRunAmt
                                End If
                                ' A positive TAXINQTY replaces the percentage tax with an amount
                                ' per unit. Example: quantity 20 at 1.5 gives 30. CInt rounds only
                                ' for the test, so a TAXINQTY of 0.5 or less keeps the percentage
                                ' tax.
                                intTaxInQty = 0
                                intTaxInQty = CInt(IIf(IsDBNull(dtTaxRows.Rows(iTax)("TAXINQTY")), 0, dtTaxRows.Rows(iTax)("TAXINQTY")))
                                If intTaxInQty > 0 Then
                                    dblTaxAmt = 0
                                    ' The per-unit amount uses the raw TAXINQTY and the billed
                                    ' quantity only, so free quantity carries no per-unit tax. The
                                    ' taxable value stays as the percentage path left it.
                                    dblTaxAmt = dblQty * dtTaxRows.Rows(iTax)("TAXINQTY")
                                End If
                                intTemp1 = 0
                                ' idx restarts at 1 for each component so it counts along with the
                                ' rows of dtTaxParty. Matching is by party name, not by code.
                                idx = 1
                                iParty = 0
                                ' A component is matched to a tax party by name, and idx is that
                                ' party's 1-based position in dtTaxParty. Every tax party with the
                                ' same name receives the amount.
                                For iParty = 0 To dtTaxParty.Rows.Count - 1
                                    If dtTaxRows.Rows(iTax)("tx") = dtTaxParty.Rows(iParty)("pname") Then
                                        ' The GST type routes the amount. Type 0 goes to column 9,
                                        ' type 1 to column 7 with the rate as is, type 2 to column
                                        ' 8 with the rate doubled, and types 3 and 4 to cess in
                                        ' column 10. The explicit check keeps a blank GSTTYPE out
                                        ' of type 0. Each amount is rounded to two places before
                                        ' it is added, so row and grand totals are sums of rounded
                                        ' per-component amounts.
                                        If Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 0 And dtTaxRows.Rows(iTax)("GSTTYPE").ToString() <> "" Then
                                            dblRowTax0 += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            dblGrandTax0 += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 1 Then
                                            dblRowTax1 += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            dblGrandTax1 += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            ' dblRateOfTax is overwritten by every matching type 1
                                            ' or type 2 component, so the last one wins. It comes
                                            ' from the pack row's rateoftax, not from the
                                            ' component. Example: rateoftax 9.00 on a type 2 match
                                            ' writes 18.00.
                                            dblRateOfTax = Val(dtPack.Rows(i)("rateoftax"))
                                        ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 2 Then
                                            dblRowTax2 += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            dblGrandTax2 += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            dblRateOfTax = Val(dtPack.Rows(i)("rateoftax")) * 2
                                        ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 4 Or Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 3 Then
                                            dblRowCess += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            dblGrandCess += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        End If
                                        ' arrTaxAmt collects the same rounded tax per party for
                                        ' this pack only, while arrTaxAmtAll keeps collecting it
                                        ' across every pack in the report.
                                        arrTaxAmt(idx) = Val(arrTaxAmt(idx)) + CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        ' Taxable value is counted for type 2 but not for type 0
                                        ' or cess, so a line split into type 0 and type 2 halves
                                        ' is counted once. Example: taxable 1000 with 9% of each
                                        ' type gives taxable 1000, tax of 90 and 90, and a rate of
                                        ' 18.00.
                                        If Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 0 And dtTaxRows.Rows(iTax)("GSTTYPE").ToString() <> "" Then
                                            dblRowTaxable += 0
                                        ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 2 Then
                                            dblRowTaxable += Val(dblTaxableAmt)
                                        ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 4 Or Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 3 Then
                                            dblRowTaxable += 0
                                        Else
                                            dblRowTaxable += Val(dblTaxableAmt)
                                        End If
                                        ' The per-party arrays take the line amount less its
                                        ' discount as net value, once for each matching component.
                                        arrTaxable(idx) = Val(arrTaxable(idx)) + CDbl(Format(Val(dblTaxableAmt), "########0.00"))
                                        arrNetAmt(idx) = Val(arrNetAmt(idx)) + (dtDetail.Rows(iRow)("amount2") - dtDetail.Rows(iRow)("discount2"))
                                        arrTaxAmtAll(idx) = Val(arrTaxAmtAll(idx)) + CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        arrTaxableAll(idx) = Val(arrTaxableAll(idx)) + CDbl(Format(Val(dblTaxableAmt), "########0.00"))
                                        arrNetAmtAll(idx) = Val(arrNetAmtAll(idx)) + (dtDetail.Rows(iRow)("amount2") - dtDetail.Rows(iRow)("discount2"))
                                    End If
                                    idx = idx + 1
                                Next
                            End If
                        Next
                    Next

                    intCol = intColBase
                    intStart = 1
                    intStart2 = intStart
                    ' Debit lines go through the same component calculation. Their tax and taxable
                    ' amounts are subtracted from the row and grand totals, so the written row is
                    ' net of returns.
                    If lcr Or lcrall Then
                        ' dtDebitDetail was filled just above for this pack and tax name under the
                        ' same flags, so this loop sees only debit lines of the row's tax name.
                        dblTemp6 = 0
                        dblTemp7 = 0
                        iRow = 0
                        For iRow = 0 To dtDebitDetail.Rows.Count - 1
                            dblAmount = CDbl(dtDebitDetail.Rows(iRow)("amount2"))
                            dblDisc = CDbl(dtDebitDetail.Rows(iRow)("discount2"))
                            dblTaxRun = 0
                            ' Debit lines name their tax plan in taxtype. The component lookup
                            ' below trims it before matching, as the purchase loop does.
                            strTaxName = CStr(dtDebitDetail.Rows(iRow)("taxtype"))
                            dblQty = CDbl(dtDebitDetail.Rows(iRow)("quantity2"))
                            dblFreeQty = CDbl(dtDebitDetail.Rows(iRow)("quantityfree2"))
                            ' rate1 is read first, then replaced by MR_GetSaleRate and possibly by
                            ' the status rules that follow.
                            dblRate = CDbl(dtDebitDetail.Rows(iRow)("rate1"))
                            dblDiscPer = CDbl(dtDebitDetail.Rows(iRow)("discountper"))
                            dblMrp = CDbl(dtDebitDetail.Rows(iRow)("mrp"))
                            ' These two columns are constant zeros in the debit queries too, so
                            ' dblNetDisc adds nothing to the discount of debit lines.
                            dblNetDisc = dtDebitDetail.Rows(iRow)("disfornet2") + dtDebitDetail.Rows(iRow)("discountrs2")
                            dtTaxRows = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & LTrim(RTrim(strTaxName)).Replace("'", "''") & "' order by orderby", asCon)
                            dblOrgRate = 0
                            If Not IsDBNull(dtDebitDetail.Rows(iRow)("orgrate")) Then
                                ' Unlike purchase and transfer lines, debit lines carry a stored
                                ' orgrate, so MR_GetSaleRate receives a real original rate when
                                ' one is present.
                                dblOrgRate = Val(dtDebitDetail.Rows(iRow)("orgrate"))
                            End If
                            ' Debit lines start from MR_GetSaleRate, and the status checks below
                            ' can replace that rate.
                            dblRate = MR_GetSaleRate(dblOrgRate, CDbl(dtDebitDetail.Rows(iRow)("rate")), dtTaxRows)
                            ' For status F, B or E the rate is spread over a "billed+free" scheme
                            ' as rate1 × billed / (billed + free). Example: scheme "10+2", rate1
                            ' 60 and quantity 12 give 600 and a rate of 50. An empty scheme leaves
                            ' the rate at rate1, and a scheme total of 0 gives a rate of 0.
                            If dtDebitDetail.Rows(iRow)("status") = "F" Or dtDebitDetail.Rows(iRow)("status") = "B" Or dtDebitDetail.Rows(iRow)("status") = "E" Then
                                objScheme = dtDebitDetail.Rows(iRow)("scheme")
                                If objScheme = "" Or InStr(CStr(objScheme), "+") = 0 Then
                                    dblSchemeAmt = dtDebitDetail.Rows(iRow)("rate1") * dtDebitDetail.Rows(iRow)("quantity2")
                                Else
                                    objPlusPos = InStr(CStr(objScheme), "+")
                                    objSchemeLen = Len(LTrim(RTrim(CStr(objScheme))))
                                    ' For the scheme "10+2", InStr gives 3. The billed part is Mid
                                    ' from 1 for 2 characters, "10", and the free part is Mid from
                                    ' 4 to the end, "2". Val ignores any trailing text.
                                    objSchemeQty = Val(Mid(CStr(objScheme), 1, CInt(objPlusPos - 1)))
                                    objFreeQty = Val(Mid(CStr(objScheme), CInt(objPlusPos + 1), CInt(objSchemeLen)))
                                    objSchemeTotal = objSchemeQty + objFreeQty
                                    dblSchemeAmt = 0
                                    If objSchemeTotal > 0 Then
                                        dblSchemeAmt = objSchemeQty * dtDebitDetail.Rows(iRow)("rate1") / objSchemeTotal * dtDebitDetail.Rows(iRow)("quantity2")
                                    End If
                                End If
                                dblRate = dblSchemeAmt / dtDebitDetail.Rows(iRow)("quantity2")
                            ElseIf dtDebitDetail.Rows(iRow)("status") = "P" Then
                                ' Status P taxes only the rate difference. Example: rate2 55 and
                                ' rate1 50 give 5, so a line of 12 with taxonrate 1 has a base of
                                ' 60.
                                dblRate = dtDebitDetail.Rows(iRow)("rate2") - dtDebitDetail.Rows(iRow)("rate1")
                            End If
                            ' The same reset list runs for each debit line. dblSurRun and
                            ' dblSurTotal still carry over from the purchase lines of this pack.
                            dblTemp5 = 0
                            dblTaxableAmt = 0
                            dblTemp4 = 0
                            dblTemp3 = 0
                            dblTaxOnAmt = 0
                            dblTaxTotal = 0
                            dblTaxRun = 0
                            dblBaseAmt = 0
                            dblTaxSum = 0
                            iTax = 0
                            dblTaxableAmt = 0
                            dblTemp4 = 0
                            dblTemp3 = 0
                            dblTaxOnAmt = 0
                            dblTaxTotal = 0
                            dblFirstTax = 0
                            dblTaxRun = 0
                            dblBaseAmt = 0
                            dblTaxSum = 0
                            dblTemp2 = 0
                            ' The component chain matches the purchase loop step for step. Only
                            ' the routing into the row and grand columns at the end subtracts
                            ' instead of adding.
                            For iTax = 0 To Val(dtTaxRows.Rows.Count - 1)
                                dblTemp1 = 0
                                dblTaxSum += dblTaxTotal
                                dblTaxSur = CDbl(dtTaxRows.Rows(iTax)("taxsur"))
                                dblAfterBefore = CDbl(dtTaxRows.Rows(iTax)("afterbefore"))
                                dblTaxOnRate = CDbl(dtTaxRows.Rows(iTax)("taxonrate"))
                                dblTaxOnFree = CDbl(dtTaxRows.Rows(iTax)("taxonfree"))
                                dblCalculateOn = CDbl(dtTaxRows.Rows(iTax)("calculateon"))
                                dblLessPerOnAmt = CDbl(dtTaxRows.Rows(iTax)("lessperonamt"))
                                If dblTaxOnRate = 1 Then
                                    If dblTaxOnFree = 0 Then
                                        dblBaseAmt = dblRate * dblQty
                                        dblRateAmt = dblRate * dblQty
                                    ElseIf Not blnFreeExempt Then
                                        dblBaseAmt = dblRate * (dblQty + dblFreeQty)
                                        dblRateAmt = dblRate * (dblQty + dblFreeQty)
                                    Else
                                        dblBaseAmt = dblRate * dblQty
                                        dblRateAmt = dblRate * dblQty
                                    End If
                                    If dblFixedDisc > 0 Then
                                        dblDisc = dblFixedDisc
                                    Else
                                        ' Example: a rate of 50, quantity 12 and discountper 10
                                        ' give a debit discount of 60.00. With afterbefore 1, it
                                        ' comes off the base before the component rate is applied.
                                        dblDisc = CDbl(Format(dblRateAmt * dblDiscPer / 100, "##########0.00"))
                                    End If
                                    If dblNetDisc > 0 Then
                                        dblDisc += dblNetDisc
                                    End If
                                ElseIf dblTaxOnRate = 2 Then
                                    If dblTaxOnFree = 0 Then
                                        dblBaseAmt = dblMrp * dblQty
                                    ElseIf blnFreeExempt Then
                                        dblBaseAmt = dblMrp * dblQty
                                    Else
                                        dblBaseAmt = dblMrp * (dblQty + dblFreeQty)
                                    End If
                                    dblDisc = 0
                                ElseIf dblTaxOnRate = 3 Then
                                    If dblTaxOnFree = 0 Then
                                        dblBaseAmt = 100 / (100 + Val(dtTaxRows.Rows(iTax)("percent"))) * dblMrp * dblQty
                                    ElseIf blnFreeExempt Then
                                        dblBaseAmt = 100 / (100 + Val(dtTaxRows.Rows(iTax)("percent"))) * dblMrp * dblQty
                                    Else
                                        dblBaseAmt = 100 / (100 + Val(dtTaxRows.Rows(iTax)("percent"))) * dblMrp * (dblQty + dblFreeQty)
                                    End If
                                    dblDisc = 0
                                End If
                                If dblCalculateOn = 2 Then
                                    dblBaseAmt = dblBaseAmt
                                Else
                                    dblBaseAmt += dblTaxTotal
                                End If
                                If dblLessPerOnAmt <> 0 Then
                                    dblBaseAmt -= dblBaseAmt * dblLessPerOnAmt / 100
                                End If
                                If dblAddPerQty <> 0 Then
                                    dblBaseAmt += dblAddPerQty * dblQty
                                End If
                                If dblDiscLessPer > 0 Then
                                    dblDisc -= dblDisc * dblDiscLessPer / 100
                                End If
                                dblTaxAmt = 0
                                dblRunAmt = dblBaseAmt
                                dblTaxOnAmt = dblRunAmt
                                If Val(dtTaxRows.Rows(iTax)("percent")) >= 0 Then
                                    If dtTaxRows.Rows(iTax)("taxsur") = 2 Then
                                        If dblCalculateOn = 2 Then
                                            dblTaxOnAmt = dblFirstTax
                                        Else
                                            dblTaxOnAmt = dblTaxRun
                                        End If
                                    End If
                                    If dtTaxRows.Rows(iTax)("afterbefore") = 1 Then
                                        If dtTaxRows.Rows(iTax)("taxsur") = 3 Then
                                            dblSurRun = dblTaxRun - dblSurRun + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblSurTotal = dblSurTotal + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblRunAmt = dblRunAmt - (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        Else
                                            dblTaxRun = dblTaxRun - dblSurRun + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblTaxTotal = dblTaxTotal + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblTaxAmt = (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblRunAmt = dblRunAmt + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblTaxableAmt = dblTaxOnAmt - dblDisc
                                        End If
                                    Else
                                        If dtTaxRows.Rows(iTax)("taxsur") = 3 Then
                                            dblSurRun = dblTaxRun - dblSurRun + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblSurTotal = dblSurTotal + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblRunAmt = dblRunAmt - (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                        Else
                                            dblTaxRun = dblTaxRun - dblSurRun + dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblTaxTotal = dblTaxTotal + dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblTaxAmt = dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblRunAmt = dblRunAmt + dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                            dblTaxableAmt = dblTaxOnAmt
                                        End If
                                    End If
                                    If dblFirstTax = 0 Then
                                        dblFirstTax = dblTaxTotal
                                    End If
                                    If dtTaxRows.Rows(iTax)("taxsur") = 1 Then
                                        dblTaxOnAmt = dblRunAmt
                                    ElseIf dtTaxRows.Rows(iTax)("taxsur") = 3 Then
                                        dblTaxOnAmt = dblRunAmt
                                    End If
                                    intTaxInQty = 0
                                    intTaxInQty = CInt(IIf(IsDBNull(dtTaxRows.Rows(iTax)("TAXINQTY")), 0, dtTaxRows.Rows(iTax)("TAXINQTY")))
                                    ' TAXINQTY replaces the percentage tax on debit lines in the
                                    ' same way, using the returned billed quantity.
                                    If intTaxInQty > 0 Then
                                        dblTaxAmt = 0
                                        dblTaxAmt = dblQty * dtTaxRows.Rows(iTax)("TAXINQTY")
                                    End If
                                    intTemp1 = 0
                                    idx = 1
                                    iParty = 0
                                    For iParty = 0 To dtTaxParty.Rows.Count - 1
                                        ' A debit component reaches a column only through a tax
                                        ' party match by name, which is the same rule as for
                                        ' purchases.
                                        If dtTaxRows.Rows(iTax)("tx") = dtTaxParty.Rows(iParty)("pname") Then
                                            If Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 0 And dtTaxRows.Rows(iTax)("GSTTYPE").ToString() <> "" Then
                                                ' Debit tax is rounded to two places and then
                                                ' subtracted. Example: returning a whole line whose
                                                ' type 0 tax was 45.00 takes 45.00 back off column
                                                ' 9.
                                                dblRowTax0 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                dblGrandTax0 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 1 Then
                                                dblRowTax1 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                dblGrandTax1 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 2 Then
                                                dblRowTax2 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                dblGrandTax2 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 4 Or Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 3 Then
                                                dblRowCess -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                dblGrandCess -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            End If
                                            arrTaxAmt(idx) = Val(arrTaxAmt(idx)) + CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            ' The taxable value of debit lines follows the
                                            ' purchase rule. Type 2 and types other than 0, 3 and
                                            ' 4 reduce it, while type 0 and cess leave it as it
                                            ' is.
                                            If Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 0 And dtTaxRows.Rows(iTax)("GSTTYPE").ToString() <> "" Then
                                                dblRowTaxable -= 0
                                            ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 2 Then
                                                dblRowTaxable -= Val(dblTaxableAmt)
                                            ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 4 Or Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 3 Then
                                                dblRowTaxable -= 0
                                            Else
                                                dblRowTaxable -= Val(dblTaxableAmt)
                                            End If
                                        End If
                                        idx = idx + 1
                                    Next
                                End If
                            Next
                        Next
                    End If

                    ' Values are written as two-decimal text after debit notes have been taken
                    ' off. dblRateOfTax stays 0 when the row had only type 0 or cess components.
                    asDrMain(6) = Format(Val(dblRateOfTax), "########0.00")
                    asDrMain(8) = Format(Val(dblRowTax2), "########0.00")
                    asDrMain(9) = Format(Val(dblRowTax0), "########0.00")
                    asDrMain(10) = Format(Val(dblRowCess), "########0.00")
                    asDrMain(7) = Format(Val(dblRowTax1), "########0.00")
                    asDrMain(4) = Format(Val(dblRowTaxable), "########0.00")
                    ' dblGrandTotalTax adds the row's taxable value and every one of its tax
                    ' columns.
                    dblGrandTaxable += Val(dblRowTaxable)
                    ' Example: taxable 1000 with 90 in column 8 and 90 in column 9 adds 1180 to
                    ' dblGrandTotalTax.
                    dblGrandTotalTax += Val(dblRowTaxable) + Val(dblRowTax2) + Val(dblRowTax0) + Val(dblRowTax1) + Val(dblRowCess)
                    dblGrandTaxable2 += dblRowTaxable
                    dblGrandOther += dblRowOther
                    ' Clearing here is what keeps this row's taxable value out of the next row,
                    ' since it is not reset at the top of the loop.
                    dblRowTaxable = 0
                    dblRowOther = 0
                    ' Each row is appended only after all its cells are set, so rows come out in
                    ' dtPack order: by pack, then by the doubled rate.
                    dtMain.Rows.Add(asDrMain)
                    intRowNo = intRowNo + 1
                ElseIf lcr Or lcrall Then
                    If lcrall Then
                        ' Unlike the debit sum in the first branch, this one has no taxtype
                        ' condition. It covers the debit lines of every tax name of the pack.
                        dtTrfSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from debitdetail where creditno in (select debit.creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) ", asCon)
                    ElseIf lcr Then
                        dtTrfSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from debitdetail where creditno in (select distinct debit.creditno from ((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join purchase on debitdetail.retinvno=purchase.sno )left join party on debit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcomp.Rows(0)("STATECODE").ToString().Replace("'", "''") & "',purchase.gross >" & dblUnregLimit & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) ", asCon)
                    End If
                    ' The debit sums are added to dblSum values that are still zero here, so
                    ' afterwards they hold the debit figures alone.
                    If Not IsDBNull(dtTrfSum.Rows(0)("ss").ToString()) Then
                        dblSumQty += Val(dtTrfSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssfree").ToString()) Then
                        dblSumFree += Val(dtTrfSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssrepl").ToString()) Then
                        dblSumRepl += Val(dtTrfSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("SSS").ToString()) Then
                        dblSumTotal += Val(dtTrfSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("sssdis").ToString()) Then
                        dblSumDisc += Val(dtTrfSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("esssfree").ToString()) Then
                        dblSumFreeAmt += Val(dtTrfSum.Rows(0)("esssfree").ToString())
                    End If

                    ' Only debit amounts are subtracted in this branch, so its tax and taxable
                    ' columns come out negative. Column 1 gets the unit and column 2 the quantity
                    ' with one decimal, and column 3 is not set.
                    If dblSumQty > 0 Or dblSumFree > 0 Or dblSumRepl > 0 Then
                        asDrMain = dtMain.NewRow()
                        asDrMain(0) = If(dtPack.Rows(i)("ProdPack").ToString() = "Blank", "", dtPack.Rows(i)("ProdPack"))
                        ' The name query covers all debit lines of the pack in the period and
                        ' applies neither the tax name nor the lcr test. Only its unit name is
                        ' used.
                        sQuery = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN product ON debitdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and debitdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                        dtName = pmsFillTable(sQuery, asCon)
                        ' This gross is summed over debit lines of the pack in the period without
                        ' the tax name or the lcr test.
                        sQuery = "SELECT  sum(debitdetail.amount) AS gross from (debit left join debitdetail on debit.creditno=debitdetail.creditno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        dtGross = pmsFillTable(sQuery, asCon)
                        asDrMain(1) = findstr(dtName.Rows(0)("unitname").ToString())
                        If dblSumQty > 0 Then
                            If Not (Int(dblSumQty) - dblSumQty = 0) Then
                                dblSumQty = Val(dblSumQty)
                            End If
                            ' Example: a returned quantity of 12 is written as "12.0" and 12.5 as
                            ' "12.5".
                            asDrMain(2) = Format(dblSumQty, "########0.0")
                            ' Here dblTotalQty rises by the returned quantity, while the first
                            ' branch lowers it by the same kind of figure.
                            dblTotalQty += dblSumQty
                        Else
                            asDrMain(2) = 0
                        End If
                        intTemp2 = 0
                        intTemp3 = 0
                        intColBase = 7
                        dblTemp5 = 0
                        dblTemp8 = 0
                        If lcrall Then
                            ' This query aliases its columns without the trailing 2 used in the
                            ' first branch, and the loop below reads these names. It has no
                            ' taxtype filter.
                            sQuery = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from debitdetail where creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                            dtDebitDetail = pmsFillTable(sQuery, asCon)
                        ElseIf lcr Then
                            sQuery = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from debitdetail where creditno in (select distinct debit.creditno from ((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join purchase on debitdetail.retinvno=purchase.sno)left join party on debit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcomp.Rows(0)("STATECODE").ToString().Replace("'", "''") & "',purchase.gross >" & dblUnregLimit & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                            dtDebitDetail = pmsFillTable(sQuery, asCon)
                        End If
                        intCol = intColBase
                        intStart = 1
                        intStart2 = intStart
                        If lcr Or lcrall Then
                            dblTemp6 = 0
                            dblTemp7 = 0
                            iRow = 0
                            ' Every debit line of the pack is run through the components of its
                            ' own tax name. Lines of other tax names therefore also reduce this
                            ' row's totals.
                            For iRow = 0 To dtDebitDetail.Rows.Count - 1
                                dblAmount = CDbl(dtDebitDetail.Rows(iRow)("amount"))
                                dblDisc = CDbl(dtDebitDetail.Rows(iRow)("discount"))
                                dblTaxRun = 0
                                strTaxName = CStr(dtDebitDetail.Rows(iRow)("taxtype"))
                                dblQty = CDbl(dtDebitDetail.Rows(iRow)("quantity"))
                                dblFreeQty = CDbl(dtDebitDetail.Rows(iRow)("quantityfree"))
                                dblRate = CDbl(dtDebitDetail.Rows(iRow)("rate1"))
                                dblDiscPer = CDbl(dtDebitDetail.Rows(iRow)("discountper"))
                                dblMrp = CDbl(dtDebitDetail.Rows(iRow)("mrp"))
                                ' disfornet and discountrs are constant zeros here as well, so
                                ' dblNetDisc stays 0.
                                dblNetDisc = dtDebitDetail.Rows(iRow)("disfornet") + dtDebitDetail.Rows(iRow)("discountrs")
                                dtTaxRows = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & LTrim(RTrim(strTaxName)).Replace("'", "''") & "' order by orderby", asCon)
                                dblOrgRate = 0
                                If Not IsDBNull(dtDebitDetail.Rows(iRow)("orgrate")) Then
                                    dblOrgRate = Val(dtDebitDetail.Rows(iRow)("orgrate"))
                                End If
                                dblRate = MR_GetSaleRate(dblOrgRate, CDbl(dtDebitDetail.Rows(iRow)("rate")), dtTaxRows)
                                If dtDebitDetail.Rows(iRow)("status") = "F" Or dtDebitDetail.Rows(iRow)("status") = "B" Or dtDebitDetail.Rows(iRow)("status") = "E" Then
                                    objScheme = dtDebitDetail.Rows(iRow)("scheme")
                                    If objScheme = "" Or InStr(CStr(objScheme), "+") = 0 Then
                                        dblSchemeAmt = dtDebitDetail.Rows(iRow)("rate1") * dtDebitDetail.Rows(iRow)("quantity")
                                    Else
                                        objPlusPos = InStr(CStr(objScheme), "+")
                                        objSchemeLen = Len(LTrim(RTrim(CStr(objScheme))))
                                        objSchemeQty = Val(Mid(CStr(objScheme), 1, CInt(objPlusPos - 1)))
                                        objFreeQty = Val(Mid(CStr(objScheme), CInt(objPlusPos + 1), CInt(objSchemeLen)))
                                        objSchemeTotal = objSchemeQty + objFreeQty
                                        dblSchemeAmt = 0
                                        If objSchemeTotal > 0 Then
                                            dblSchemeAmt = objSchemeQty * dtDebitDetail.Rows(iRow)("rate1") / objSchemeTotal * dtDebitDetail.Rows(iRow)("quantity")
                                        End If
                                    End If
                                    ' The scheme amount is spread back over the returned billed
                                    ' quantity. Example: 600 over quantity 12 gives a rate of 50.
                                    dblRate = dblSchemeAmt / dtDebitDetail.Rows(iRow)("quantity")
                                ElseIf dtDebitDetail.Rows(iRow)("status") = "P" Then
                                    dblRate = dtDebitDetail.Rows(iRow)("rate2") - dtDebitDetail.Rows(iRow)("rate1")
                                End If
                                dblTemp5 = 0
                                dblTaxableAmt = 0
                                dblTemp4 = 0
                                dblTemp3 = 0
                                dblTaxOnAmt = 0
                                dblTaxTotal = 0
                                dblTaxRun = 0
                                dblBaseAmt = 0
                                dblTaxSum = 0
                                iTax = 0
                                dblTaxableAmt = 0
                                dblTemp4 = 0
                                dblTemp3 = 0
                                dblTaxOnAmt = 0
                                dblTaxTotal = 0
                                dblFirstTax = 0
                                dblTaxRun = 0
                                dblBaseAmt = 0
                                dblTaxSum = 0
                                dblTemp2 = 0
                                For iTax = 0 To Val(dtTaxRows.Rows.Count - 1)
                                    dblTemp1 = 0
                                    dblTaxSum += dblTaxTotal
                                    dblTaxSur = CDbl(dtTaxRows.Rows(iTax)("taxsur"))
                                    dblAfterBefore = CDbl(dtTaxRows.Rows(iTax)("afterbefore"))
                                    dblTaxOnRate = CDbl(dtTaxRows.Rows(iTax)("taxonrate"))
                                    dblTaxOnFree = CDbl(dtTaxRows.Rows(iTax)("taxonfree"))
                                    dblCalculateOn = CDbl(dtTaxRows.Rows(iTax)("calculateon"))
                                    dblLessPerOnAmt = CDbl(dtTaxRows.Rows(iTax)("lessperonamt"))
                                    If dblTaxOnRate = 1 Then
                                        If dblTaxOnFree = 0 Then
                                            dblBaseAmt = dblRate * dblQty
                                            dblRateAmt = dblRate * dblQty
                                        ElseIf Not blnFreeExempt Then
                                            dblBaseAmt = dblRate * (dblQty + dblFreeQty)
                                            dblRateAmt = dblRate * (dblQty + dblFreeQty)
                                        Else
                                            dblBaseAmt = dblRate * dblQty
                                            dblRateAmt = dblRate * dblQty
                                        End If
                                        If dblFixedDisc > 0 Then
                                            dblDisc = dblFixedDisc
                                        Else
                                            dblDisc = CDbl(Format(dblRateAmt * dblDiscPer / 100, "##########0.00"))
                                        End If
                                        If dblNetDisc > 0 Then
                                            dblDisc += dblNetDisc
                                        End If
                                    ElseIf dblTaxOnRate = 2 Then
                                        If dblTaxOnFree = 0 Then
                                            dblBaseAmt = dblMrp * dblQty
                                        ElseIf blnFreeExempt Then
                                            dblBaseAmt = dblMrp * dblQty
                                        Else
                                            dblBaseAmt = dblMrp * (dblQty + dblFreeQty)
                                        End If
                                        dblDisc = 0
                                    ElseIf dblTaxOnRate = 3 Then
                                        If dblTaxOnFree = 0 Then
                                            dblBaseAmt = 100 / (100 + Val(dtTaxRows.Rows(iTax)("percent"))) * dblMrp * dblQty
                                        ElseIf blnFreeExempt Then
                                            dblBaseAmt = 100 / (100 + Val(dtTaxRows.Rows(iTax)("percent"))) * dblMrp * dblQty
                                        Else
                                            dblBaseAmt = 100 / (100 + Val(dtTaxRows.Rows(iTax)("percent"))) * dblMrp * (dblQty + dblFreeQty)
                                        End If
                                        dblDisc = 0
                                    End If
                                    If dblCalculateOn = 2 Then
                                        dblBaseAmt = dblBaseAmt
                                    Else
                                        dblBaseAmt += dblTaxTotal
                                    End If
                                    If dblLessPerOnAmt <> 0 Then
                                        dblBaseAmt -= dblBaseAmt * dblLessPerOnAmt / 100
                                    End If
                                    If dblAddPerQty <> 0 Then
                                        dblBaseAmt += dblAddPerQty * dblQty
                                    End If
                                    If dblDiscLessPer > 0 Then
                                        dblDisc -= dblDisc * dblDiscLessPer / 100
                                    End If
                                    dblTaxAmt = 0
                                    dblRunAmt = dblBaseAmt
                                    dblTaxOnAmt = dblRunAmt
                                    If Val(dtTaxRows.Rows(iTax)("percent")) >= 0 Then
                                        If dtTaxRows.Rows(iTax)("taxsur") = 2 Then
                                            If dblCalculateOn = 2 Then
                                                dblTaxOnAmt = dblFirstTax
                                            Else
                                                dblTaxOnAmt = dblTaxRun
                                            End If
                                        End If
                                        If dtTaxRows.Rows(iTax)("afterbefore") = 1 Then
                                            If dtTaxRows.Rows(iTax)("taxsur") = 3 Then
                                                dblSurRun = dblTaxRun - dblSurRun + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblSurTotal = dblSurTotal + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblRunAmt = dblRunAmt - (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            Else
                                                dblTaxRun = dblTaxRun - dblSurRun + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblTaxTotal = dblTaxTotal + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblTaxAmt = (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblRunAmt = dblRunAmt + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblTaxableAmt = dblTaxOnAmt - dblDisc
                                            End If
                                        Else
                                            If dtTaxRows.Rows(iTax)("taxsur") = 3 Then
                                                dblSurRun = dblTaxRun - dblSurRun + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblSurTotal = dblSurTotal + (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblRunAmt = dblRunAmt - (dblTaxOnAmt - dblDisc) * dtTaxRows.Rows(iTax)("percent") / 100
                                            Else
                                                dblTaxRun = dblTaxRun - dblSurRun + dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblTaxTotal = dblTaxTotal + dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblTaxAmt = dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblRunAmt = dblRunAmt + dblTaxOnAmt * dtTaxRows.Rows(iTax)("percent") / 100
                                                dblTaxableAmt = dblTaxOnAmt
                                            End If
                                        End If
                                        If dblFirstTax = 0 Then
                                            dblFirstTax = dblTaxTotal
                                        End If
                                        If dtTaxRows.Rows(iTax)("taxsur") = 1 Then
                                            dblTaxOnAmt = dblRunAmt
                                        ElseIf dtTaxRows.Rows(iTax)("taxsur") = 3 Then
                                            dblTaxOnAmt = dblRunAmt
                                        End If
                                        intTaxInQty = 0
                                        intTaxInQty = CInt(IIf(IsDBNull(dtTaxRows.Rows(iTax)("TAXINQTY")), 0, dtTaxRows.Rows(iTax)("TAXINQTY")))
                                        If intTaxInQty > 0 Then
                                            dblTaxAmt = 0
                                            dblTaxAmt = dblQty * dtTaxRows.Rows(iTax)("TAXINQTY")
                                        End If
                                        intTemp1 = 0
                                        idx = 1
                                        iParty = 0
                                        For iParty = 0 To dtTaxParty.Rows.Count - 1
                                            If dtTaxRows.Rows(iTax)("tx") = dtTaxParty.Rows(iParty)("pname") Then
                                                ' As in the first debit loop, every matched amount
                                                ' is subtracted, so the tax columns of this row end
                                                ' up negative.
                                                If Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 0 And dtTaxRows.Rows(iTax)("GSTTYPE").ToString() <> "" Then
                                                    dblRowTax0 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    dblGrandTax0 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 1 Then
                                                    dblRowTax1 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    dblGrandTax1 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    ' In this branch the rate column is filled from the
                                                    ' debit components, the same way it is for
                                                    ' purchases.
                                                    dblRateOfTax = Val(dtPack.Rows(i)("rateoftax"))
                                                ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 2 Then
                                                    dblRowTax2 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    dblGrandTax2 -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    ' The rate column gets the pack's rate, doubled for
                                                    ' type 2. It reads positive even though every tax
                                                    ' column of the row is negative.
                                                    dblRateOfTax = Val(dtPack.Rows(i)("rateoftax")) * 2
                                                ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 4 Or Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 3 Then
                                                    dblRowCess -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    dblGrandCess -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                End If
                                                arrTaxAmt(idx) = Val(arrTaxAmt(idx)) + CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                If Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 0 And dtTaxRows.Rows(iTax)("GSTTYPE").ToString() <> "" Then
                                                    dblRowTaxable -= 0
                                                ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 2 Then
                                                    dblRowTaxable -= Val(dblTaxableAmt)
                                                ElseIf Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 4 Or Val(dtTaxRows.Rows(iTax)("GSTTYPE").ToString()) = 3 Then
                                                    dblRowTaxable -= 0
                                                Else
                                                    dblRowTaxable -= Val(dblTaxableAmt)
                                                End If
                                            End If
                                            idx = idx + 1
                                        Next
                                    End If
                                Next
                            Next
                        End If

                        asDrMain(6) = Format(Val(dblRateOfTax), "########0.00")
                        asDrMain(8) = Format(Val(dblRowTax2), "########0.00")
                        asDrMain(9) = Format(Val(dblRowTax0), "########0.00")
                        asDrMain(10) = Format(Val(dblRowCess), "########0.00")
                        asDrMain(7) = Format(Val(dblRowTax1), "########0.00")
                        ' Column 4 goes negative by the taxable value of the returned lines.
                        ' Example: one returned line with a taxable value of 500 writes -500.00.
                        asDrMain(4) = Format(Val(dblRowTaxable), "########0.00")
                        ' A negative row value lowers the grand totals, so debit-only rows offset
                        ' purchase rows in row 1.
                        dblGrandTaxable += Val(dblRowTaxable)
                        dblGrandTotalTax += Val(dblRowTaxable) + Val(dblRowTax2) + Val(dblRowTax0) + Val(dblRowTax1) + Val(dblRowCess)
                        dblGrandTaxable2 += dblRowTaxable
                        dblGrandOther += dblRowOther
                        dblRowTaxable = 0
                        dblRowOther = 0
                        dtMain.Rows.Add(asDrMain)
                        intRowNo = intRowNo + 1
                    End If
                End If
            Next

            ' The HSN count is the number of distinct values in the "Summary For HSN(12)" column
            ' over all of dtMain, less 3. Rows already in dtMain before this call count too, and
            ' two tax names of one pack count once. Example: 8 distinct values give 5.
            intHsnCount = 0
            dtDistinct = dtMain.DefaultView.ToTable(True, "Summary For HSN(12)")
            ' DefaultView.ToTable works on the rows the default view exposes. A RowFilter set on
            ' dtMain.DefaultView elsewhere would change this count.
            intHsnCount = dtDistinct.Rows.Count
            dtMain.Rows(1)(0) = intHsnCount - 3
            ' Grand taxable and tax totals go into row 1, in the same columns the pack rows use.
            dtMain.Rows(1)(4) = Format(dblGrandTaxable, "#######0.00")
            dtMain.Rows(1)(7) = Format(dblGrandTax1, "#######0.00")
            dtMain.Rows(1)(8) = Format(dblGrandTax2, "#######0.00")
            dtMain.Rows(1)(9) = Format(dblGrandTax0, "#######0.00")
            ' Only columns 0, 4, 7, 8, 9 and 10 of row 1 are written here. Its other cells, such
            ' as the rate in column 6, keep the values they had before the call.
            dtMain.Rows(1)(10) = Format(dblGrandCess, "#######0.00")
        End If
    End Sub

#End Region

End Module
