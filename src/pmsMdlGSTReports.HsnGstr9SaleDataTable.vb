' Builds HSN-style rows of outward supply: for each product pack and tax name with sales or stock
' transfers out in the period, it totals quantities, recomputes every line's tax from its tax plan
' components and splits the result into IGST, CGST, SGST and cess. A selection dialog picks the
' sources, the tax accounts posted in the period fix the account list and slot arrays, and the
' scratch tables temp1 and temp are emptied and refilled to list the distinct pack and tax groups.
' Each group then gets one pass that sums quantities, walks its sale or transfer lines through
' their components, optionally walks credit-note lines with the sign reversed, and appends a row
' to dtMain when quantity is found. Period totals run across all groups and are written into the
' existing summary row once the loop ends. The period comes from P_Dt1 and P_Dt2, and any earlier
' contents of temp and temp1 are lost on each run that gets past the account check.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb

Imports System.Web
Imports Newtonsoft.Json


Partial Module pmsMdlGSTReports

   ''' <summary>
   ''' Fills dtMain with one row per product pack and tax name that has outward supply in the
   ''' period. Column 0 holds the pack, left empty for products without one. Column 1 holds the
   ''' product name, only for the empty pack. Column 2 holds the unit, 3 the quantity, 4 the taxable
   ''' value and 6 the rate. Columns 7 to 10 hold IGST, CGST, SGST and cess. Columns 5 and 11 get
   ''' fixed text. Row 1 of dtMain must already exist as the summary row, because the period totals
   ''' are written into it at the end. exemptrate, nilrate and nongstrate add product categories 3,
   ''' 2 and 4 to the always included categories 1, 0 and null. lcrall subtracts every credit note
   ''' dated in the period. lcr subtracts only credit notes that pass the registered or large
   ''' inter-state test. When both are set, lcrall is the one applied.
   ''' </summary>
   Private Sub MR_PrepairDataTableForGSTRSALE9(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False)

      ' With On Error Resume Next, a failed query, a bad cast or a missing row lets execution
      ' continue at the next statement. A group can then be written with partial figures, or with
      ' variables still holding the previous line's values, instead of the method stopping.
      On Error Resume Next

      ' dt receives the lookup of the unregistered-invoice threshold, and it is disposed only in
      ' the branch that copies a positive value out of it.
      Dim dt As New DataTable
      Dim dthsndesc As New DataTable
      Dim dtsgst As New DataTable
      Dim dtcgst As New DataTable
      Dim dtforgst As New DataTable
      Dim dr As DataRow
      Dim dt1c As New DataTable
      Dim dt1q As New DataTable
      Dim dt1qfree As New DataTable
      Dim dt1qreplace As New DataTable
      Dim dt1sg As New DataTable
      Dim dt1cess As New DataTable
      ' dwg holds the threshold used by every lcr credit filter, dblrate the per-line rate that
      ' each taxonrate 1 base multiplies, dblorgrate the line's orgrate handed to the rate lookup,
      ' and dblschemeamt the credit amount worked out from a scheme before it is divided back into
      ' a per-unit rate.
      Dim dbltaxsum, dwg, dblrate, dblorgrate, dblschemeamt As Double
      ' cntrecord picks the source tables for every query that follows, rowcount1 receives the
      ' distinct summary count at the end, and cnt is reused in turn as the index of the
      ' account-list loop, the temp1 insert loop and the group loop, which works because those
      ' loops run one after another.
      Dim cntrecord, rowcount1, cnt As Integer
      ' Str is the shared SQL buffer rebuilt before each query. Str1 first carries the source list
      ' for the selection dialog and later holds the second half of each two-source query.
      ' strSelectAll, strLimit and strFlag are passed only to the dialog.
      Dim Str, Str1, strSelectAll, strLimit, strFlag As String
      Dim dtinvhsn As New DataTable
      Dim dtproduct As New DataTable
      Dim dtparty As New DataTable
      Dim dtcomp As New DataTable
      dtinvhsn = pmsFillTable("Select * from taxplan", asCon)
      ' This value threshold feeds the lcr credit-note filter. A credit note for an unregistered
      ' customer in another state counts only if the linked sale's gross exceeds it.
      Str = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
      ' Only the first row of the result is read, so a parameter stored more than once uses
      ' whichever row the query returns first.
      dt = pmsFillTable(Str, asCon)
      ' A missing parameter, or a value of zero or less, falls back to 250000.
      If dt.Rows.Count > 0 Then
         ' Val turns the stored value into a number for the test, and the raw field is then
         ' assigned to the Double. A stored 300000 gives dwg 300000, while 0, a negative value or
         ' text that Val reads as 0 falls through to the default.
         If Val(dt.Rows(0)("ugross")) > 0 Then
            dwg = dt.Rows(0)("ugross")
            dt.Dispose()
         Else
            dwg = 250000
         End If
      Else
         dwg = 250000
      End If

      dtproduct = pmsFillTable("select * from taxplanstructure", asCon)
      dtparty = pmsFillTable("select * from Party", asCon)
      ' Only the STATECODE of the first Company row is read later, as the home state the lcr
      ' credit filters compare each customer's state against, and its quotes are doubled before it
      ' goes into the SQL text.
      dtcomp = pmsFillTable("select * from Company", asCon)
      ' These are declared As Object, so the scheme text of a credit line and the numbers parsed
      ' out of it are handled late-bound by InStr, Mid, Len, Val and the arithmetic that follows.
      Dim scheme, plusPos, schemeLen, schemeQty, schemeFree, schemeTotal As Object
      Dim msgrows As Boolean
      ' tamt is a component's base, rowTax and rowTaxable the tax and taxable value one component
      ' produces, totaltaxamt and totincludeforaddnetamount a line's running tax, totTaxable and
      ' gtttl period totals across groups, qty_2 and its companions a group's summed quantities,
      ' and discomp the discount a component deducts from its base.
      Dim gtttl, totTaxable, ttl, ntl, rowTaxable, rowTax, tamt, addPerQty, sraochk, tchk, lessperamt, calon, isgstonfree, isgstonincl, fixedDis, amount_2, discount_2, rate_2, qty_1, rsumvalue, totincludeforaddnetamount, totaltaxamt, atup, totincludeigstforaddnetamount, subtracttax, totsubtractfrombase, discomp, lessdisper, mrp, dissper, everyamt, sumoftp, taxableamt, cgstpercent, igstpercent, tcsgst, tcigst, tcsgst2, gross, qtyfree_1, discount_1, qty_2, hsntax, qtyfree_2, replace_2, creditqty, scess, sgstamount2, cgstamount2, TAXamount2, sigstamount, sacenhan, addamt As Double
      ' ACnt is the one-based slot that matches a tax account's position in dtIn, emcnt the bound
      ' the slot arrays are sized to, inputq the Integer view of TAXINQTY, and colstart, cgroup,
      ' cntrow and sgroup are reset to fixed starting values for each written row.
      Dim ACnt, rowcnt, counter, inputq, cgroup, cntrow, sgroup, colstart, ccnt, dcnt, emcnt, bcnt As Integer
      ' strPt, strPr and strPP carry the optional category fragments, acccode and acccode2 the
      ' account queries, pcodestr the joined account codes, strq the distinct-line query and then
      ' each temp1 insert, strsaleqry the line listing for the period, and acctp the tax name of
      ' the line being walked.
      Dim strPt, strPr, strPP, acccode, acccode2, pcodestr, strq, strsaleqry, acctp As String
      ' These Object arrays are indexed by account slot. During the component walk iq1 and fq1
      ' gather rounded tax, repq1 and rt1 gather rounded taxable value, and ta1 and bd1 gather the
      ' stored amount less the stored discount of each matched line.
      Dim sq1(), iq1(), fq1(), repq1(), rt1(), am1(), di1(), ta1(), bd1(), sg1(), ig1(), tc1(), tcgt(), tigst(), tsgst(), tssu(), s2q(), i2q(), f2q(), repq2() As Object
      Dim strTag As String = ""
      ' The FromDate and ToDate arguments are replaced here by P_Dt1 and P_Dt2, so every query
      ' below uses those values whatever the caller passes.
      FromDate = P_Dt1
      ToDate = P_Dt2
      ' bag is the running taxable value of the current group, cgst, sgst, igst, scess and gstrate
      ' hold that group's tax split and rate, and the four totals run across the whole period for
      ' the summary row.
      Dim ssg, bag, cgst, sgst, igst, cgsttotal, sgsttotal, igsttotal, cesstotal, gstrate As Double
      Dim prodname As String
      ' hsnqty adds each written group's quantity and drops by any credit quantity netted off on
      ' the sale path, so it runs across groups rather than per group.
      Dim hsnqty, hsnamt As Double
      ' dtq_3 holds a group's sale or transfer lines, dtq_2 its credit lines, dtIn the type 20 tax
      ' accounts in pcode order, and dtsubdetail2 the tax plan components of the line being
      ' walked.
      Dim dtq_3 As New DataTable
      Dim dtq_2 As New DataTable
      Dim dtIn As New DataTable
      Dim dtsubdetail2 As New DataTable
      ' These start at zero; emcnt is replaced by three times the account count once the account
      ' list exists.
      bcnt = 0
      emcnt = 0
      creditqty = 0
      gstrate = 0
      ' The fragments start empty so an unset flag leaves only the fixed categories in each
      ' product filter.
      strPt = ""
      strPr = ""
      strPP = ""
      ' Each flag widens the product filter repeated in every query below. Categories 1, 0 and
      ' null are always included, and these fragments add 3, 2 or 4.
      If exemptrate Then
         ' Each fragment begins with " or " so it can sit between the fixed terms. With exemptrate
         ' set the filter reads category 1, or 0, or 3, or null.
         strPt = " or product.gstProdCategory=3 "
      End If
      If nilrate Then
         strPr = " or product.gstProdCategory=2 "
      End If
      If nongstrate Then
         strPP = " or product.gstProdCategory=4 "
      End If

      ' cntrecord selects the source: 1 means sales, 2 stock transfers out, 3 both. It stays 1
      ' when the dialog is not used and when neither box is ticked.
      cntrecord = 1

      ' With useCusParty false the dialog is skipped and cntrecord keeps 1, so only the sale
      ' tables are read.
      If useCusParty Then
         Str1 = "|SL|SALE,TRANSFEROUT"
         strSelectAll = "Select All"
         strLimit = "1000"
         strFlag = "1"
         ' The source list and the remaining positional arguments go to JK_LoadCusparty as they
         ' stand. Afterwards the code reads only JK_Close and the check box in the first cell of
         ' grid rows 0 and 1 of JK_FrmCusparty.
         JK_LoadCusparty(Str1, 1, strSelectAll, strLimit, strFlag, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
         ' Closing the selection dialog ends the method before temp, temp1 or dtMain are touched.
         If JK_FrmCusparty.JK_Close = True Then
            ' Leaving here also skips the scratch-table deletes, so temp and temp1 keep whatever
            ' an earlier run put in them.
            Exit Sub
         End If
         ' Ticking grid row 0 selects the sale queries and row 1 the transfer-out queries. Ticking
         ' both gives 3.
         If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then

            ' With both sources every later query is built twice, once on the sale tables and once
            ' on the transferout tables, and the two results are combined.
            cntrecord = 3

         ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then

            cntrecord = 1

         ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then

            cntrecord = 2

         End If
         ' The dialog is closed only after its check boxes have been read.
         JK_FrmCusparty.Close()

      Else
         cntrecord = 1

      End If
      ' Both strings start empty, and acccode2 stays empty unless lcr or lcrall adds the
      ' credit-note account query.
      acccode = ""
      acccode2 = ""
      ' cnt1 and cnt2 index the account-slot loop and the line loops, strT the component loop and
      ' tg the dtIn loop. All are declared once and reused for every group.
      Dim cnt1, cnt2, strT, tg As Integer
      Dim dtacc As New DataTable
      ' These queries list the tax accounts actually posted in the period. UNION drops duplicate
      ' accounts when credit notes are added.
      If cntrecord = 1 Then
         ' Dates go into Jet SQL as #MM/dd/yyyy# literals. The escaped slash in the format keeps a
         ' literal slash whatever the local date separator, and BETWEEN includes both the first
         ' and the last day of the period.
         acccode = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
         ' Either credit option adds the accounts posted on credit notes, so tax accounts used
         ' only by credits in the period still join the account list.
         If lcr = True Or lcrall = True Then
            acccode2 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            acccode = acccode & " UNION " & acccode2
         End If
      ElseIf cntrecord = 2 Then
         ' Transfer-out lines join taxplan through taxper in the same way as sale lines, so one
         ' account list serves both sources.
         acccode = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
         If lcr = True Or lcrall = True Then
            acccode2 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            acccode = acccode & " UNION " & acccode2
         End If
      ElseIf cntrecord = 3 Then
         Str = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
         Str1 = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
         ' The UNION of both sources, and a possible third UNION with credits, yields each account
         ' once however many sources posted to it.
         acccode = Str & " UNION " & Str1
         If lcr = True Or lcrall = True Then
            acccode2 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            acccode = acccode & " UNION " & acccode2
         End If
      End If

      ' Each row of dtacc is one account code, and zero rows leads straight to the message below.
      dtacc = pmsFillTable(acccode, asCon)
      pcodestr = ""
      Dim dtpno As DataTable
      Dim prr As String
      ' dripper is reused. It first holds the groups read from product and temp1, then the sorted
      ' groups read back from temp that the main loop walks.
      Dim dripper, dtforgst2, dtqrynew2, dtexec, dt2q, dt2so As DataTable
      Dim strcredit As String
      Dim dthsn As DataTable

      ' Account codes are joined without quotes into an IN list, e.g. accounts 12 and 40 give
      ' "12,40".
      For cnt = 0 To dtacc.Rows.Count - 1
         If pcodestr = "" Then
            ' The first code is taken without a leading comma, and later ones are appended after
            ' one.
            pcodestr = dtacc.Rows(cnt)("acc_cd")
         Else
            pcodestr = pcodestr & "," & CStr(dtacc.Rows(cnt)("acc_cd"))
         End If
      Next

      ' With no tax account in the period there is nothing to summarise. The message is shown and
      ' dtMain, temp and temp1 are left untouched.
      If pcodestr = "" Then

         MsgBox("No Transaction Exist")

      Else

         ' Only tax accounts of account type 20 take part. emcnt is three times their count and
         ' bounds the per-account arrays.
         dtIn = pmsFillTable("select count(*) as qq from party where accounttype=20 and pcode in (" & pcodestr & ")", asCon)
         ' If none of the posted accounts has account type 20, emcnt is 0, the arrays get a single
         ' slot, no component ever matches an account, and any row still written carries zero tax
         ' and zero taxable value.
         emcnt = dtIn.Rows(0)("qq")
         emcnt = emcnt * 3
         dtIn.Dispose()

         ' Ordering by pcode fixes each account's position, and position tg maps to array slot tg
         ' + 1.
         dtIn = pmsFillTable("select party.* from party where accounttype=20 and pcode in (" & pcodestr & ") order by pcode", asCon)

         ' These are zeroed once, before any group, so whatever is added to them later runs across
         ' the whole period.
         hsnqty = 0
         hsnamt = 0
         sgstamount2 = 0
         cgstamount2 = 0
         TAXamount2 = 0
         sigstamount = 0
         sacenhan = 0
         addamt = 0
         ' ReDim to emcnt gives slots 0 to emcnt, of which only 1 up to the account count are
         ' used. For example, 4 accounts give emcnt 12 and use slots 1 to 4.
         ReDim sq1(emcnt)
         ReDim iq1(emcnt)
         ReDim fq1(emcnt)
         ReDim repq1(emcnt)
         ReDim rt1(emcnt)
         ReDim am1(emcnt)
         ReDim di1(emcnt)
         ReDim ta1(emcnt)
         ReDim bd1(emcnt)
         ReDim sg1(emcnt)
         ReDim ig1(emcnt)
         ReDim tc1(emcnt)
         ReDim tcgt(emcnt)
         ReDim tigst(emcnt)
         ReDim tsgst(emcnt)
         ReDim tssu(emcnt)
         ReDim s2q(emcnt)
         ReDim i2q(emcnt)
         ReDim f2q(emcnt)
         ReDim repq2(emcnt)
         ' rowcnt starts at 1 and rises by one each time this method adds a row to dtMain.
         rowcnt = 1
         ' The period totals start at zero here and are never reset inside the group loop, so each
         ' group's tax adds to them and each credit line subtracts from them.
         igsttotal = 0
         cesstotal = 0
         cgsttotal = 0
         sgsttotal = 0
         gtttl = 0
         totTaxable = 0
         cgst = 0
         sgst = 0
         igst = 0
         scess = 0
         ' Fresh tables are created here, and each is then replaced by the query that fills it.
         dtpno = New DataTable
         dripper = New DataTable
         dtforgst2 = New DataTable
         dtqrynew2 = New DataTable
         dtexec = New DataTable
         dt2q = New DataTable
         dt2so = New DataTable
         ' strcredit stays empty unless a credit option is set, in which case its query is
         ' appended to the line listing with UNION.
         strcredit = ""

         ' Each branch below replaces this query. Every variant returns pno1, the tax name, the
         ' percentage formatted to two decimals and the gsttype for each line in the period.
         strsaleqry = "select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((Sale left join Saledetail on Sale.invno=Saledetail.invno)left join taxplan on Saledetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where Saledetail.invno in (select Sale.invno from Sale where Sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
         ' For the single sale source the listing is rebuilt with the same text as the default
         ' above.
         If cntrecord = 1 Then
            ' Left joins keep every line in the period even when its tax name has no taxplan row
            ' or its account has no taxplanstructure row. Such lines come back with a null
            ' percentage or gsttype.
            strsaleqry = "select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((Sale left join Saledetail on Sale.invno=Saledetail.invno)left join taxplan on Saledetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where Saledetail.invno in (select Sale.invno from Sale where Sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            If lcr Or lcrall Then
               ' The credit column taxtype is aliased to taxp so both halves of the UNION line up
               ' by position and by name.
               strcredit = "select pno1,taxtype as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join taxplan on creditdetail.taxtype=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where creditdetail.creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
               strsaleqry = strsaleqry & " UNION " & strcredit
            End If
         ElseIf cntrecord = 2 Then
            ' Transfer lines are listed by the same shape of query as sale lines.
            strsaleqry = "select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno)left join taxplan on transferoutdetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where transferoutdetail.invno in (select transferout.invno from transferout where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            If lcr Or lcrall Then
               strcredit = "select pno1,taxtype as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join taxplan on creditdetail.taxtype=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where creditdetail.creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#)  "
               strsaleqry = strsaleqry & " UNION " & strcredit
            End If
         ElseIf cntrecord = 3 Then
            ' Sales and transfers are combined with Union in one string, so a product and tax pair
            ' present in both sources appears once.
            strsaleqry = " select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((Sale left join Saledetail on Sale.invno=Saledetail.invno)left join taxplan on Saledetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where Saledetail.invno in (select Sale.invno from Sale where Sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) Union  select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno)left join taxplan on transferoutdetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where transferoutdetail.invno in (select transferout.invno from transferout where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            If lcr Or lcrall Then
               strcredit = "select pno1,taxtype as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join taxplan on creditdetail.taxtype=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where creditdetail.creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#)  "
               strsaleqry = strsaleqry & " UNION " & strcredit
            End If
         End If

         ' prr will hold the IN list of product numbers for the group query, and strq the
         ' distinct-line query.
         prr = ""
         strq = ""
         Str = ""
         ' temp1 is a scratch table. It is emptied first so lines from an earlier run do not join
         ' into this one.
         Str = "delete * from temp1"
         dtexec = pmsFillTable(Str, asCon)
         ' DISTINCT collapses repeated product and tax combinations so each one is written to
         ' temp1 once.
         strq = "Select distinct pno1,taxp,percentg,gsttype from (" & strsaleqry & ")"
         ' Wrapping the union as a derived table lets DISTINCT act across all sources at once, so
         ' a product sold and credited under the same tax name gives one temp1 row.
         dtpno = pmsFillTable(strq, asCon)

         If dtpno.Rows.Count > 0 Then
            For cnt = 0 To dtpno.Rows.Count - 1
               ' pno1 and gsttype are written without quotes, and the tax name has its quotes
               ' doubled, so a tax name containing an apostrophe still inserts.
               strq = " Insert into temp1(dlong,ddouble1,dstring,dinteger) values (" & dtpno.Rows(cnt)("pno1") & "," & Val(dtpno.Rows(cnt)("percentg")) & ",'" & Replace(dtpno.Rows(cnt)("taxp").ToString, "'", "''") & "'," & dtpno.Rows(cnt)("gsttype") & ") "
               dtexec = pmsFillTable(strq, asCon)
               If prr = "" Then
                  ' prr gathers every listed pno1 for the IN list below; products 5 and 9 give
                  ' "5,9". A product listed under two tax names appears twice, which an IN list
                  ' accepts.
                  prr = dtpno.Rows(cnt)("pno1")
               Else
                  prr = prr & "," & dtpno.Rows(cnt)("pno1")
               End If
            Next
         Else
            ' "0" keeps the IN list valid when the period has no lines.
            prr = "0"
         End If

         ' Groups are product pack plus tax name. An empty or null pack becomes the literal
         ' 'Blank', and a product sold under two tax names yields two groups. Only rows with a
         ' positive percentage and a gsttype other than 3 or 4 become groups.
         Str = "select distinct prodpack,dstring,ddouble1,dinteger from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','Blank',product.ProdPack ) as ProdPack,temp1.dstring,temp1.ddouble1,temp1.dinteger  FROM product left join temp1 on product.pno1=temp1.dlong where product.pno1 in (" & prr & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null ) order by ProdPack  ) where ddouble1> 0 and dinteger not in(3,4) order by prodpack "
         ' Products are read from the product table and matched to temp1 on pno1, and the category
         ' filter with its optional fragments decides which products can form groups at all. The
         ' outer DISTINCT then leaves one row per pack, tax name, rate and gsttype.
         dripper = pmsFillTable(Str, asCon)
         Str = ""
         ' temp is a second scratch table and is emptied before the groups are copied in.
         Str = "delete * from temp"
         dtexec = pmsFillTable(Str, asCon)

         For cnt = 0 To dripper.Rows.Count - 1
            ' temp stores the pack in dstring1, the tax name in dstring, the rate in ddouble1 and
            ' the gsttype in dinteger. The literal 'Blank' is stored as it stands and only turned
            ' back into an empty pack inside the loop.
            Str = "insert into temp(dstring1,dstring,ddouble1,dinteger) values('" & Replace(dripper.Rows(cnt)("ProdPack").ToString, "'", "''") & "','" & Replace(dripper.Rows(cnt)("dstring").ToString, "'", "''") & "'," & dripper.Rows(cnt)("ddouble1") & "," & dripper.Rows(cnt)("dinteger") & ")"
            dtexec = pmsFillTable(Str, asCon)
         Next

         ' rateoftax2 doubles the percentage for gsttype 0 and 2 so a split rate sorts by its
         ' combined value, e.g. 9 sorts as 18. It is used only for ordering.
         Str = "select distinct ProdPack, taxper,rateoftax,rateoftax2 from(select  dstring1 as ProdPack,dstring as taxper,ddouble1 as rateoftax,iif(dinteger=0 or dinteger=2,ddouble1*2,ddouble1) as rateoftax2,dinteger as gsttype  from temp order by dstring1,ddouble1) order by prodpack,rateoftax2"
         ' Within a pack, groups come out in order of combined rate, so an IGST 12 group comes
         ' before a CGST 9 group that sorts as 18, and the rows added to dtMain follow this order.
         dripper = pmsFillTable(Str, asCon)
         sumoftp = 0

         ' Each pass handles one pack and tax name. All per-group figures are reset at the top,
         ' because a group that writes no row still leaves its values in these variables.
         For cnt = 0 To dripper.Rows.Count - 1
            cgst = 0
            sgst = 0
            igst = 0
            scess = 0
            ' gstrate starts at 0 so a group whose components include no IGST or CGST account
            ' shows a rate of 0.
            gstrate = 0
            ' 'Blank' is turned back into an empty string so the product filters below match packs
            ' that are '', null or stored as Blank. Apostrophes are doubled for the SQL literal.
            prodname = Replace(IIf(dripper.Rows(cnt)("ProdPack") = "Blank", "", dripper.Rows(cnt)("ProdPack")), "'", "''")
            ' Only the three quantity sums decide whether a row is written. The amount, discount
            ' and free-value sums are gathered alongside them.
            qty_2 = 0
            creditqty = 0
            qtyfree_2 = 0
            replace_2 = 0
            amount_2 = 0
            discount_2 = 0
            rate_2 = 0
            ' The per-account tax and taxable slots are cleared for each group, numbered from 1 as
            ' in the component matching.
            ACnt = 1
            ' Only iq1, repq1 and ta1 are zeroed per group. fq1, rt1 and bd1 are not cleared here,
            ' so they keep adding across groups.
            If dtIn.Rows.Count > 0 Then
               For cnt1 = 0 To dtIn.Rows.Count - 1
                  iq1(ACnt) = 0
                  repq1(ACnt) = 0
                  ta1(ACnt) = 0
                  hsntax = 0
                  ACnt = ACnt + 1
               Next
            End If

            ' With cntrecord 3, quantities and amounts from both sources are added, so a pack both
            ' sold and transferred gives one combined row.
            If cntrecord = 3 Then
               ' Sale sums are restricted to the group's tax name, so a pack sold under two tax
               ' names gives separate figures per group. esssfree is free quantity valued at the
               ' line rate, e.g. 2 free at 50 gives 100.
               Str = "select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from saledetail where saledetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null ))"
               dtforgst = pmsFillTable(Str, asCon)
               ' A SUM over no rows comes back null. ToString makes it an empty string and Val
               ' turns that into 0, so an empty source adds nothing.
               If Not IsDBNull(dtforgst.Rows(0)("ss").ToString) Then
                  ' The += adds onto the zero set above, so the sale figures open the totals that
                  ' the transfer figures then add to.
                  qty_2 += Val(dtforgst.Rows(0)("ss").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("ssfree").ToString) Then
                  qtyfree_2 += Val(dtforgst.Rows(0)("ssfree").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("ssrepl").ToString) Then
                  replace_2 += Val(dtforgst.Rows(0)("ssrepl").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("SSS").ToString) Then
                  amount_2 += Val(dtforgst.Rows(0)("SSS").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("sssdis").ToString) Then
                  discount_2 += Val(dtforgst.Rows(0)("sssdis").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("esssfree").ToString) Then
                  rate_2 += Val(dtforgst.Rows(0)("esssfree").ToString)
               End If
               ' Transfer figures are added onto the sale figures already gathered in this pass,
               ' with the same tax name, period and pack filters.
               Str = "select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from transferoutdetail where transferoutdetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null ))"
               dtforgst2 = pmsFillTable(Str, asCon)
               If Not IsDBNull(dtforgst2.Rows(0)("ss").ToString) Then
                  qty_2 += Val(dtforgst2.Rows(0)("ss").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("ssfree").ToString) Then
                  qtyfree_2 += Val(dtforgst2.Rows(0)("ssfree").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("ssrepl").ToString) Then
                  replace_2 += Val(dtforgst2.Rows(0)("ssrepl").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("SSS").ToString) Then
                  amount_2 += Val(dtforgst2.Rows(0)("SSS").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("sssdis").ToString) Then
                  discount_2 += Val(dtforgst2.Rows(0)("sssdis").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("esssfree").ToString) Then
                  rate_2 += Val(dtforgst2.Rows(0)("esssfree").ToString)
               End If
            ElseIf cntrecord = 1 Then
               ' Sales only, with the same tax name, period, pack and category filters as the
               ' combined case.
               Str = "select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from saledetail where saledetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null ))"
               dtforgst = pmsFillTable(Str, asCon)
               If Not IsDBNull(dtforgst.Rows(0)("ss").ToString) Then
                  qty_2 += Val(dtforgst.Rows(0)("ss").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("ssfree").ToString) Then
                  qtyfree_2 += Val(dtforgst.Rows(0)("ssfree").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("ssrepl").ToString) Then
                  replace_2 += Val(dtforgst.Rows(0)("ssrepl").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("SSS").ToString) Then
                  amount_2 += Val(dtforgst.Rows(0)("SSS").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("sssdis").ToString) Then
                  discount_2 += Val(dtforgst.Rows(0)("sssdis").ToString)
               End If
               If Not IsDBNull(dtforgst.Rows(0)("esssfree").ToString) Then
                  rate_2 += Val(dtforgst.Rows(0)("esssfree").ToString)
               End If
            ElseIf cntrecord = 2 Then
               ' Transfers only, with the same filters as the transfer half of the combined case.
               Str = "select sum(quantity) as ss,sum(freequantity) as ssfree,sum(repqty) as ssrepl,sum(amount) as sss,sum(discount) as sssdis,sum(freequantity*rate) as esssfree from transferoutdetail where transferoutdetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
               dtforgst2 = pmsFillTable(Str, asCon)
               If Not IsDBNull(dtforgst2.Rows(0)("ss").ToString) Then
                  qty_2 += Val(dtforgst2.Rows(0)("ss").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("ssfree").ToString) Then
                  qtyfree_2 += Val(dtforgst2.Rows(0)("ssfree").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("ssrepl").ToString) Then
                  replace_2 += Val(dtforgst2.Rows(0)("ssrepl").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("SSS").ToString) Then
                  amount_2 += Val(dtforgst2.Rows(0)("SSS").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("sssdis").ToString) Then
                  discount_2 += Val(dtforgst2.Rows(0)("sssdis").ToString)
               End If
               If Not IsDBNull(dtforgst2.Rows(0)("esssfree").ToString) Then
                  rate_2 += Val(dtforgst2.Rows(0)("esssfree").ToString)
               End If
            End If

            ' A row is written here only when the sources show sold, free or replacement quantity.
            ' A group with credit notes alone is handled in the Else branch.
            If qty_2 > 0 Or qtyfree_2 > 0 Or replace_2 > 0 Then

               ' NewRow gives a detached row with dtMain's columns. It joins dtMain only when
               ' Rows.Add runs after all of its figures are set.
               dr = dtMain.NewRow
               ' Column 0 shows an empty pack for the 'Blank' group and the stored pack otherwise.
               dr.Item(0) = If(dripper.Rows(cnt)("ProdPack").ToString = "Blank", "", dripper.Rows(cnt)("ProdPack"))

               If cntrecord = 3 Then
                  ' last() picks one product name and one unit per group. With UNION ALL over both
                  ' sources only the first result row is read below.
                  Str = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where saledetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and saledetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
                  ' The transfer half of the name and unit lookup uses the same tax name, period
                  ' and pack filters as the sale half.
                  Str1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferoutdetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferoutdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
                  Str = Str & " UNION ALL " & Str1
               ElseIf cntrecord = 1 Then
                  Str = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where saledetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and saledetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
               ElseIf cntrecord = 2 Then
                  Str = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferoutdetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferoutdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
               End If
               ' Row 0 of dt2q supplies the product name and unit for columns 1 and 2.
               dt2q = pmsFillTable(Str, asCon)

               If cntrecord = 3 Then
                  Str = "SELECT  sum(saledetail.netamount) AS gross from (sale left join saledetail on sale.invno=saledetail.invno) where purchasedetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                  Str1 = "SELECT  sum(transferoutdetail.netamount) AS gross from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) where tansferoutdetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                  Str = "Select sum(gross) as gross from ( " & Str & " UNION ALL " & Str1 & " )"
               ElseIf cntrecord = 1 Then
                  Str = "SELECT  sum(saledetail.netamount) AS gross from (sale left join saledetail on sale.invno=saledetail.invno) where purchasedetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
               ElseIf cntrecord = 2 Then
                  Str = "SELECT  sum(transferoutdetail.netamount) AS gross from (transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno) where tansferoutdetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
               End If
               dt2so = pmsFillTable(Str, asCon)

               ' The product name is shown only for products without a pack, and *, (, ) and / are
               ' stripped from it.
               If dripper.Rows(cnt)("ProdPack").ToString = "Blank" Then
                  dr.Item(1) = dt2q.Rows(0)("ProductName").ToString.Replace("*", "").Replace("(", "").Replace(")", "").Replace("/", "")
               Else
                  ' Packed products leave column 1 empty, so column 0 alone names the row.
                  dr.Item(1) = ""
               End If
               ' Column 2 takes the unit name from the same lookup row, passed through findstr as
               ' text.
               dr.Item(2) = findstr(dt2q.Rows(0)("unitname").ToString)

               ' Zero or negative quantity is written as 0.
               If qty_2 > 0 Then
                  If Int(qty_2) - qty_2 <> 0 Then
                     qty_2 = Val(qty_2)
                  End If
                  ' A quantity of 12.5 gives 12.5 in column 3 and adds 12.5 to hsnqty.
                  dr.Item(3) = Val(qty_2)
                  hsnqty += qty_2
               Else
                  dr.Item(3) = 0
               End If

               'subtract credit note quantity
               If lcrall Then
                  ' Under lcrall every credit line with this tax name and pack in the period
                  ' counts, with no test of the customer or of the linked sale.
                  dtqrynew2 = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditdetail.taxtype='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and creditno in (select credit.creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) ", asCon)
                  If Not IsDBNull(dtqrynew2.Rows(0)("ss").ToString) Then
                     creditqty += Val(dtqrynew2.Rows(0)("ss").ToString)
                  End If
                  ' With credit notes, column 3 holds the size of the difference without its sign.
                  ' For example, 10 sold and 14 credited shows 4, while hsnqty falls by the full
                  ' 14.
                  If creditqty > 0 Then
                     If qty_2 - creditqty > 0 Then
                        dr.Item(3) = Val(qty_2 - creditqty)
                     Else
                        dr.Item(3) = Val(-(qty_2 - creditqty))
                     End If
                     hsnqty -= creditqty
                  End If
               ElseIf lcr Then
                  ' lcr keeps a credit note when its customer has a bstno. A customer without one
                  ' counts only if its state differs from the first Company row and the linked
                  ' sale's gross exceeds dwg. The return invoice number is matched to sale.invno
                  ' either whole or less a "SALE-" or "TOUT-" prefix.
                  dtqrynew2 = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditdetail.taxtype='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtcomp.Rows(0)("STATECODE").ToString, "'", "''") & "',sale.gross >" & dwg & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) ", asCon)
                  ' The lcr sums are read the same way as the lcrall sums, and only their quantity
                  ' is used here.
                  If Not IsDBNull(dtqrynew2.Rows(0)("ss").ToString) Then
                     creditqty += Val(dtqrynew2.Rows(0)("ss").ToString)
                  End If
                  If creditqty > 0 Then
                     If qty_2 - creditqty > 0 Then
                        dr.Item(3) = Val(qty_2 - creditqty)
                     Else
                        dr.Item(3) = Val(-(qty_2 - creditqty))
                     End If
                     hsnqty -= creditqty
                  End If
               End If

               ' Column 5 is always "No" and column 11 always "Add" for rows built here.
               dr.Item(5) = "No"
               dr.Item(11) = "Add"
               ' These counters and column pointers are reset for each written row before its line
               ' walk.
               ccnt = 0
               dcnt = 0
               colstart = 7
               ' tcsgst and hsntax are zeroed before the line walk of each written row.
               tcsgst = 0
               hsntax = 0

               ' Lines are fetched one by one because tax is recomputed per line from its tax plan
               ' rather than taken from stored amounts.
               If cntrecord = 3 Then
                  ' Each line brings its flat discounts, amount, stored discount, tax name,
                  ' quantities, rate, discount percentage, MRP and orgrate. The 2 suffixes let the
                  ' credit query below reuse the same names.
                  Str = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from saledetail where saledetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
                  Str1 = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from transferoutdetail where transferoutdetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
                  ' UNION ALL keeps every line from both sources, identical ones included, so no
                  ' line drops out of the walk.
                  Str = Str & " UNION ALL " & Str1
               ElseIf cntrecord = 1 Then
                  Str = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from saledetail where saledetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and invno in (select sale.invno from sale where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
               ElseIf cntrecord = 2 Then
                  Str = "select disfornet as disfornet2,discountrs as discountrs2,amount as amount2,discount as discount2,taxper,quantity as quantity2,freequantity as freequantity2,rate,discountper,mrp,orgrate from transferoutdetail where transferoutdetail.taxper='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and invno in (select transferout.invno from transferout where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
               End If
               ' An empty dtq_3 leaves nothing to walk, and the group then keeps zero tax and zero
               ' taxable value from its sale side.
               dtq_3 = pmsFillTable(Str, asCon)

               ' Credit columns are aliased to the sale names so the same variables can read them.
               ' disfornet and discountrs are fixed at 0 for credits.
               If lcrall Then
                  Str = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditdetail.taxtype='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
                  dtq_2 = pmsFillTable(Str, asCon)
               ElseIf lcr Then
                  Str = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditdetail.taxtype='" & Replace(dripper.Rows(cnt)("taxper").ToString, "'", "''") & "' and creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtcomp.Rows(0)("STATECODE").ToString, "'", "''") & "',sale.gross >" & dwg & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
                  ' The lcr credit lines pass the same customer and linked-sale test as the lcr
                  ' quantity sum above.
                  dtq_2 = pmsFillTable(Str, asCon)
               End If

               ' tcigst and tcsgst2 are zeroed before the line walk, and cnt2 is then set by the
               ' For statement.
               tcigst = 0
               tcsgst2 = 0
               cnt2 = 0
               cnt2 = 0
               ' Every line is walked through all components of its own tax name, and each
               ' component that matches a type 20 account adds its rounded tax to the group and
               ' the period totals.
               For cnt2 = 0 To dtq_3.Rows.Count - 1
                  gross = dtq_3.Rows(cnt2)("amount2")
                  ' discomp starts as the stored line discount and is replaced inside each
                  ' taxonrate branch. A component whose taxonrate is not 1, 2 or 3 uses whatever
                  ' discomp the previous step left.
                  discomp = dtq_3.Rows(cnt2)("discount2")
                  totincludeforaddnetamount = 0
                  ' acctp is the line's own tax name, which selects the components loaded just
                  ' below.
                  acctp = dtq_3.Rows(cnt2)("taxper")
                  qty_1 = dtq_3.Rows(cnt2)("quantity2")
                  qtyfree_1 = dtq_3.Rows(cnt2)("freequantity2")
                  dblrate = dtq_3.Rows(cnt2)("rate")
                  discount_1 = dtq_3.Rows(cnt2)("discountper")
                  mrp = dtq_3.Rows(cnt2)("mrp")
                  ' The two flat discounts are added together and applied on top of the percentage
                  ' discount for taxonrate 1.
                  dissper = dtq_3.Rows(cnt2)("disfornet2") + dtq_3.Rows(cnt2)("discountrs2")
                  ' Components are read in orderby order. The order matters because later
                  ' components can be computed on the tax or running totals of earlier ones, so
                  ' changing orderby changes the figures.
                  dtsubdetail2 = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(acctp)), "'", "''") & "' order by orderby", asCon)
                  ' The component query uses inner joins, so a component whose account has no
                  ' party row or no taxplanstructure row is left out of the walk and adds nothing.
                  dblorgrate = 0
                  If Not IsDBNull(dtq_3.Rows(cnt2)("orgrate")) Then
                     dblorgrate = Val(dtq_3.Rows(cnt2)("orgrate"))
                  End If
                  ' Sale and transfer lines take their rate from RG_GetSaleRate, given the
                  ' connection, orgrate, stored rate and components, while credit lines use
                  ' MR_GetSaleRate. The result replaces the stored rate for every taxonrate 1 base
                  ' of this line.
                  dblrate = RG_GetSaleRate(asCon, dblorgrate, dtq_3.Rows(cnt2)("rate"), dtsubdetail2)
                  ' These per-line values are zeroed so one line's tax never feeds the next.
                  ' totsubtractfrombase and subtracttax are not among them and keep their values
                  ' across lines and groups.
                  tcsgst = 0
                  rowTaxable = 0
                  igstpercent = 0
                  cgstpercent = 0
                  atup = 0
                  totaltaxamt = 0
                  totincludeforaddnetamount = 0
                  tamt = 0
                  dbltaxsum = 0
                  strT = 0
                  rowTaxable = 0
                  igstpercent = 0
                  cgstpercent = 0
                  atup = 0
                  totaltaxamt = 0
                  totincludeigstforaddnetamount = 0
                  totincludeforaddnetamount = 0
                  tamt = 0
                  dbltaxsum = 0
                  taxableamt = 0
                  strT = 0
                  ' Each tax plan component builds its own base. taxonrate 1 uses rate times
                  ' quantity less the discount, 2 uses MRP times quantity, and 3 takes the
                  ' component's tax back out of MRP. A nonzero taxonfree brings free quantity into
                  ' the base unless msgrows is set.
                  For strT = 0 To Val(dtsubdetail2.Rows.Count - 1)
                     sumoftp = 0
                     dbltaxsum += totaltaxamt
                     ' Each component's settings are read fresh, so two components of one tax name
                     ' can build their bases differently.
                     sraochk = dtsubdetail2.Rows(strT)("taxsur")
                     tchk = dtsubdetail2.Rows(strT)("afterbefore")
                     isgstonincl = dtsubdetail2.Rows(strT)("taxonrate")
                     isgstonfree = dtsubdetail2.Rows(strT)("taxonfree")
                     calon = dtsubdetail2.Rows(strT)("calculateon")
                     lessperamt = dtsubdetail2.Rows(strT)("lessperonamt")
                     If isgstonincl = 1 Then
                        If isgstonfree = 0 Then
                           ' Rate 50 for 4 units gives a base of 200, and everyamt keeps that
                           ' figure for the percentage discount.
                           tamt = dblrate * qty_1
                           everyamt = dblrate * qty_1
                        Else
                           If Not msgrows Then
                              tamt = dblrate * (qty_1 + qtyfree_1)
                              everyamt = dblrate * (qty_1 + qtyfree_1)
                           Else
                              tamt = dblrate * qty_1
                              everyamt = dblrate * qty_1
                           End If
                        End If
                        ' A positive fixedDis becomes the whole discount and the percentage path
                        ' is skipped.
                        If fixedDis > 0 Then
                           discomp = fixedDis
                        Else
                           ' The percentage discount is rounded to two decimals before use. A rate
                           ' of 33.3 for 10 units gives 333, so 5% gives 16.65, and flat discounts
                           ' of 3 bring it to 19.65. A positive fixedDis replaces the percentage
                           ' discount.
                           discomp = Format(everyamt * discount_1 / 100, "##########0.00")
                        End If
                        If dissper > 0 Then
                           discomp += dissper
                        End If
                     ElseIf isgstonincl = 2 Then
                        If isgstonfree = 0 Then
                           tamt = mrp * qty_1
                        Else
                           If msgrows Then
                              tamt = mrp * qty_1
                           Else
                              tamt = mrp * (qty_1 + qtyfree_1)
                           End If
                        End If
                        discomp = 0
                     ElseIf isgstonincl = 3 Then
                        If isgstonfree = 0 Then
                           ' A tax-inclusive MRP is reduced to its base, e.g. MRP 118 at 18% for 2
                           ' units gives 100 / 118 * 118 * 2 = 200.
                           tamt = 100 / (100 + Val(dtsubdetail2.Rows(strT)("percent"))) * mrp * qty_1
                        Else
                           If msgrows Then
                              tamt = 100 / (100 + Val(dtsubdetail2.Rows(strT)("percent"))) * mrp * qty_1
                           Else
                              tamt = 100 / (100 + Val(dtsubdetail2.Rows(strT)("percent"))) * mrp * (qty_1 + qtyfree_1)
                           End If
                        End If
                        discomp = 0
                     End If
                     ' calculateon 2 keeps earlier components' tax out of the base. Any other
                     ' value stacks it, e.g. a base of 1000 after an earlier component of 90
                     ' becomes 1090.
                     If calon = 2 Then
                        tamt = tamt
                     Else
                        tamt += totaltaxamt
                     End If
                     ' lessperonamt cuts the base by a percentage, e.g. a base of 1000 with 40
                     ' becomes 600.
                     If lessperamt <> 0 Then
                        tamt -= tamt * lessperamt / 100
                     End If
                     ' A nonzero addPerQty adds a fixed amount per unit, e.g. 0.5 on 10 units adds
                     ' 5.
                     If addPerQty <> 0 Then
                        tamt += addPerQty * qty_1
                     End If
                     ' A positive lessdisper cuts the discount, e.g. 50 with 10 becomes 45.
                     If lessdisper > 0 Then
                        discomp -= discomp * lessdisper / 100
                     End If
                     ' rowTax starts at 0, so a subtract component or one with a negative
                     ' percentage produces no tax.
                     rowTax = 0
                     ' rsumvalue and atup both start at the component base; taxsur 2 replaces atup
                     ' with a running total before tax is computed.
                     rsumvalue = tamt
                     atup = rsumvalue
                     ' A component with a negative percentage adds nothing to any column, not even
                     ' through TAXINQTY.
                     If Val(dtsubdetail2.Rows(strT)("percent")) >= 0 Then
                        ' A taxsur 2 component computes on running totals rather than on the line
                        ' base. It uses the first accumulated tax when calculateon is 2, and the
                        ' tax-inclusive running total otherwise.
                        If dtsubdetail2.Rows(strT)("taxsur") = 2 Then 'after
                           If calon = 2 Then
                              atup = totincludeigstforaddnetamount
                           Else
                              atup = totincludeforaddnetamount
                           End If
                        End If
                        ' When afterbefore is 1, tax is charged on the base net of discount: 1000
                        ' less 100 at 9% gives a tax of 81 on a taxable value of 900. Otherwise 9%
                        ' of the full 1000 gives 90 on 1000, and the discount is ignored.
                        If dtsubdetail2.Rows(strT)("afterbefore") = 1 Then
                           ' A subtract component lowers the running sum instead of producing
                           ' rowTax, so its percentage never reaches the tax columns.
                           If dtsubdetail2.Rows(strT)("taxsur") = 3 Then 'Subtract
                              ' A subtract component moves its share into totsubtractfrombase and
                              ' subtracttax and lowers rsumvalue. rowTax stays 0, and rowTaxable
                              ' keeps the value of the previous component of the line, which is
                              ' what the account match below adds.
                              totsubtractfrombase = totincludeforaddnetamount - totsubtractfrombase + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              subtracttax = subtracttax + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              rsumvalue = rsumvalue - (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                           Else
                              ' For a first component with no earlier subtraction, a base of 900
                              ' at 9% gives 0 - 0 + 81 = 81.
                              totincludeforaddnetamount = totincludeforaddnetamount - totsubtractfrombase + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              totaltaxamt = totaltaxamt + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              ' rowTax is this component's own share, while totaltaxamt keeps the
                              ' line's running sum that calculateon values other than 2 stack onto
                              ' the next base.
                              rowTax = (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              rsumvalue = rsumvalue + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              rowTaxable = atup - discomp
                           End If
                        Else
                           If dtsubdetail2.Rows(strT)("taxsur") = 3 Then 'Subtract
                              totsubtractfrombase = totincludeforaddnetamount - totsubtractfrombase + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              subtracttax = subtracttax + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              rsumvalue = rsumvalue - (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                           Else
                              ' Tax on the full base: 1000 at 9% gives rowTax 90 and rowTaxable
                              ' 1000 whatever the discount.
                              totincludeforaddnetamount = totincludeforaddnetamount - totsubtractfrombase + atup * dtsubdetail2.Rows(strT)("percent") / 100
                              totaltaxamt = totaltaxamt + atup * dtsubdetail2.Rows(strT)("percent") / 100
                              rowTax = atup * dtsubdetail2.Rows(strT)("percent") / 100
                              rsumvalue = rsumvalue + atup * dtsubdetail2.Rows(strT)("percent") / 100
                              rowTaxable = atup
                           End If
                        End If
                        ' The first nonzero accumulated tax is kept as the base for later taxsur 2
                        ' components with calculateon 2. For example, a first tax of 90 makes a
                        ' later 1% component 0.90 when afterbefore is not 1.
                        If totincludeigstforaddnetamount = 0 Then
                           totincludeigstforaddnetamount = totaltaxamt
                        End If
                        If dtsubdetail2.Rows(strT)("taxsur") = 1 Then
                           atup = rsumvalue
                        ElseIf dtsubdetail2.Rows(strT)("taxsur") = 3 Then
                           atup = rsumvalue
                        End If
                        inputq = 0
                        ' TAXINQTY replaces the percentage tax with a fixed amount per unit, e.g.
                        ' 10 units at 2.5 give 25. rowTaxable keeps the value computed from the
                        ' percentage path.
                        inputq = IIf(IsDBNull(dtsubdetail2.Rows(strT)("TAXINQTY")), 0, dtsubdetail2.Rows(strT)("TAXINQTY"))
                        ' inputq is an Integer, so the test sees TAXINQTY rounded: 0.4 becomes 0
                        ' and the per-unit amount is not applied, while 0.6 becomes 1 and is
                        ' applied. rowTax itself uses the unrounded column value.
                        If inputq > 0 Then
                           rowTax = 0
                           rowTax = qty_1 * dtsubdetail2.Rows(strT)("TAXINQTY")
                        End If
                        ' ACnt restarts at 1 for each component so it tracks dtIn positions from
                        ' the first account.
                        counter = 0
                        ACnt = 1
                        tg = 0
                        ' A component counts only when its account name equals the pname of a row
                        ' in dtIn. Components posted to an account that is not type 20, or not
                        ' used in the period, add nothing to the row. The slot ACnt is the
                        ' position in dtIn plus one.
                        For tg = 0 To dtIn.Rows.Count - 1
                           ' The match compares account names, so a component counts once for
                           ' every type 20 account in dtIn that carries the same pname.
                           If dtsubdetail2.Rows(strT)("tx") = dtIn.Rows(tg)("pname") Then
                              ' GSTTYPE 0 goes to SGST, 1 to IGST, 2 to CGST, and 3 and 4 to cess.
                              ' The non-empty test keeps a null GSTTYPE out of SGST, because Val
                              ' of an empty string is also 0.
                              If Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 0 And dtsubdetail2.Rows(strT)("GSTTYPE").ToString <> "" Then
                                 ' Format rounds each line's tax to two decimals before it is
                                 ' added, so two lines of 12.3456 add up to 24.70 rather than
                                 ' 24.69.
                                 sgst += Format(Val(rowTax), "########0.00")
                                 ' sgsttotal feeds column 9 of the summary row.
                                 sgsttotal += Format(Val(rowTax), "########0.00")
                              ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 1 Then
                                 igst += Format(Val(rowTax), "########0.00")
                                 ' igsttotal feeds column 7 of the summary row.
                                 igsttotal += Format(Val(rowTax), "########0.00")
                                 ' The row's rate is set only when an IGST or CGST component is
                                 ' met, and CGST doubles it, e.g. 9 becomes 18. A group with only
                                 ' SGST or cess components keeps a rate of 0.
                                 gstrate = Val(dripper.Rows(cnt)("rateoftax"))
                              ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 2 Then
                                 cgst += Format(Val(rowTax), "########0.00")
                                 ' cgsttotal feeds column 8 of the summary row.
                                 cgsttotal += Format(Val(rowTax), "########0.00")
                                 gstrate = Val(dripper.Rows(cnt)("rateoftax")) * 2
                              ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 4 Or Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 3 Then
                                 scess += Format(Val(rowTax), "########0.00")
                                 ' cesstotal feeds column 10 of the summary row, and GSTTYPE 3 and
                                 ' 4 both land here.
                                 cesstotal += Format(Val(rowTax), "########0.00")
                              End If
                              ' iq1 adds the same rounded tax to the account's slot whatever its
                              ' GSTTYPE.
                              iq1(ACnt) = Val(iq1(ACnt)) + Format(Val(rowTax), "########0.00")
                              ' Taxable value is added for IGST, CGST and any other type, but not
                              ' for SGST or cess. A line carrying CGST and SGST on 1000 therefore
                              ' adds 1000 once, not 2000.
                              If Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 0 And dtsubdetail2.Rows(strT)("GSTTYPE").ToString <> "" Then
                                 bag += 0
                              ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 2 Then
                                 ' For CGST the component's taxable value adds to bag, e.g. 900
                                 ' when afterbefore is 1 on a base of 1000 less a discount of 100.
                                 bag += Val(rowTaxable)
                              ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 4 Or Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 3 Then
                                 bag += 0
                              Else
                                 ' The Else covers IGST, a null GSTTYPE and any value other than
                                 ' 0, 2, 3 or 4.
                                 bag += Val(rowTaxable)
                              End If
                              repq1(ACnt) = Val(repq1(ACnt)) + Format(Val(rowTaxable), "########0.00")
                              ' ta1 and bd1 take the stored amount less the stored discount, not
                              ' the recomputed taxable value, so they can differ from repq1 and
                              ' rt1.
                              ta1(ACnt) = Val(ta1(ACnt)) + (dtq_3.Rows(cnt2)("amount2") - dtq_3.Rows(cnt2)("discount2"))
                              fq1(ACnt) = Val(fq1(ACnt)) + Format(Val(rowTax), "########0.00")
                              rt1(ACnt) = Val(rt1(ACnt)) + Format(Val(rowTaxable), "########0.00")
                              bd1(ACnt) = Val(bd1(ACnt)) + (dtq_3.Rows(cnt2)("amount2") - dtq_3.Rows(cnt2)("discount2"))
                           End If
                           ' ACnt rises for every dtIn row, matched or not, so it stays one ahead
                           ' of tg.
                           ACnt = ACnt + 1
                        Next
                     End If
                  Next
               Next

               ' cgroup starts at column 7 and sgroup at 1 for each written row.
               cgroup = colstart
               cntrow = 1
               sgroup = cntrow

               ' Credit lines go through the same component walk, but their tax and taxable value
               ' are subtracted from this group's figures, and the rate is left as the sale lines
               ' set it.
               If lcr Or lcrall Then
                  ' Credit lines are walked only under a credit option, and dtq_2 holds the lines
                  ' chosen by lcrall or lcr above.
                  tcigst = 0
                  tcsgst2 = 0
                  cnt2 = 0
                  cnt2 = 0
                  For cnt2 = 0 To dtq_2.Rows.Count - 1
                     ' Credit values come from the aliased names amount2, discount2, quantity2 and
                     ' quantityfree2 set in the credit query.
                     gross = dtq_2.Rows(cnt2)("amount2")
                     discomp = dtq_2.Rows(cnt2)("discount2")
                     totincludeforaddnetamount = 0
                     acctp = dtq_2.Rows(cnt2)("taxtype")
                     qty_1 = dtq_2.Rows(cnt2)("quantity2")
                     qtyfree_1 = dtq_2.Rows(cnt2)("quantityfree2")
                     ' rate1 is read first but replaced straight after by MR_GetSaleRate and, for
                     ' some statuses, by the scheme share or the rate difference.
                     dblrate = dtq_2.Rows(cnt2)("rate1")
                     discount_1 = dtq_2.Rows(cnt2)("discountper")
                     mrp = dtq_2.Rows(cnt2)("mrp")
                     ' Both flat discounts are aliased to 0 for credits, so dissper is 0 and never
                     ' adds to the discount.
                     dissper = dtq_2.Rows(cnt2)("disfornet2") + dtq_2.Rows(cnt2)("discountrs2")
                     dtsubdetail2 = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(acctp)), "'", "''") & "' order by orderby", asCon)
                     dblorgrate = 0
                     If Not IsDBNull(dtq_2.Rows(cnt2)("orgrate")) Then
                        dblorgrate = Val(dtq_2.Rows(cnt2)("orgrate"))
                     End If
                     ' MR_GetSaleRate receives orgrate, the rate column and the components,
                     ' without the connection the sale path passes.
                     dblrate = MR_GetSaleRate(dblorgrate, dtq_2.Rows(cnt2)("rate"), dtsubdetail2)
                     ' For status F, B or E, the credit rate is the paid share of rate1 under the
                     ' scheme. Scheme "10+2" with rate1 12 and 24 units gives 10 * 12 / 12 * 24 =
                     ' 240, so the rate is 10. A blank scheme keeps rate1 times quantity. Both
                     ' cases replace the rate from MR_GetSaleRate.
                     If dtq_2.Rows(cnt2)("status") = "F" Or dtq_2.Rows(cnt2)("status") = "B" Or dtq_2.Rows(cnt2)("status") = "E" Then
                        scheme = dtq_2.Rows(cnt2)("scheme")
                        ' A blank scheme or one with no plus sign uses the full rate1 for every
                        ' unit, so after the division below the rate is rate1 again: 12 times 24
                        ' over 24 gives 12.
                        If scheme = "" Or InStr(scheme, "+") = 0 Then
                           dblschemeamt = dtq_2.Rows(cnt2)("rate1") * dtq_2.Rows(cnt2)("quantity2")
                        Else
                           ' The scheme text is read as the paid quantity, then "+", then the free
                           ' quantity, and each part is taken with Val.
                           plusPos = InStr(scheme, "+")
                           ' For "10+2" the plus sits at position 3, so the paid part is Val("10")
                           ' = 10 and the free part Val("2") = 2, giving a total of 12.
                           schemeLen = Len(LTrim(RTrim(scheme)))
                           schemeQty = Val(Mid(scheme, 1, plusPos - 1))
                           schemeFree = Val(Mid(scheme, plusPos + 1, schemeLen))
                           schemeTotal = schemeQty + schemeFree
                           dblschemeamt = 0
                           ' A scheme whose two parts add to zero leaves the credit amount, and so
                           ' the rate, at 0.
                           If schemeTotal > 0 Then
                              dblschemeamt = schemeQty * dtq_2.Rows(cnt2)("rate1") / schemeTotal * dtq_2.Rows(cnt2)("quantity2")
                           End If
                        End If
                        ' The amount is spread back over the credited quantity to give a per-unit
                        ' rate.
                        dblrate = dblschemeamt / dtq_2.Rows(cnt2)("quantity2")
                     ElseIf dtq_2.Rows(cnt2)("status") = "P" Then
                        ' For status P the rate is the difference of the two rates, e.g. 110 less
                        ' 100 gives 10.
                        dblrate = dtq_2.Rows(cnt2)("rate2") - dtq_2.Rows(cnt2)("rate1")
                     End If
                     ' The same per-line resets as for sale lines, so one credit line's tax never
                     ' feeds the next.
                     tcsgst = 0
                     rowTaxable = 0
                     igstpercent = 0
                     cgstpercent = 0
                     atup = 0
                     totaltaxamt = 0
                     totincludeforaddnetamount = 0
                     tamt = 0
                     dbltaxsum = 0
                     strT = 0
                     rowTaxable = 0
                     igstpercent = 0
                     cgstpercent = 0
                     atup = 0
                     totaltaxamt = 0
                     totincludeigstforaddnetamount = 0
                     totincludeforaddnetamount = 0
                     tamt = 0
                     dbltaxsum = 0
                     taxableamt = 0
                     strT = 0
                     ' The component walk repeats the sale-line walk step for step. Only the
                     ' account-matching step differs, where amounts are subtracted instead of
                     ' added.
                     For strT = 0 To Val(dtsubdetail2.Rows.Count - 1)
                        sumoftp = 0
                        dbltaxsum += totaltaxamt
                        sraochk = dtsubdetail2.Rows(strT)("taxsur")
                        tchk = dtsubdetail2.Rows(strT)("afterbefore")
                        isgstonincl = dtsubdetail2.Rows(strT)("taxonrate")
                        isgstonfree = dtsubdetail2.Rows(strT)("taxonfree")
                        calon = dtsubdetail2.Rows(strT)("calculateon")
                        lessperamt = dtsubdetail2.Rows(strT)("lessperonamt")
                        If isgstonincl = 1 Then
                           If isgstonfree = 0 Then
                              tamt = dblrate * qty_1
                              everyamt = dblrate * qty_1
                           Else
                              If Not msgrows Then
                                 tamt = dblrate * (qty_1 + qtyfree_1)
                                 everyamt = dblrate * (qty_1 + qtyfree_1)
                              Else
                                 tamt = dblrate * qty_1
                                 everyamt = dblrate * qty_1
                              End If
                           End If
                           If fixedDis > 0 Then
                              discomp = fixedDis
                           Else
                              discomp = Format(everyamt * discount_1 / 100, "##########0.00")
                           End If
                           If dissper > 0 Then
                              discomp += dissper
                           End If
                        ElseIf isgstonincl = 2 Then
                           If isgstonfree = 0 Then
                              tamt = mrp * qty_1
                           Else
                              If msgrows Then
                                 tamt = mrp * qty_1
                              Else
                                 tamt = mrp * (qty_1 + qtyfree_1)
                              End If
                           End If
                           discomp = 0
                        ElseIf isgstonincl = 3 Then
                           If isgstonfree = 0 Then
                              tamt = 100 / (100 + Val(dtsubdetail2.Rows(strT)("percent"))) * mrp * qty_1
                           Else
                              If msgrows Then
                                 tamt = 100 / (100 + Val(dtsubdetail2.Rows(strT)("percent"))) * mrp * qty_1
                              Else
                                 tamt = 100 / (100 + Val(dtsubdetail2.Rows(strT)("percent"))) * mrp * (qty_1 + qtyfree_1)
                              End If
                           End If
                           discomp = 0
                        End If
                        If calon = 2 Then
                           tamt = tamt
                        Else
                           tamt += totaltaxamt
                        End If
                        If lessperamt <> 0 Then
                           tamt -= tamt * lessperamt / 100
                        End If
                        If addPerQty <> 0 Then
                           tamt += addPerQty * qty_1
                        End If
                        If lessdisper > 0 Then
                           discomp -= discomp * lessdisper / 100
                        End If
                        rowTax = 0
                        rsumvalue = tamt
                        atup = rsumvalue
                        If Val(dtsubdetail2.Rows(strT)("percent")) >= 0 Then
                           If dtsubdetail2.Rows(strT)("taxsur") = 2 Then 'after
                              If calon = 2 Then
                                 atup = totincludeigstforaddnetamount
                              Else
                                 atup = totincludeforaddnetamount
                              End If
                           End If
                           If dtsubdetail2.Rows(strT)("afterbefore") = 1 Then
                              If dtsubdetail2.Rows(strT)("taxsur") = 3 Then 'Subtract
                                 totsubtractfrombase = totincludeforaddnetamount - totsubtractfrombase + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                 subtracttax = subtracttax + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                 rsumvalue = rsumvalue - (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              Else
                                 totincludeforaddnetamount = totincludeforaddnetamount - totsubtractfrombase + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                 totaltaxamt = totaltaxamt + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                 rowTax = (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                 rsumvalue = rsumvalue + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                 rowTaxable = atup - discomp
                              End If
                           Else
                              If dtsubdetail2.Rows(strT)("taxsur") = 3 Then 'Subtract
                                 totsubtractfrombase = totincludeforaddnetamount - totsubtractfrombase + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                 subtracttax = subtracttax + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                 rsumvalue = rsumvalue - (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                              Else
                                 totincludeforaddnetamount = totincludeforaddnetamount - totsubtractfrombase + atup * dtsubdetail2.Rows(strT)("percent") / 100
                                 totaltaxamt = totaltaxamt + atup * dtsubdetail2.Rows(strT)("percent") / 100
                                 rowTax = atup * dtsubdetail2.Rows(strT)("percent") / 100
                                 rsumvalue = rsumvalue + atup * dtsubdetail2.Rows(strT)("percent") / 100
                                 rowTaxable = atup
                              End If
                           End If
                           If totincludeigstforaddnetamount = 0 Then
                              totincludeigstforaddnetamount = totaltaxamt
                           End If
                           If dtsubdetail2.Rows(strT)("taxsur") = 1 Then
                              atup = rsumvalue
                           ElseIf dtsubdetail2.Rows(strT)("taxsur") = 3 Then
                              atup = rsumvalue
                           End If
                           inputq = 0
                           inputq = IIf(IsDBNull(dtsubdetail2.Rows(strT)("TAXINQTY")), 0, dtsubdetail2.Rows(strT)("TAXINQTY"))
                           If inputq > 0 Then
                              rowTax = 0
                              rowTax = qty_1 * dtsubdetail2.Rows(strT)("TAXINQTY")
                           End If
                           counter = 0
                           ACnt = 1
                           tg = 0
                           For tg = 0 To dtIn.Rows.Count - 1
                              If dtsubdetail2.Rows(strT)("tx") = dtIn.Rows(tg)("pname") Then
                                 If Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 0 And dtsubdetail2.Rows(strT)("GSTTYPE").ToString <> "" Then
                                    ' Credit tax lowers the group's column and the period total by
                                    ' the same rounded amount.
                                    sgst -= Format(Val(rowTax), "########0.00")
                                    sgsttotal -= Format(Val(rowTax), "########0.00")
                                 ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 1 Then
                                    ' No rate is set on this path, so column 6 keeps the rate the
                                    ' sale lines gave.
                                    igst -= Format(Val(rowTax), "########0.00")
                                    igsttotal -= Format(Val(rowTax), "########0.00")
                                 ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 2 Then
                                    cgst -= Format(Val(rowTax), "########0.00")
                                    cgsttotal -= Format(Val(rowTax), "########0.00")
                                 ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 4 Or Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 3 Then
                                    scess -= Format(Val(rowTax), "########0.00")
                                    cesstotal -= Format(Val(rowTax), "########0.00")
                                 End If
                                 ' Unlike the tax columns, the iq1 slot takes the credit tax with
                                 ' a plus sign.
                                 iq1(ACnt) = Val(iq1(ACnt)) + Format(Val(rowTax), "########0.00")
                                 If Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 0 And dtsubdetail2.Rows(strT)("GSTTYPE").ToString <> "" Then
                                    bag -= 0
                                 ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 2 Then
                                    ' CGST and the Else types lower bag by the credit's taxable
                                    ' value: a sale group taxable at 1000 with a credit of 200
                                    ' shows 800.
                                    bag -= Val(rowTaxable)
                                 ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 4 Or Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 3 Then
                                    bag -= 0
                                 Else
                                    bag -= Val(rowTaxable)
                                 End If
                              End If
                              ACnt = ACnt + 1
                           Next
                        End If
                     Next
                  Next
               End If

               ' Columns 7 to 10 hold the group's net tax after any credit subtraction, each
               ' formatted to two decimals.
               dr.Item(6) = Format(Val(gstrate), "########0.00")
               ' Each value goes through Val and Format, so the row holds text with two decimals,
               ' e.g. 81 becomes "81.00".
               dr.Item(8) = Format(Val(cgst), "########0.00")
               dr.Item(9) = Format(Val(sgst), "########0.00")
               dr.Item(10) = Format(Val(scess), "########0.00")
               dr.Item(7) = Format(Val(igst), "########0.00")
               ' bag here is the net of sale and credit taxable value across every line walked for
               ' the group.
               dr.Item(4) = Format(Val(bag), "########0.00")
               ' totTaxable and the per-type tax totals run across all groups and go into the
               ' summary row after the loop.
               totTaxable += Val(bag)
               ' gtttl adds taxable value and all four taxes, e.g. 800 plus CGST 72 and SGST 72
               ' gives 944.
               gtttl += Val(bag) + Val(cgst) + Val(sgst) + Val(igst) + Val(scess)
               ttl += bag
               ntl += ssg
               ' bag holds one group's taxable value and is cleared only here, after its row has
               ' been added.
               bag = 0
               ssg = 0
               ' The row is added only after every column is set, and rows follow the sorted group
               ' order.
               dtMain.Rows.Add(dr)
               rowcnt = rowcnt + 1

            Else
               ' A group with no sale or transfer quantity can still get a row from credit notes
               ' alone when lcr or lcrall is set.
               If lcr Or lcrall Then
                  ' Here lcrall again takes precedence over lcr.
                  If lcrall Then
                     ' Unlike the credit sums for a sale group, this query has no tax name filter,
                     ' so credits for the pack under every tax name count toward the quantity
                     ' test.
                     dtforgst2 = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select credit.creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) ", asCon)
                  ElseIf lcr Then
                     ' The lcr variant keeps the customer and linked-sale test but likewise has no
                     ' tax name filter.
                     dtforgst2 = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtcomp.Rows(0)("STATECODE").ToString, "'", "''") & "',sale.gross >" & dwg & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) ", asCon)
                  End If
                  If Not IsDBNull(dtforgst2.Rows(0)("ss").ToString) Then
                     ' These add onto the quantity sums from this pass, which were zero or less
                     ' for this branch to be reached.
                     qty_2 += Val(dtforgst2.Rows(0)("ss").ToString)
                  End If
                  If Not IsDBNull(dtforgst2.Rows(0)("ssfree").ToString) Then
                     qtyfree_2 += Val(dtforgst2.Rows(0)("ssfree").ToString)
                  End If
                  If Not IsDBNull(dtforgst2.Rows(0)("ssrepl").ToString) Then
                     replace_2 += Val(dtforgst2.Rows(0)("ssrepl").ToString)
                  End If
                  If Not IsDBNull(dtforgst2.Rows(0)("SSS").ToString) Then
                     amount_2 += Val(dtforgst2.Rows(0)("SSS").ToString)
                  End If
                  If Not IsDBNull(dtforgst2.Rows(0)("sssdis").ToString) Then
                     discount_2 += Val(dtforgst2.Rows(0)("sssdis").ToString)
                  End If
                  If Not IsDBNull(dtforgst2.Rows(0)("esssfree").ToString) Then
                     rate_2 += Val(dtforgst2.Rows(0)("esssfree").ToString)
                  End If

                  ' The row is written only when the credit notes carry quantity.
                  If qty_2 > 0 Or qtyfree_2 > 0 Or replace_2 > 0 Then

                     ' A credit-only row uses the same column layout as a sale row, but column 1
                     ' is not set on this path.
                     dr = dtMain.NewRow
                     dr.Item(0) = If(dripper.Rows(cnt)("ProdPack").ToString = "Blank", "", dripper.Rows(cnt)("ProdPack"))
                     ' The unit lookup spans every credit line of the pack in the period, not only
                     ' those of this tax name.
                     Str = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and creditdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
                     dt2q = pmsFillTable(Str, asCon)
                     Str = "SELECT  sum(creditdetail.amount) AS gross from (credit left join creditdetail on credit.creditno=creditdetail.creditno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                     dt2so = pmsFillTable(Str, asCon)
                     ' Column 2 takes the unit from the credit lookup, passed through findstr.
                     dr.Item(2) = findstr(dt2q.Rows(0)("unitname").ToString)

                     If qty_2 > 0 Then
                        If Int(qty_2) - qty_2 <> 0 Then
                           qty_2 = Val(qty_2)
                        End If
                        ' On this path the quantity is formatted with one decimal.
                        dr.Item(3) = Format(qty_2, "########0.0")
                        ' Credit-only quantity adds to hsnqty, unlike the sale path where credit
                        ' quantity is taken off.
                        hsnqty += qty_2
                     Else
                        dr.Item(3) = 0
                     End If

                     ccnt = 0
                     dcnt = 0
                     colstart = 7
                     tcsgst = 0
                     hsntax = 0

                     ' The same lcrall and lcr choice applies as for sale groups, with lcr using
                     ' the registered or threshold filter.
                     If lcrall Then
                        ' These credit lines are selected without a tax name filter, and their
                        ' columns keep their plain names without the 2 suffix, which the walk
                        ' below reads.
                        Str = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
                        dtq_2 = pmsFillTable(Str, asCon)
                     ElseIf lcr Then
                        ' The lcr variant applies the same registered or threshold test, again
                        ' with no tax name filter.
                        Str = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Replace(dtcomp.Rows(0)("STATECODE").ToString, "'", "''") & "',sale.gross >" & dwg & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prodname & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strPt & " " & strPr & " " & strPP & "  or product.gstProdCategory is null )) "
                        dtq_2 = pmsFillTable(Str, asCon)
                     End If

                     cgroup = colstart
                     cntrow = 1
                     sgroup = cntrow

                     ' This test always holds here, because the branch is entered only under a
                     ' credit option.
                     If lcr Or lcrall Then
                        tcigst = 0
                        tcsgst2 = 0
                        cnt2 = 0
                        cnt2 = 0
                        ' This walk is the same as for sale lines, with every tax and taxable
                        ' amount subtracted. Rows built here therefore carry negative tax and
                        ' taxable figures, and only here does a credit note set the rate.
                        For cnt2 = 0 To dtq_2.Rows.Count - 1
                           ' Credit lines on this path are read by their plain column names.
                           gross = dtq_2.Rows(cnt2)("amount")
                           discomp = dtq_2.Rows(cnt2)("discount")
                           totincludeforaddnetamount = 0
                           acctp = dtq_2.Rows(cnt2)("taxtype")
                           qty_1 = dtq_2.Rows(cnt2)("quantity")
                           qtyfree_1 = dtq_2.Rows(cnt2)("quantityfree")
                           dblrate = dtq_2.Rows(cnt2)("rate1")
                           discount_1 = dtq_2.Rows(cnt2)("discountper")
                           mrp = dtq_2.Rows(cnt2)("mrp")
                           ' Both flat discounts are aliased to 0, so dissper is 0.
                           dissper = dtq_2.Rows(cnt2)("disfornet") + dtq_2.Rows(cnt2)("discountrs")
                           dtsubdetail2 = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(acctp)), "'", "''") & "' order by orderby", asCon)
                           dblorgrate = 0
                           If Not IsDBNull(dtq_2.Rows(cnt2)("orgrate")) Then
                              dblorgrate = Val(dtq_2.Rows(cnt2)("orgrate"))
                           End If
                           ' The rate follows the same MR_GetSaleRate, scheme and status P rules
                           ' as credit lines in a sale group.
                           dblrate = MR_GetSaleRate(dblorgrate, dtq_2.Rows(cnt2)("rate"), dtsubdetail2)
                           If dtq_2.Rows(cnt2)("status") = "F" Or dtq_2.Rows(cnt2)("status") = "B" Or dtq_2.Rows(cnt2)("status") = "E" Then
                              scheme = dtq_2.Rows(cnt2)("scheme")
                              If scheme = "" Or InStr(scheme, "+") = 0 Then
                                 dblschemeamt = dtq_2.Rows(cnt2)("rate1") * dtq_2.Rows(cnt2)("quantity")
                              Else
                                 plusPos = InStr(scheme, "+")
                                 schemeLen = Len(LTrim(RTrim(scheme)))
                                 schemeQty = Val(Mid(scheme, 1, plusPos - 1))
                                 schemeFree = Val(Mid(scheme, plusPos + 1, schemeLen))
                                 schemeTotal = schemeQty + schemeFree
                                 dblschemeamt = 0
                                 If schemeTotal > 0 Then
                                    dblschemeamt = schemeQty * dtq_2.Rows(cnt2)("rate1") / schemeTotal * dtq_2.Rows(cnt2)("quantity")
                                 End If
                              End If
                              dblrate = dblschemeamt / dtq_2.Rows(cnt2)("quantity")
                           ElseIf dtq_2.Rows(cnt2)("status") = "P" Then
                              dblrate = dtq_2.Rows(cnt2)("rate2") - dtq_2.Rows(cnt2)("rate1")
                           End If
                           tcsgst = 0
                           rowTaxable = 0
                           igstpercent = 0
                           cgstpercent = 0
                           atup = 0
                           totaltaxamt = 0
                           totincludeforaddnetamount = 0
                           tamt = 0
                           dbltaxsum = 0
                           strT = 0
                           rowTaxable = 0
                           igstpercent = 0
                           cgstpercent = 0
                           atup = 0
                           totaltaxamt = 0
                           totincludeigstforaddnetamount = 0
                           totincludeforaddnetamount = 0
                           tamt = 0
                           dbltaxsum = 0
                           taxableamt = 0
                           strT = 0
                           ' The same component walk as for sale lines, with all tax and taxable
                           ' figures subtracted at the account match.
                           For strT = 0 To Val(dtsubdetail2.Rows.Count - 1)
                              sumoftp = 0
                              dbltaxsum += totaltaxamt
                              sraochk = dtsubdetail2.Rows(strT)("taxsur")
                              tchk = dtsubdetail2.Rows(strT)("afterbefore")
                              isgstonincl = dtsubdetail2.Rows(strT)("taxonrate")
                              isgstonfree = dtsubdetail2.Rows(strT)("taxonfree")
                              calon = dtsubdetail2.Rows(strT)("calculateon")
                              lessperamt = dtsubdetail2.Rows(strT)("lessperonamt")
                              If isgstonincl = 1 Then
                                 If isgstonfree = 0 Then
                                    tamt = dblrate * qty_1
                                    everyamt = dblrate * qty_1
                                 Else
                                    If Not msgrows Then
                                       tamt = dblrate * (qty_1 + qtyfree_1)
                                       everyamt = dblrate * (qty_1 + qtyfree_1)
                                    Else
                                       tamt = dblrate * qty_1
                                       everyamt = dblrate * qty_1
                                    End If
                                 End If
                                 If fixedDis > 0 Then
                                    discomp = fixedDis
                                 Else
                                    discomp = Format(everyamt * discount_1 / 100, "##########0.00")
                                 End If
                                 If dissper > 0 Then
                                    discomp += dissper
                                 End If
                              ElseIf isgstonincl = 2 Then
                                 If isgstonfree = 0 Then
                                    tamt = mrp * qty_1
                                 Else
                                    If msgrows Then
                                       tamt = mrp * qty_1
                                    Else
                                       tamt = mrp * (qty_1 + qtyfree_1)
                                    End If
                                 End If
                                 discomp = 0
                              ElseIf isgstonincl = 3 Then
                                 If isgstonfree = 0 Then
                                    tamt = 100 / (100 + Val(dtsubdetail2.Rows(strT)("percent"))) * mrp * qty_1
                                 Else
                                    If msgrows Then
                                       tamt = 100 / (100 + Val(dtsubdetail2.Rows(strT)("percent"))) * mrp * qty_1
                                    Else
                                       tamt = 100 / (100 + Val(dtsubdetail2.Rows(strT)("percent"))) * mrp * (qty_1 + qtyfree_1)
                                    End If
                                 End If
                                 discomp = 0
                              End If
                              If calon = 2 Then
                                 tamt = tamt
                              Else
                                 tamt += totaltaxamt
                              End If
                              If lessperamt <> 0 Then
                                 tamt -= tamt * lessperamt / 100
                              End If
                              If addPerQty <> 0 Then
                                 tamt += addPerQty * qty_1
                              End If
                              If lessdisper > 0 Then
                                 discomp -= discomp * lessdisper / 100
                              End If
                              rowTax = 0
                              rsumvalue = tamt
                              atup = rsumvalue
                              If Val(dtsubdetail2.Rows(strT)("percent")) >= 0 Then
                                 If dtsubdetail2.Rows(strT)("taxsur") = 2 Then 'after
                                    If calon = 2 Then
                                       atup = totincludeigstforaddnetamount
                                    Else
                                       atup = totincludeforaddnetamount
                                    End If
                                 End If
                                 If dtsubdetail2.Rows(strT)("afterbefore") = 1 Then
                                    If dtsubdetail2.Rows(strT)("taxsur") = 3 Then 'Subtract
                                       totsubtractfrombase = totincludeforaddnetamount - totsubtractfrombase + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                       subtracttax = subtracttax + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                       rsumvalue = rsumvalue - (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                    Else
                                       totincludeforaddnetamount = totincludeforaddnetamount - totsubtractfrombase + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                       totaltaxamt = totaltaxamt + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                       rowTax = (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                       rsumvalue = rsumvalue + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                       rowTaxable = atup - discomp
                                    End If
                                 Else
                                    If dtsubdetail2.Rows(strT)("taxsur") = 3 Then 'Subtract
                                       totsubtractfrombase = totincludeforaddnetamount - totsubtractfrombase + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                       subtracttax = subtracttax + (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                       rsumvalue = rsumvalue - (atup - discomp) * dtsubdetail2.Rows(strT)("percent") / 100
                                    Else
                                       totincludeforaddnetamount = totincludeforaddnetamount - totsubtractfrombase + atup * dtsubdetail2.Rows(strT)("percent") / 100
                                       totaltaxamt = totaltaxamt + atup * dtsubdetail2.Rows(strT)("percent") / 100
                                       rowTax = atup * dtsubdetail2.Rows(strT)("percent") / 100
                                       rsumvalue = rsumvalue + atup * dtsubdetail2.Rows(strT)("percent") / 100
                                       rowTaxable = atup
                                    End If
                                 End If
                                 If totincludeigstforaddnetamount = 0 Then
                                    totincludeigstforaddnetamount = totaltaxamt
                                 End If
                                 If dtsubdetail2.Rows(strT)("taxsur") = 1 Then
                                    atup = rsumvalue
                                 ElseIf dtsubdetail2.Rows(strT)("taxsur") = 3 Then
                                    atup = rsumvalue
                                 End If
                                 inputq = 0
                                 inputq = IIf(IsDBNull(dtsubdetail2.Rows(strT)("TAXINQTY")), 0, dtsubdetail2.Rows(strT)("TAXINQTY"))
                                 If inputq > 0 Then
                                    rowTax = 0
                                    rowTax = qty_1 * dtsubdetail2.Rows(strT)("TAXINQTY")
                                 End If
                                 counter = 0
                                 ACnt = 1
                                 tg = 0
                                 For tg = 0 To dtIn.Rows.Count - 1
                                    If dtsubdetail2.Rows(strT)("tx") = dtIn.Rows(tg)("pname") Then
                                       If Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 0 And dtsubdetail2.Rows(strT)("GSTTYPE").ToString <> "" Then
                                          ' Each matched component lowers the group column and the
                                          ' period total by its rounded tax.
                                          sgst -= Format(Val(rowTax), "########0.00")
                                          sgsttotal -= Format(Val(rowTax), "########0.00")
                                       ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 1 Then
                                          igst -= Format(Val(rowTax), "########0.00")
                                          igsttotal -= Format(Val(rowTax), "########0.00")
                                          ' On this path a credit's IGST component sets the rate
                                          ' from the group's rateoftax, and CGST doubles it as on
                                          ' the sale path.
                                          gstrate = Val(dripper.Rows(cnt)("rateoftax"))
                                       ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 2 Then
                                          cgst -= Format(Val(rowTax), "########0.00")
                                          cgsttotal -= Format(Val(rowTax), "########0.00")
                                          gstrate = Val(dripper.Rows(cnt)("rateoftax")) * 2
                                       ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 4 Or Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 3 Then
                                          scess -= Format(Val(rowTax), "########0.00")
                                          cesstotal -= Format(Val(rowTax), "########0.00")
                                       End If
                                       iq1(ACnt) = Val(iq1(ACnt)) + Format(Val(rowTax), "########0.00")
                                       If Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 0 And dtsubdetail2.Rows(strT)("GSTTYPE").ToString <> "" Then
                                          bag -= 0
                                       ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 2 Then
                                          ' bag falls by the taxable value, so a credit of 200
                                          ' leaves -200 in column 4.
                                          bag -= Val(rowTaxable)
                                       ElseIf Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 4 Or Val(dtsubdetail2.Rows(strT)("GSTTYPE").ToString) = 3 Then
                                          bag -= 0
                                       Else
                                          bag -= Val(rowTaxable)
                                       End If
                                    End If
                                    ACnt = ACnt + 1
                                 Next
                              End If
                           Next
                        Next
                     End If

                     ' Columns are written in the same way as for sale rows, and columns 5 and 11
                     ' are not set on this path.
                     dr.Item(6) = Format(Val(gstrate), "########0.00")
                     dr.Item(8) = Format(Val(cgst), "########0.00")
                     dr.Item(9) = Format(Val(sgst), "########0.00")
                     dr.Item(10) = Format(Val(scess), "########0.00")
                     dr.Item(7) = Format(Val(igst), "########0.00")
                     dr.Item(4) = Format(Val(bag), "########0.00")
                     ' Credit-only figures lower totTaxable and gtttl when positive credit tax and
                     ' taxable value have been subtracted.
                     totTaxable += Val(bag)
                     gtttl += Val(bag) + Val(cgst) + Val(sgst) + Val(igst) + Val(scess)
                     ttl += bag
                     ntl += ssg
                     bag = 0
                     ssg = 0
                     ' The credit-only row is added once all of its columns are set.
                     dtMain.Rows.Add(dr)
                     rowcnt = rowcnt + 1
                  End If
               End If
            End If
         Next

         rowcount1 = 0
         ' Distinct values of the "Summary For HSN(12)" column are counted over every row in
         ' dtMain, including rows present before this call.
         dthsn = dtMain.DefaultView.ToTable(True, "Summary For HSN(12)")
         ' ToTable with distinct set returns one row per different value in that column; 10
         ' different values give 10, and column 0 of the summary row then gets 7.
         rowcount1 = dthsn.Rows.Count

         ' Row 1 is the summary row. Column 0 gets the distinct count less 3, and columns 4 and 7
         ' to 10 get the period totals with two decimals.
         dtMain.Rows(1).Item(0) = rowcount1 - 3
         ' totTaxable is written with two decimals, e.g. 12345.6 becomes "12345.60".
         dtMain.Rows(1).Item(4) = Format(totTaxable, "#######0.00")
         ' The IGST, CGST, SGST and cess totals already include every credit subtraction made in
         ' the group loop.
         dtMain.Rows(1).Item(7) = Format(igsttotal, "#######0.00")
         dtMain.Rows(1).Item(8) = Format(cgsttotal, "#######0.00")
         dtMain.Rows(1).Item(9) = Format(sgsttotal, "#######0.00")
         dtMain.Rows(1).Item(10) = Format(cesstotal, "#######0.00")

      End If

   End Sub

End Module
