' Builds an HSN-style summary of inward supplies into dtMain, with one row per product group
' (ProdPack) and tax name. Each row holds the unit, quantity, taxable value, rate and the central,
' state, integrated and cess amounts. A selection form first picks purchases, transfers in or
' both. The tax accounts and product/tax pairs of the period are then staged in the temp1 and temp
' tables, and those tables decide which groups are reported. For each group every detail line is
' taxed component by component from the taxplan rows of its tax name, and when lcr or lcrall is
' set the matching note lines are taxed the same way and subtracted. Run-wide totals gathered on
' the way are written into row 1 of dtMain, which must already exist.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain with one row per product group and tax name for purchases, transfers in or
    ''' both, as chosen on the selection form. lcr nets filtered notes and lcrall nets all notes of
    ''' the period. Totals are then written into row 1.
    ''' </summary>
    Private Sub MR_PrepairDataTableForGSTR9_BackupAfterChange(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDbConnection, exemptrate As Boolean, nilrate As Boolean, nongstrate As Boolean, oninvdt As Boolean, Optional useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional lcrall As Boolean = False)
        ' With On Error Resume Next in force, a failing query or a missing row does not stop the
        ' run. The failing statement is skipped and its variables keep their previous values, so
        ' counts and totals below may rest on stale data without any message.
        On Error Resume Next
        Dim dtunreg As New DataTable
        Dim dtpurqty As New DataTable
        Dim drw As DataRow
        Dim tottaxon, expamt, it_purchase_rate1, it_org_rate1, mk_rate As Double
        Dim it_tp, ssno9, i As Integer
        Dim iql, iql2, Tit, wd, tp As String
        Dim dtTXPL, dtPTYPE, party, dtCOM As New DataTable
        dtTXPL = pmsFillTable("Select * from taxplan", asCon)
        ' expamt is the unregistered-party invoice threshold used by the lcr note filters. It
        ' falls back to 250000 when the parameter row is missing or not positive.
        iql = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        ' FieldName1 is compared after ucase, so the parameter name may be stored in any letter
        ' case. Only the first returned row is looked at, so a duplicated parameter name takes its
        ' value from whichever row Jet returns first.
        dtunreg = pmsFillTable(iql, asCon)
        If dtunreg.Rows.Count > 0 Then
            ' Val is used for the test, so a blank or non-numeric FieldValue1 counts as not
            ' positive and the 250000 fallback applies. Example: a stored 0 fails the test and
            ' expamt becomes 250000. A stored 300000 passes, and expamt then takes the item itself
            ' rather than its Val result.
            If Val(dtunreg.Rows(0).Item("ugross")) > 0 Then
                expamt = dtunreg.Rows(0).Item("ugross")
                dtunreg.Dispose()
            Else
                expamt = 250000
            End If
        Else
            expamt = 250000
        End If
        dtPTYPE = pmsFillTable("select * from taxplanstructure", asCon)
        party = pmsFillTable("select * from Party", asCon)
        ' Only the STATECODE of the first Company row is read later. It is spliced in quotes into
        ' the lcr filters for credit and debit notes, so those filters expect at least one Company
        ' row with a state code to compare parties against.
        dtCOM = pmsFillTable("select * from Company", asCon)
        Dim scheme1, mk_plus, mk_len, mk_first, mk_second, mk_total As Object
        Dim nofree As Boolean
        Dim grandtotaltax, totaltaxval, totasst, totadj, txblamt1, tx_pc, itc_taxable, totalty_addl_cess, it_sur3, it_perform3, it_lessperamt3, it_calculateon3, it_onratefree_free3, it_onratefree3, tottrade, totscessval, totitcssval, fordifference, it_qty, it_tax_amount_base1, total_tax, total_tax_on_tax, calculated_tax_amount, total_tax_on_taxfree, it_tax_amount_base, tot_sur, cdiscount, tot_itc_amt_adj, regmrp, tottrade_adj, namount, change, calculated_tax_amount2, itemwiseservice, amount_short_form, itgstpayc, totgrsamt1, totgrsamt2, gross_amount, it_free_qty, it_dis, totqty1, col4chrc20, totqty2, totqty3, totretqty, totalSCESS1, tot69, tot610, tot611o, tot611s, tot611u, tot6i As Double
        Dim iec, rowcount, qty_1, taxinqty, dt_no, dt_sno, increment, cdnt, DCN1, CRN1, tsrvc, rw As Integer
        Dim tx_qur, tx_qur1, tx_qur2, iq1, iq2, partycodes, iqc, iqp, ittax1 As String
        Dim Str As String = ""
        ' The passed FromDate and ToDate are replaced by P_Dt1 and P_Dt2, so the period always
        ' comes from those module values.
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim adjamt, itc_taxable_amt, totalCGST1, totalSGST1, totalIGST1, totalCGST, totalSGST, totalIGST, totalCESS, itc_taxper As Double
        Dim prods, txper As String
        Dim totaltotalqty, tot59 As Double
        Dim dtpurchase, dbtdetail, dtsrv, dtitemtax As New DataTable
        rw = 0
        tsrvc = 0
        totretqty = 0
        itc_taxper = 0
        tx_qur = ""
        tx_qur1 = ""
        tx_qur2 = ""
        ' Categories 0, 1 and null are always included. Each flag appends " or ..." inside the
        ' same parenthesised condition, which is why every string starts with "or".
        If exemptrate Then tx_qur = " or product.gstProdCategory=3 "
        If nilrate Then tx_qur1 = " or product.gstProdCategory=2 "
        ' The same three strings are pasted into every product subquery below: the group list, the
        ' quantity sums, the unit and gross lookups, the line queries and the note queries. The
        ' category choice therefore applies equally to purchases, transfers and notes, and a
        ' product left out here can never reach a row.
        If nongstrate Then tx_qur2 = " or product.gstProdCategory=4 "
        ' it_tp: 1 purchases, 2 transfers in, 3 both. It stays 1 when the form is skipped or when
        ' neither grid row is ticked.
        it_tp = 1
        ' useCusParty defaults to True. A caller passing False skips the form, cannot cancel, and
        ' always gets a purchases-only report with it_tp 1.
        If useCusParty Then
            ' iql2, Tit, wd and tp are only passed to the loader here. iql2 is reused later as a
            ' second query string, so the value set on this line does not matter once the call
            ' returns.
            iql2 = "|SL|PURCHASE,TRANSFERIN"
            Tit = "Select All"
            wd = "1000"
            tp = "1"
            ' After this call the code reads JK_FrmCusparty.JK_Close and the tick cells of the
            ' first two rows of DataGridView1. The loader is therefore expected to leave that form
            ' populated with at least those two rows, in the order purchases then transfers in.
            JK_ModCusparty.JK_LoadCusparty(iql2, 1, Tit, wd, tp, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' Closing the selection form ends the report with dtMain unchanged.
            If JK_FrmCusparty.JK_Close = True Then Exit Sub
            ' Grid row 0 selects purchases and row 1 selects transfers in, matching the query
            ' choices below.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                ' Both ticks give 3. Every later step then queries purchases and transfers in
                ' separately and adds their results into the same totals, so one row covers both
                ' sources.
                it_tp = 3
            Else
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    it_tp = 1
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        it_tp = 2
                    End If
                End If
            End If
            ' The ticks are read before Close, because the form's grid is the only place the
            ' choice is held. Reading the cells after closing would depend on the form keeping its
            ' state.
            JK_FrmCusparty.Close()
        Else
            it_tp = 1
        End If
        iq1 = ""
        iq2 = ""
        Dim y11, k8, it_chk, it_code_c1 As Integer
        Dim accd As New DataTable
        ' iq1 collects the distinct tax accounts used by detail lines dated in the period for the
        ' chosen source. The list serves two purposes: deciding whether there is anything to
        ' report, and limiting which accounttype 20 accounts are loaded into dtsrv for slot
        ' matching.
        If it_tp = 1 Then
            ' Dates go into Jet literals as #MM/dd/yyyy#, which Jet reads month-first whatever the
            ' local date format.
            iq1 = "select distinct taxplan.account as acc_cd from (PURCHASE inner join PURCHASEdetail on PURCHASE.Sno=PURCHASEdetail.Sno) inner join taxplan on PURCHASEdetail.taxper=taxplan.taxname where Sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ' With either netting flag, accounts used on debit note lines of the period are added
            ' too. A period that has only notes for a tax account therefore still passes the empty
            ' check below.
            If lcr Or lcrall Then
                iq2 = "select distinct taxplan.account as acc_cd from (DEBIT inner join DEBITdetail on DEBIT.creditno=DEBITdetail.creditno) inner join taxplan on DEBITdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                ' UNION drops duplicate accounts shared by purchases and notes.
                iq1 = iq1 & " UNION " & iq2
            End If
        Else
            If it_tp = 2 Then
                ' This is the purchase query run on the transfer-in tables. Jet column names are
                ' not case sensitive, so sno, Sno and sdate, Sdate refer to the same fields.
                iq1 = "select distinct taxplan.account as acc_cd from (transferIN inner join transferINdetail on transferIN.Sno=transferINdetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr Or lcrall Then
                    iq2 = "select distinct taxplan.account as acc_cd from (DEBIT inner join DEBITdetail on DEBIT.creditno=DEBITdetail.creditno) inner join taxplan on DEBITdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    iq1 = iq1 & " UNION " & iq2
                End If
            Else
                If it_tp = 3 Then
                    ' iql and iql2 hold the purchase and transfer halves only long enough to be
                    ' joined into iq1. Both variables are reused later for unrelated queries, so
                    ' nothing here survives into later steps.
                    iql = "select distinct taxplan.account as acc_cd from (PURCHASE inner join PURCHASEdetail on PURCHASE.Sno=PURCHASEdetail.Sno) inner join taxplan on PURCHASEdetail.taxper=taxplan.taxname where Sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    iql2 = "select distinct taxplan.account as acc_cd from (transferIN inner join transferINdetail on transferIN.Sno=transferINdetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    iq1 = iql & " UNION " & iql2
                    If lcr Or lcrall Then
                        ' Notes are appended after both halves. Each UNION keeps acc_cd distinct
                        ' across all three sources, so an account used by purchases, transfers and
                        ' notes appears once.
                        iq2 = "select distinct taxplan.account as acc_cd from (DEBIT inner join DEBITdetail on DEBIT.creditno=DEBITdetail.creditno) inner join taxplan on DEBITdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                        iq1 = iq1 & " UNION " & iq2
                    End If
                End If
            End If
        End If
        ' accd has a single column, acc_cd, with one row per distinct tax account found for the
        ' chosen sources in the period.
        accd = pmsFillTable(iq1, asCon)
        partycodes = ""
        For i = 0 To accd.Rows.Count - 1
            If partycodes = "" Then
                ' The first code starts the list and each later one is preceded by a comma.
                ' Example: accounts 101 and 205 give "101,205", which is dropped straight into the
                ' two IN clauses below.
                partycodes = accd.Rows(i).Item("acc_cd")
            Else
                ' Codes are joined without quotes, so the IN lists below expect numeric account
                ' codes.
                partycodes = partycodes & "," & CStr(accd.Rows(i).Item("acc_cd"))
            End If
        Next
        ' With no tax account in the period there is nothing to summarise, and the routine leaves
        ' before touching temp1 or dtMain.
        If partycodes = "" Then
            MsgBox("No Transaction Exist")
            Exit Sub
        End If
        ' Only accounts of type 20 among the listed ones are counted. The count sizes the slot
        ' arrays, and a list with no type 20 account gives 0, which leaves dtsrv empty so that no
        ' component can reach any row.
        dtsrv = pmsFillTable("select count(*) as qq from party where accounttype=20 and pcode in (" & partycodes & ")", asCon)
        ' Example: 2 matching accounts give qq 2, and the next line makes tsrvc 6.
        tsrvc = dtsrv.Rows(0).Item("qq")
        ' tsrvc is used only as the upper bound of the per-account arrays declared below.
        tsrvc = tsrvc * 3
        dtsrv.Dispose()
        ' Ordered by pcode so that a row's position gives a stable slot number iec.
        dtsrv = pmsFillTable("select party.* from party where accounttype=20 and pcode in (" & partycodes & ") order by pcode", asCon)
        totaltotalqty = 0
        tot59 = 0
        tot69 = 0
        tot610 = 0
        tot611o = 0
        tot611s = 0
        tot611u = 0
        tot6i = 0

        ' Arrays declared with bound tsrvc hold tsrvc + 1 slots, 0 to tsrvc. iec runs from 1 to
        ' the dtsrv row count, so the three-times margin keeps it in range. Example: 2 tax
        ' accounts give tsrvc 6, slots 0 to 6, and iec uses 1 and 2.
        Dim pttotassval(tsrvc) As Object
        Dim pttotIGST(tsrvc) As Object
        Dim pttotCGST(tsrvc) As Object
        Dim pttotSGST(tsrvc) As Object
        Dim pttotCESS(tsrvc) As Object
        Dim pttotCAMT1(tsrvc) As Object
        Dim pttotCHRPVAL11(tsrvc) As Object
        Dim pttotCHRPVAL168(tsrvc) As Object
        Dim pttotADJTAX(tsrvc) As Object
        Dim pttotADJTAX168(tsrvc) As Object
        Dim pttotCAMT5(tsrvc) As Object
        Dim pttotCAMT6(tsrvc) As Object
        Dim pttotCAMT8(tsrvc) As Object
        Dim pttotCAMT16(tsrvc) As Object
        Dim pttotCAMT17(tsrvc) As Object
        Dim pttotCAMT18(tsrvc) As Object
        Dim pttotCAMT34(tsrvc) As Object
        Dim pttotCAMT35(tsrvc) As Object
        Dim pttotCAMT36(tsrvc) As Object
        Dim pttotCAMT37(tsrvc) As Object

        ' rowcount counts the rows added to dtMain. Rows are appended with Rows.Add, so rowcount
        ' does not decide where a row lands.
        rowcount = 1
        ' The totals without the 1 suffix run across the whole report and end up in row 1. The
        ' ones with the 1 suffix are cleared for each group at the top of the main loop and feed
        ' that group's row only.
        totalIGST = 0
        totalCESS = 0
        totalCGST = 0
        totalSGST = 0
        grandtotaltax = 0
        totaltaxval = 0
        totalCGST1 = 0
        totalSGST1 = 0
        totalIGST1 = 0
        totalSCESS1 = 0
        Dim dt1_reg1 As New DataTable
        Dim strpcode As String
        Dim dt1_party, dttrqty, dtdbremove, tx_dt8, dtItem, dtrate As New DataTable
        Dim iq4 As String = ""
        Dim dtsort As DataTable
        ' Each detail line of the period yields four columns: its product, its tax name, the
        ' component percent formatted as text with two decimals, and the gsttype of the
        ' component's account. A tax name with several components yields one row per component.
        ' Example: a product taxed at 9% central plus 9% state appears twice, with gsttype 2 and
        ' 0.
        iqp = "select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join taxplan on purchasedetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where purchasedetail.sno in (select purchase.sno from purchase where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
        If it_tp = 1 Then
            iqp = "select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join taxplan on purchasedetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where purchasedetail.sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            If lcr Or lcrall Then
                ' taxtype is aliased to taxp so that the debit rows line up with the detail rows
                ' column for column, as UNION requires. Debit lines thereby add their products and
                ' tax names to the staged pairs.
                iq4 = "select pno1,taxtype as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join taxplan on debitdetail.taxtype=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where debitdetail.creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                iqp = iqp & " UNION " & iq4
            End If
        Else
            If it_tp = 2 Then
                iqp = "select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((transferin left join transferindetail on transferin.sno=transferindetail.sno)left join taxplan on transferindetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where transferindetail.sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                If lcr Or lcrall Then
                    iq4 = "select pno1,taxtype as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join taxplan on debitdetail.taxtype=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where debitdetail.creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    iqp = iqp & " UNION " & iq4
                End If
            Else
                If it_tp = 3 Then
                    ' With both sources the two detail queries are joined by Union. This also
                    ' drops identical product/tax/percent/gsttype rows that purchases and
                    ' transfers share.
                    iqp = " select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((purchase left join purchasedetail on purchase.sno=purchasedetail.sno)left join taxplan on purchasedetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where purchasedetail.sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) Union  select pno1,taxper as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((transferin left join transferindetail on transferin.sno=transferindetail.sno)left join taxplan on transferindetail.taxper=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where transferindetail.sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                    If lcr Or lcrall Then
                        iq4 = "select pno1,taxtype as taxp,Format(taxplan.percent,'########0.00') as percentg,taxplanstructure.gsttype from (((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join taxplan on debitdetail.taxtype=taxplan.taxname)left join party on taxplan.account=party.pcode )left join taxplanstructure ON party.pcode = taxplanstructure.AccountNo where debitdetail.creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                        iqp = iqp & " UNION " & iq4
                    End If
                End If
            End If
        End If
        strpcode = ""
        iqc = ""
        iql = ""
        iql = "delete * from temp1"
        ' pmsFillTable is also used to run delete and insert statements. temp1 is emptied so only
        ' this run's product/tax pairs join against product below.
        tx_dt8 = pmsFillTable(iql, asCon)
        ' Without a UNION, iqp returns one row per detail line. The outer DISTINCT cuts that to
        ' one per product, tax name, percent and gsttype before anything is inserted. Example: a
        ' product bought on 30 invoices under one tax name with two components gives 2 rows, not
        ' 60.
        iqc = "Select distinct pno1,taxp,percentg,gsttype from (" & iqp & ")"
        dt1_reg1 = pmsFillTable(iqc, asCon)
        If dt1_reg1.Rows.Count > 0 Then
            For i = 0 To dt1_reg1.Rows.Count - 1
                ' temp1 maps dlong to product, ddouble1 to percent, dstring to tax name and
                ' dinteger to gsttype. pno1 and gsttype go in unquoted and the tax name has its
                ' quotes doubled.
                iqc = " Insert into temp1(dlong,ddouble1,dstring,dinteger) values (" & dt1_reg1.Rows(i).Item("pno1") & "," & Val(dt1_reg1.Rows(i).Item("percentg")) & ",'" & Replace(dt1_reg1.Rows(i).Item("taxp").ToString, "'", "''") & "'," & dt1_reg1.Rows(i).Item("gsttype") & ") "
                tx_dt8 = pmsFillTable(iqc, asCon)
                If strpcode = "" Then
                    ' strpcode collects each product number once per staged pair, so a product
                    ' with two components appears twice. Repeats do no harm in the IN list below,
                    ' which only tests membership.
                    strpcode = dt1_reg1.Rows(i).Item("pno1")
                Else
                    strpcode = strpcode & "," & dt1_reg1.Rows(i).Item("pno1")
                End If
            Next
        Else
            ' "0" keeps the IN list below valid SQL when no detail rows were found.
            strpcode = "0"
        End If
        ' An empty or null ProdPack becomes the literal 'Blank' so it survives DISTINCT and
        ' sorting. It is turned back into "" when the row is written. A group really named 'Blank'
        ' is treated the same way.
        iql = "select distinct prodpack,dstring,ddouble1,dinteger from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','Blank',product.ProdPack ) as ProdPack,temp1.dstring,temp1.ddouble1,temp1.dinteger  FROM product left join temp1 on product.pno1=temp1.dlong where product.pno1 in (" & strpcode & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "
        ' Each product row joins to every temp1 row for that product, and the DISTINCT reduces the
        ' result to one row per group, tax name, percent and gsttype. Products outside the allowed
        ' categories drop out here, so their lines never form a group even though they were staged
        ' in temp1.
        dt1_party = pmsFillTable(iql, asCon)
        iql = ""
        iql = "delete * from temp"
        ' temp is cleared for the same reason as temp1: only this run's group rows may feed the
        ' grouping query that follows.
        tx_dt8 = pmsFillTable(iql, asCon)
        For i = 0 To dt1_party.Rows.Count - 1
            ' Copied into temp so the next query can compute rateoftax2 from dinteger and sort by
            ' it.
            iql = "insert into temp(dstring1,dstring,ddouble1,dinteger) values('" & Replace(dt1_party.Rows(i).Item("ProdPack").ToString, "'", "''") & "','" & Replace(dt1_party.Rows(i).Item("dstring").ToString, "'", "''") & "'," & dt1_party.Rows(i).Item("ddouble1") & "," & dt1_party.Rows(i).Item("dinteger") & ")"
            tx_dt8 = pmsFillTable(iql, asCon)
        Next
        ' One row per group and tax name. rateoftax2 doubles the rate for GSTTYPE 0 and 2 (the
        ' split halves), so rows sort by full rate. Example: a 9% central component sorts as 18.
        iql = "select distinct ProdPack, taxper,rateoftax,rateoftax2 from(select  dstring1 as ProdPack,dstring as taxper,ddouble1 as rateoftax,iif(dinteger=0 or dinteger=2,ddouble1*2,ddouble1) as rateoftax2,dinteger as gsttype  from temp order by dstring1,ddouble1) order by prodpack,rateoftax2"
        ' The outer DISTINCT drops gsttype, so the central and state halves of one tax name
        ' collapse into a single row. Example: group A with components 9 (type 2) and 9 (type 0)
        ' under one tax name gives one row with rateoftax 9 and rateoftax2 18.
        dt1_party = pmsFillTable(iql, asCon)
        change = 0
        ' Each pass handles one group and tax name. It sums the quantities, and if any are
        ' positive it taxes every line and appends one row. Otherwise, when netting is on, it may
        ' build a row from debit notes alone.
        For i = 0 To dt1_party.Rows.Count - 1
            totalCGST1 = 0
            totalSGST1 = 0
            totalIGST1 = 0
            totalSCESS1 = 0
            ' The rate column is rebuilt from the components matched for this group. Clearing it
            ' keeps the previous group's rate from carrying over, so when no component matches the
            ' row shows 0.00.
            itc_taxper = 0
            ' prods and txper are embedded in SQL below, so their single quotes are doubled here.
            prods = Replace(CStr(IIf(dt1_party.Rows(i).Item("ProdPack") = "Blank", "", dt1_party.Rows(i).Item("ProdPack"))), "'", "''")
            txper = Replace(dt1_party.Rows(i).Item("taxper").ToString, "'", "''")
            totqty1 = 0
            totretqty = 0
            totqty2 = 0
            totqty3 = 0
            totscessval = 0
            totitcssval = 0
            fordifference = 0
            ' iec is the slot cursor. It starts at 1 because every slot loop begins there, so slot
            ' 0 of each array is never used.
            iec = 1
            ' Only these slot accumulators are reset per group; the others keep adding across
            ' groups.
            If dtsrv.Rows.Count > 0 Then
                ' Slots 1 up to the dtsrv row count are cleared, which are exactly the slots the
                ' component loops can reach.
                For y11 = 0 To dtsrv.Rows.Count - 1
                    pttotIGST(iec) = 0
                    pttotSGST(iec) = 0
                    pttotCHRPVAL168(iec) = 0
                    col4chrc20 = 0
                    iec = iec + 1
                Next
            End If
            If it_tp = 3 Then
                ' The purchase sums are taken first and the transfer sums are added into the same
                ' variables below, so with both sources the group's quantity is the combined
                ' total. Only detail lines with this exact tax name, a product of this group and
                ' an allowed category, dated in the period, are counted.
                iql = "select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from purchasedetail where purchasedetail.taxper='" & txper & "' and sno in (select purchase.sno from purchase where  sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null ))"
                dtpurqty = pmsFillTable(iql, asCon)
                ' A null SUM becomes an empty string through ToString, and Val turns it into 0, so
                ' a group with no lines adds nothing.
                If Not IsDBNull(dtpurqty.Rows(0).Item("ss").ToString) Then totqty1 = totqty1 + Val(dtpurqty.Rows(0).Item("ss").ToString)
                If Not IsDBNull(dtpurqty.Rows(0).Item("ssfree").ToString) Then totqty2 = totqty2 + Val(dtpurqty.Rows(0).Item("ssfree").ToString)
                If Not IsDBNull(dtpurqty.Rows(0).Item("ssrepl").ToString) Then totqty3 = totqty3 + Val(dtpurqty.Rows(0).Item("ssrepl").ToString)
                If Not IsDBNull(dtpurqty.Rows(0).Item("SSS").ToString) Then totscessval = totscessval + Val(dtpurqty.Rows(0).Item("SSS").ToString)
                If Not IsDBNull(dtpurqty.Rows(0).Item("sssdis").ToString) Then totitcssval = totitcssval + Val(dtpurqty.Rows(0).Item("sssdis").ToString)
                If Not IsDBNull(dtpurqty.Rows(0).Item("esssfree").ToString) Then fordifference = fordifference + Val(dtpurqty.Rows(0).Item("esssfree").ToString)
                iql = "select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from transferindetail where transferindetail.taxper='" & txper & "' and sno in (select transferin.sno from transferin where  sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null ))"
                dttrqty = pmsFillTable(iql, asCon)
                If Not IsDBNull(dttrqty.Rows(0).Item("ss").ToString) Then totqty1 = totqty1 + Val(dttrqty.Rows(0).Item("ss").ToString)
                If Not IsDBNull(dttrqty.Rows(0).Item("ssfree").ToString) Then totqty2 = totqty2 + Val(dttrqty.Rows(0).Item("ssfree").ToString)
                If Not IsDBNull(dttrqty.Rows(0).Item("ssrepl").ToString) Then totqty3 = totqty3 + Val(dttrqty.Rows(0).Item("ssrepl").ToString)
                If Not IsDBNull(dttrqty.Rows(0).Item("SSS").ToString) Then totscessval = totscessval + Val(dttrqty.Rows(0).Item("SSS").ToString)
                If Not IsDBNull(dttrqty.Rows(0).Item("sssdis").ToString) Then totitcssval = totitcssval + Val(dttrqty.Rows(0).Item("sssdis").ToString)
                If Not IsDBNull(dttrqty.Rows(0).Item("esssfree").ToString) Then fordifference = fordifference + Val(dttrqty.Rows(0).Item("esssfree").ToString)
            Else
                If it_tp = 1 Then
                    ' For purchases only, the sums are the same as the first half of the combined
                    ' case. The transfer tables are not read at all.
                    iql = "select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from purchasedetail where purchasedetail.taxper='" & txper & "' and sno in (select purchase.sno from purchase where  sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null ))"
                    dtpurqty = pmsFillTable(iql, asCon)
                    If Not IsDBNull(dtpurqty.Rows(0).Item("ss").ToString) Then totqty1 = totqty1 + Val(dtpurqty.Rows(0).Item("ss").ToString)
                    If Not IsDBNull(dtpurqty.Rows(0).Item("ssfree").ToString) Then totqty2 = totqty2 + Val(dtpurqty.Rows(0).Item("ssfree").ToString)
                    If Not IsDBNull(dtpurqty.Rows(0).Item("ssrepl").ToString) Then totqty3 = totqty3 + Val(dtpurqty.Rows(0).Item("ssrepl").ToString)
                    If Not IsDBNull(dtpurqty.Rows(0).Item("SSS").ToString) Then totscessval = totscessval + Val(dtpurqty.Rows(0).Item("SSS").ToString)
                    If Not IsDBNull(dtpurqty.Rows(0).Item("sssdis").ToString) Then totitcssval = totitcssval + Val(dtpurqty.Rows(0).Item("sssdis").ToString)
                    If Not IsDBNull(dtpurqty.Rows(0).Item("esssfree").ToString) Then fordifference = fordifference + Val(dtpurqty.Rows(0).Item("esssfree").ToString)
                Else
                    If it_tp = 2 Then
                        ' For transfers in only, the aliases match those of the purchase query, so
                        ' either source feeds the same totals and the rest of the pass does not
                        ' depend on where the quantities came from.
                        iql = "select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis, sum(qtyfree*purchaserate) as esssfree from transferindetail where transferindetail.taxper='" & txper & "' and sno in (select transferin.sno from transferin where  sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                        dttrqty = pmsFillTable(iql, asCon)
                        If Not IsDBNull(dttrqty.Rows(0).Item("ss").ToString) Then totqty1 = totqty1 + Val(dttrqty.Rows(0).Item("ss").ToString)
                        If Not IsDBNull(dttrqty.Rows(0).Item("ssfree").ToString) Then totqty2 = totqty2 + Val(dttrqty.Rows(0).Item("ssfree").ToString)
                        If Not IsDBNull(dttrqty.Rows(0).Item("ssrepl").ToString) Then totqty3 = totqty3 + Val(dttrqty.Rows(0).Item("ssrepl").ToString)
                        If Not IsDBNull(dttrqty.Rows(0).Item("SSS").ToString) Then totscessval = totscessval + Val(dttrqty.Rows(0).Item("SSS").ToString)
                        If Not IsDBNull(dttrqty.Rows(0).Item("sssdis").ToString) Then totitcssval = totitcssval + Val(dttrqty.Rows(0).Item("sssdis").ToString)
                        If Not IsDBNull(dttrqty.Rows(0).Item("esssfree").ToString) Then fordifference = fordifference + Val(dttrqty.Rows(0).Item("esssfree").ToString)
                    End If
                End If
            End If
            ' A row is written only when billed, free or replacement quantity is positive.
            ' Otherwise the Else branch looks for debit notes alone.
            If totqty1 > 0 Or totqty2 > 0 Or totqty3 > 0 Then
                ' The new row is built detached from dtMain and only appended at the end of this
                ' branch. Nothing appears in the table until all columns have been set.
                drw = dtMain.NewRow
                ' Column 0 takes the group name, with 'Blank' turned back into "". Column 1 is not
                ' written by this routine.
                drw(0) = If(dt1_party.Rows(i).Item("ProdPack").ToString = "Blank", "", dt1_party.Rows(i).Item("ProdPack"))
                If it_tp = 3 Then
                    ' Only Rows(0) is read below, so with both sources the unit comes from the
                    ' first half of the UNION ALL.
                    iql = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where purchasedetail.taxper='" & txper & "' and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and purchasedetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                    iql2 = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferindetail.taxper='" & txper & "' and transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferindetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                    iql = iql & " UNION ALL " & iql2
                Else
                    If it_tp = 1 Then
                        iql = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where purchasedetail.taxper='" & txper & "' and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and purchasedetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                    Else
                        If it_tp = 2 Then
                            iql = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferindetail.taxper='" & txper & "' and transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferindetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                        End If
                    End If
                End If
                ' last() with no GROUP BY returns a single row whatever the number of matching
                ' lines, so a group of several products takes its unit from one of them. With no
                ' matching line the aggregate row still comes back, holding nulls.
                dtItem = pmsFillTable(iql, asCon)
                If it_tp = 3 Then
                    iql = "SELECT  sum(purchasedetail.netamount) AS gross from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno) where purchasedetail.taxper='" & txper & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    iql2 = "SELECT  sum(transferindetail.netamount) AS gross from (transferin left join transferindetail on transferin.sno=transferindetail.sno) where transferindetail.taxper='" & txper & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) and transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    iql = "Select sum(gross) as gross from ( " & iql & " UNION ALL " & iql2 & " )"
                Else
                    If it_tp = 1 Then
                        iql = "SELECT  sum(purchasedetail.netamount) AS gross from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno) where purchasedetail.taxper='" & txper & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    Else
                        If it_tp = 2 Then
                            iql = "SELECT  sum(transferindetail.netamount) AS gross from (transferin left join transferindetail on transferin.sno=transferindetail.sno) where transferindetail.taxper='" & txper & "' and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) and transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        End If
                    End If
                End If
                dtrate = pmsFillTable(iql, asCon)
                ' ToString turns a null unit name into "" before findstr receives it. The result
                ' of findstr is what column 2 shows.
                drw(2) = findstr(dtItem.Rows(0).Item("unitname").ToString)
                If totqty1 > 0 Then
                    If Not Int(totqty1) - totqty1 = 0 Then totqty1 = Val(totqty1)
                    ' The quantity is shown with one decimal.
                    drw(3) = Format(totqty1, "########0.0")
                    totaltotalqty = totaltotalqty + totqty1
                Else
                    ' A group reaches here with zero billed quantity when only free or replacement
                    ' quantity is positive. Example: 0 billed and 5 free writes a row with
                    ' quantity 0 that still carries the tax of its lines.
                    drw(3) = 0
                End If
                ' lcrall is tested first. When both flags are set, every credit note of the period
                ' is netted and the lcr filter is never applied. The same precedence holds for the
                ' credit line query further down.
                If lcrall Then
                    ' All credit-note quantity of this group and tax name in the period is
                    ' subtracted from the purchased quantity.
                    dtdbremove = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditdetail.taxtype='" & txper & "' and creditno in (select credit.creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) ", asCon)
                    ' The note quantity is added to totretqty, which was cleared for this group,
                    ' so it holds this group's returns under this tax name alone.
                    If Not IsDBNull(dtdbremove.Rows(0).Item("ss").ToString) Then totretqty = totretqty + Val(dtdbremove.Rows(0).Item("ss").ToString)
                    ' When no credit note quantity exists, column 3 keeps the purchase quantity
                    ' set above and totaltotalqty is not changed again.
                    If totretqty > 0 Then
                        ' The quantity is shown as the absolute difference while totaltotalqty
                        ' takes the signed one. Example: 10 bought and 12 returned shows 2.0 and
                        ' adds -2 to totaltotalqty.
                        If totqty1 - totretqty > 0 Then
                            drw(3) = Format(totqty1 - totretqty, "########0.0")
                        Else
                            drw(3) = Format(-(totqty1 - totretqty), "########0.0")
                        End If
                        totaltotalqty += totqty1 - totretqty
                    End If
                Else
                    If lcr Then
                        ' Credit notes are linked to a sale whose invno equals retinvno either
                        ' whole or with a "SALE-" or "TOUT-" prefix dropped. Registered parties
                        ' (bstno not empty) always pass. Unregistered parties from another state
                        ' pass only when the linked sale's gross exceeds expamt. Unregistered
                        ' parties in the company's own state never pass.
                        dtdbremove = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditdetail.taxtype='" & txper & "' and creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCOM.Rows(0).Item("STATECODE") & "',sale.gross >" & expamt & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) ", asCon)
                        If Not IsDBNull(dtdbremove.Rows(0).Item("ss").ToString) Then totretqty = totretqty + Val(dtdbremove.Rows(0).Item("ss").ToString)
                        If totretqty > 0 Then
                            If totqty1 - totretqty > 0 Then
                                drw(3) = Format(totqty1 - totretqty, "########0.0")
                            Else
                                drw(3) = Format(-(totqty1 - totretqty), "########0.0")
                            End If
                            totaltotalqty += totqty1 - totretqty
                        End If
                    End If
                End If
                ' These two are placeholders; column 5 is overwritten with the rate once the lines
                ' are taxed.
                drw(5) = "No"
                ' Column 11 is written only here, so rows built from debit notes alone leave it at
                ' its default.
                drw(11) = "Add"
                DCN1 = 0
                CRN1 = 0
                cdnt = 7
                itgstpayc = 0
                col4chrc20 = 0
                ' The line query picks the same source as the sums above, so the lines taxed below
                ' are exactly those whose quantities were counted.
                If it_tp = 3 Then
                    ' disfornet2 and discountrs2 are constant 0, so tottrade_adj is 0 for purchase
                    ' and transfer lines.
                    iql = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from purchasedetail where purchasedetail.taxper='" & txper & "' and sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                    iql2 = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from transferindetail where transferindetail.taxper='" & txper & "' and sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                    ' UNION ALL keeps a purchase line and a transfer line that happen to have
                    ' identical values as two lines. A plain UNION would merge them and drop one
                    ' line's tax from the row.
                    iql = iql & " UNION ALL " & iql2
                Else
                    If it_tp = 1 Then
                        iql = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from purchasedetail where purchasedetail.taxper='" & txper & "' and sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                    Else
                        If it_tp = 2 Then
                            iql = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from transferindetail where transferindetail.taxper='" & txper & "' and sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                        End If
                    End If
                End If
                ' dtpurchase holds one row per detail line of this group and tax name. Its aliased
                ' names, such as amount2, quantity2 and freequantity2, are what the loop below
                ' reads.
                dtpurchase = pmsFillTable(iql, asCon)
                If lcrall Then
                    ' Credit lines use taxtype in place of taxper and quantityfree2 in place of
                    ' freequantity2. The netting loop reads these names, and also rate1, rate2,
                    ' status and scheme, which the purchase query does not supply.
                    iql = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditdetail.taxtype='" & txper & "' and creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                    dbtdetail = pmsFillTable(iql, asCon)
                Else
                    If lcr Then
                        ' This uses the same link and registration test as the lcr quantity query
                        ' above, so the lines taxed for netting are the ones whose quantity was
                        ' subtracted.
                        iql = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditdetail.taxtype='" & txper & "' and creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCOM.Rows(0).Item("STATECODE") & "',sale.gross >" & expamt & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                        dbtdetail = pmsFillTable(iql, asCon)
                    End If
                End If
                totgrsamt1 = 0
                totgrsamt2 = 0
                k8 = 0
                ' Each line is taxed on its own and its component amounts are added into the
                ' group's totals, so the row is the sum over all lines. With no lines the loop is
                ' skipped and the row keeps zero tax.
                For k8 = 0 To dtpurchase.Rows.Count - 1
                    gross_amount = dtpurchase.Rows(k8).Item("amount2")
                    ' The line's own discountamount survives only when taxonrate is none of 1, 2
                    ' or 3. Those three modes replace it with a computed discount or with zero.
                    cdiscount = dtpurchase.Rows(k8).Item("discount2")
                    total_tax = 0
                    ' Because the line query filters on txper, ittax1 always equals it here. Each
                    ' line still loads its own component rows below.
                    ittax1 = dtpurchase.Rows(k8).Item("taxper")
                    it_qty = dtpurchase.Rows(k8).Item("quantity2")
                    it_free_qty = dtpurchase.Rows(k8).Item("freequantity2")
                    it_purchase_rate1 = dtpurchase.Rows(k8).Item("rate")
                    it_dis = dtpurchase.Rows(k8).Item("discountper")
                    regmrp = dtpurchase.Rows(k8).Item("mrp")
                    tottrade_adj = dtpurchase.Rows(k8).Item("disfornet2") + dtpurchase.Rows(k8).Item("discountrs2")
                    ' Components come back in orderby order. That order matters because each later
                    ' component can build on the running total_tax_on_tax left by earlier ones.
                    dtitemtax = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(ittax1)), "'", "''") & "' order by orderby", asCon)
                    it_org_rate1 = 0
                    If Not IsDBNull(dtpurchase.Rows(k8).Item("orgrate")) Then it_org_rate1 = Val(dtpurchase.Rows(k8).Item("orgrate"))
                    ' orgrate is always 0 in these purchase and transfer queries, so it_org_rate1
                    ' is 0 here.
                    it_purchase_rate1 = RG_GetSaleRate(asCon, it_org_rate1, dtpurchase.Rows(k8).Item("rate"), dtitemtax)
                    ' Every per-line running amount is cleared here, so nothing from the previous
                    ' line enters this line's components.
                    itgstpayc = 0
                    txblamt1 = 0
                    amount_short_form = 0
                    itemwiseservice = 0
                    calculated_tax_amount = 0
                    total_tax_on_tax = 0
                    total_tax = 0
                    itc_taxable = 0
                    tottaxon = 0
                    it_chk = 0
                    txblamt1 = 0
                    amount_short_form = 0
                    itemwiseservice = 0
                    calculated_tax_amount = 0
                    total_tax_on_tax = 0
                    total_tax_on_taxfree = 0
                    total_tax = 0
                    itc_taxable = 0
                    tottaxon = 0
                    calculated_tax_amount2 = 0
                    ' Val(Rows.Count - 1) is -1 for an unknown tax name. The loop is then skipped
                    ' and the line adds no tax and no taxable value.
                    For it_chk = 0 To Val(dtitemtax.Rows.Count - 1)
                        change = 0
                        tottaxon = tottaxon + total_tax_on_tax
                        it_sur3 = dtitemtax.Rows(it_chk).Item("taxsur")
                        it_perform3 = dtitemtax.Rows(it_chk).Item("afterbefore")
                        it_onratefree3 = dtitemtax.Rows(it_chk).Item("taxonrate")
                        it_onratefree_free3 = dtitemtax.Rows(it_chk).Item("taxonfree")
                        it_calculateon3 = dtitemtax.Rows(it_chk).Item("calculateon")
                        it_lessperamt3 = dtitemtax.Rows(it_chk).Item("lessperonamt")
                        ' taxonrate 1 taxes the per-unit rate times quantity. Example: a rate of
                        ' 100 with 10 billed and 2 free gives 1000 when taxonfree is 0 and 1200
                        ' otherwise.
                        If it_onratefree3 = 1 Then
                            If it_onratefree_free3 = 0 Then
                                itc_taxable = it_purchase_rate1 * it_qty
                                namount = it_purchase_rate1 * it_qty
                            Else
                                ' nofree is never set in this routine and stays False, so free
                                ' quantity is taxed whenever taxonfree is non-zero.
                                If Not nofree Then
                                    itc_taxable = it_purchase_rate1 * (it_qty + it_free_qty)
                                    namount = it_purchase_rate1 * (it_qty + it_free_qty)
                                Else
                                    itc_taxable = it_purchase_rate1 * it_qty
                                    namount = it_purchase_rate1 * it_qty
                                End If
                            End If
                            ' tottrade is never set here and stays 0. The discount is therefore
                            ' discountper of the gross, rounded to 2 decimals. Example: 1000 at 5%
                            ' gives 50.00.
                            If tottrade > 0 Then
                                cdiscount = tottrade
                            Else
                                cdiscount = Format(namount * it_dis / 100, "##########0.00")
                            End If
                            If tottrade_adj > 0 Then
                                cdiscount = cdiscount + tottrade_adj
                            End If
                        Else
                            ' taxonrate 2 taxes the MRP times quantity with no discount. Example:
                            ' MRP 50 and 10 billed give a base of 500, and free units are added
                            ' when taxonfree is non-zero.
                            If it_onratefree3 = 2 Then
                                If it_onratefree_free3 = 0 Then
                                    itc_taxable = regmrp * it_qty
                                Else
                                    If nofree Then
                                        itc_taxable = regmrp * it_qty
                                    Else
                                        itc_taxable = regmrp * (it_qty + it_free_qty)
                                    End If
                                End If
                                cdiscount = 0
                            Else
                                ' taxonrate 3 backs the tax out of an MRP that already includes
                                ' it. Example: MRP 118 at 18% gives 100 / 118 × 118 = 100 per
                                ' unit. The discount is zeroed for this mode and for plain MRP.
                                If it_onratefree3 = 3 Then
                                    If it_onratefree_free3 = 0 Then
                                        itc_taxable = 100 / (100 + Val(dtitemtax.Rows(it_chk).Item("percent"))) * regmrp * it_qty
                                    Else
                                        If nofree Then
                                            itc_taxable = 100 / (100 + Val(dtitemtax.Rows(it_chk).Item("percent"))) * regmrp * it_qty
                                        Else
                                            itc_taxable = 100 / (100 + Val(dtitemtax.Rows(it_chk).Item("percent"))) * regmrp * (it_qty + it_free_qty)
                                        End If
                                    End If
                                    cdiscount = 0
                                End If
                            End If
                        End If
                        ' Unless calculateon is 2, tax from earlier components is added to the
                        ' base, so later components are charged on tax. Example: base 1000, first
                        ' component 10% (100), and the next component works on 1100.
                        If it_calculateon3 = 2 Then
                            itc_taxable = itc_taxable
                        Else
                            itc_taxable = itc_taxable + total_tax_on_tax
                        End If
                        ' lessperonamt lowers the base by that percent. Example: 1000 with 30
                        ' gives 700.
                        If it_lessperamt3 <> 0 Then
                            itc_taxable = itc_taxable - itc_taxable * it_lessperamt3 / 100
                        End If
                        ' totalty_addl_cess and tot_itc_amt_adj are never set here, so these two
                        ' adjustments only apply if something else assigns them.
                        If totalty_addl_cess <> 0 Then
                            itc_taxable = itc_taxable + totalty_addl_cess * it_qty
                        End If
                        If tot_itc_amt_adj > 0 Then
                            cdiscount = cdiscount - cdiscount * tot_itc_amt_adj / 100
                        End If
                        ' tx_pc starts each component at 0. A taxsur 3 component therefore
                        ' contributes nothing to the row unless TAXINQTY later sets a per-unit
                        ' amount.
                        tx_pc = 0
                        ' Each component restarts from the line base in itc_taxable. Only
                        ' total_tax_on_tax and total_tax carry earlier components forward.
                        it_tax_amount_base1 = itc_taxable
                        calculated_tax_amount = it_tax_amount_base1
                        ' Components with a negative percent are skipped completely, including the
                        ' slot accumulation below.
                        If Val(dtitemtax.Rows(it_chk).Item("percent")) >= 0 Then
                            ' taxsur 2 taxes the tax itself. Its base becomes the running
                            ' total_tax, or, with calculateon 2, the first running tax captured in
                            ' total_tax_on_taxfree.
                            If dtitemtax.Rows(it_chk).Item("taxsur") = 2 Then
                                If it_calculateon3 = 2 Then
                                    calculated_tax_amount = total_tax_on_taxfree
                                Else
                                    calculated_tax_amount = total_tax
                                End If
                            End If
                            ' With afterbefore 1 the discount is taken off before the percent is
                            ' applied; otherwise the full amount is taxed. Example: base 1000,
                            ' discount 50, 9% gives 85.50 against 90.00.
                            If dtitemtax.Rows(it_chk).Item("afterbefore") = 1 Then
                                ' taxsur 3 components go to tot_sur and reduce
                                ' it_tax_amount_base1. tx_pc stays 0, so they add nothing to this
                                ' row's columns.
                                If dtitemtax.Rows(it_chk).Item("taxsur") = 3 Then
                                    tot_sur = total_tax - tot_sur + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    it_tax_amount_base = it_tax_amount_base + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    it_tax_amount_base1 = it_tax_amount_base1 - (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                Else
                                    total_tax = total_tax - tot_sur + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    total_tax_on_tax = total_tax_on_tax + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    ' tx_pc is this component's tax and txblamt1 the base it was
                                    ' charged on. Only these two values reach the row. Example:
                                    ' base 1000, discount 50 and 9% give tx_pc 85.50 and txblamt1
                                    ' 950.
                                    tx_pc = (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    it_tax_amount_base1 = it_tax_amount_base1 + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    txblamt1 = calculated_tax_amount - cdiscount
                                End If
                            Else
                                If dtitemtax.Rows(it_chk).Item("taxsur") = 3 Then
                                    tot_sur = total_tax - tot_sur + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    it_tax_amount_base = it_tax_amount_base + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    it_tax_amount_base1 = it_tax_amount_base1 - (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                Else
                                    ' Without the discount step the whole base is taxed. Example:
                                    ' base 1000 at 9% gives tx_pc 90 and txblamt1 1000.
                                    total_tax = total_tax - tot_sur + calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    total_tax_on_tax = total_tax_on_tax + calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    tx_pc = calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    it_tax_amount_base1 = it_tax_amount_base1 + calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    txblamt1 = calculated_tax_amount
                                End If
                            End If
                            ' Keeps the first non-zero running tax for later taxsur 2 components
                            ' that use calculateon 2.
                            If total_tax_on_taxfree = 0 Then total_tax_on_taxfree = total_tax_on_tax
                            If dtitemtax.Rows(it_chk).Item("taxsur") = 1 Then
                                calculated_tax_amount = it_tax_amount_base1
                            Else
                                If dtitemtax.Rows(it_chk).Item("taxsur") = 3 Then
                                    calculated_tax_amount = it_tax_amount_base1
                                End If
                            End If
                            taxinqty = 0
                            ' When TAXINQTY is set, the percent-based tax is replaced by a fixed
                            ' amount per billed unit, and free quantity is not counted. Example:
                            ' 10 units at 2.5 gives 25.00.
                            taxinqty = IIf(IsDBNull(dtitemtax.Rows(it_chk).Item("TAXINQTY")), 0, dtitemtax.Rows(it_chk).Item("TAXINQTY"))
                            If taxinqty > 0 Then
                                tx_pc = 0
                                ' Only tx_pc is replaced. txblamt1 is left as the percent path set
                                ' it, so the taxable value still counts the line's amount.
                                tx_pc = it_qty * dtitemtax.Rows(it_chk).Item("TAXINQTY")
                            End If
                            qty_1 = 0
                            ' iec restarts at 1 for each component and steps once per dtsrv row,
                            ' so at each test it equals that row's 1-based position.
                            iec = 1
                            it_code_c1 = 0
                            ' Only tax components whose account appears in dtsrv (accounttype 20)
                            ' count toward the row. iec is the 1-based position of that account in
                            ' dtsrv's pcode order. The same tax lines always land in the same
                            ' slot, and a component with any other account type adds nothing to
                            ' the row.
                            For it_code_c1 = 0 To dtsrv.Rows.Count - 1
                                ' The component is matched to dtsrv by account name, not by code,
                                ' and each dtsrv row with an equal pname adds the component once.
                                If dtitemtax.Rows(it_chk).Item("tx") = dtsrv.Rows(it_code_c1).Item("pname") Then
                                    ' GSTTYPE picks the column. 0 goes to the state total, 1 to
                                    ' integrated, 2 to central and 4 to cess. The <> "" test is
                                    ' needed because Val("") is also 0, so an empty GSTTYPE would
                                    ' otherwise be counted as state tax. An empty GSTTYPE adds no
                                    ' tax at all.
                                    If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 0 And dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString <> "" Then
                                        ' Each component amount is rounded to 2 decimals before
                                        ' adding, so a row total equals the sum of its rounded
                                        ' line amounts. Example: 4.4449 is added as 4.44.
                                        totalSGST1 = totalSGST1 + Format(Val(tx_pc), "########0.00")
                                        totalSGST = totalSGST + Format(Val(tx_pc), "########0.00")
                                    Else
                                        If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 1 Then
                                            ' Integrated tax is added to both the group's and the
                                            ' run's integrated totals, rounded to 2 decimals like
                                            ' the state amount above.
                                            totalIGST1 = totalIGST1 + Format(Val(tx_pc), "########0.00")
                                            totalIGST = totalIGST + Format(Val(tx_pc), "########0.00")
                                            ' The rate column comes from this row's rateoftax, not
                                            ' from the component. Integrated is shown as is,
                                            ' central is doubled because the state half carries
                                            ' the same rate (9 shown as 18), and cess is added on
                                            ' top of whatever rate was set before it.
                                            itc_taxper = Val(dt1_party.Rows(i).Item("rateoftax"))
                                        Else
                                            If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 2 Then
                                                totalCGST1 = totalCGST1 + Format(Val(tx_pc), "########0.00")
                                                totalCGST = totalCGST + Format(Val(tx_pc), "########0.00")
                                                itc_taxper = Val(dt1_party.Rows(i).Item("rateoftax")) * 2
                                            Else
                                                If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 4 Then
                                                    totalSCESS1 = totalSCESS1 + Format(Val(tx_pc), "########0.00")
                                                    totalCESS = totalCESS + Format(Val(tx_pc), "########0.00")
                                                    itc_taxper = itc_taxper + Val(dt1_party.Rows(i).Item("rateoftax"))
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' The slot arrays gather tax and taxable amounts per matched
                                    ' account alongside the row totals. The row columns are
                                    ' written from the totals, not from these slots.
                                    pttotIGST(iec) = Val(pttotIGST(iec)) + Format(Val(tx_pc), "########0.00")
                                    ' Taxable value is added only for central (2), integrated (1)
                                    ' or empty-type components, never for state (0) or cess (4). A
                                    ' central/state pair is therefore counted once. Example: 1000
                                    ' at 9% + 9% gives taxable 1000, central 90, state 90, not
                                    ' taxable 2000.
                                    If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 0 And dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString <> "" Then
                                        itc_taxable_amt = itc_taxable_amt + 0
                                    Else
                                        If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 2 Then
                                            itc_taxable_amt = itc_taxable_amt + Val(txblamt1)
                                        Else
                                            If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 4 Then
                                                itc_taxable_amt = itc_taxable_amt + 0
                                            Else
                                                ' Any gsttype other than 0, 2 and 4, including 1 and
                                                ' an empty value, adds the component's taxable base.
                                                ' Example: an integrated 18% component on 1000 adds
                                                ' 1000 to the taxable value.
                                                itc_taxable_amt = itc_taxable_amt + Val(txblamt1)
                                            End If
                                        End If
                                    End If
                                    pttotSGST(iec) = Val(pttotSGST(iec)) + Format(Val(txblamt1), "########0.00")
                                    ' These two slots take the line's own stored amount less its
                                    ' stored discount, not the base computed by the component
                                    ' steps.
                                    pttotCHRPVAL168(iec) = Val(pttotCHRPVAL168(iec)) + (dtpurchase.Rows(k8).Item("amount2") - dtpurchase.Rows(k8).Item("discount2"))
                                    pttotCGST(iec) = Val(pttotCGST(iec)) + Format(Val(tx_pc), "########0.00")
                                    pttotCESS(iec) = Val(pttotCESS(iec)) + Format(Val(txblamt1), "########0.00")
                                    pttotADJTAX(iec) = Val(pttotADJTAX(iec)) + (dtpurchase.Rows(k8).Item("amount2") - dtpurchase.Rows(k8).Item("discount2"))
                                End If
                                ' iec advances for every dtsrv row, matched or not, which keeps
                                ' each slot tied to the row's position in dtsrv.
                                iec = iec + 1
                            Next
                        End If
                    Next
                Next
                dt_no = cdnt
                dt_sno = 1
                increment = dt_sno
                ' Netting runs after all purchase lines, so the row's totals hold the purchase
                ' figures first and the note amounts are then taken off them.
                If lcr Or lcrall Then
                    totgrsamt1 = 0
                    totgrsamt2 = 0
                    k8 = 0
                    ' Netting reuses the purchase tax steps on the note lines but subtracts each
                    ' tax and taxable amount from the row.
                    For k8 = 0 To dbtdetail.Rows.Count - 1
                        gross_amount = dbtdetail.Rows(k8).Item("amount2")
                        cdiscount = dbtdetail.Rows(k8).Item("discount2")
                        total_tax = 0
                        ittax1 = dbtdetail.Rows(k8).Item("taxtype")
                        it_qty = dbtdetail.Rows(k8).Item("quantity2")
                        it_free_qty = dbtdetail.Rows(k8).Item("quantityfree2")
                        ' rate1 is read first but is replaced by the call below and, for some
                        ' statuses, replaced again after that.
                        it_purchase_rate1 = dbtdetail.Rows(k8).Item("rate1")
                        it_dis = dbtdetail.Rows(k8).Item("discountper")
                        regmrp = dbtdetail.Rows(k8).Item("mrp")
                        tottrade_adj = dbtdetail.Rows(k8).Item("disfornet2") + dbtdetail.Rows(k8).Item("discountrs2")
                        dtitemtax = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(ittax1)), "'", "''") & "' order by orderby", asCon)
                        it_org_rate1 = 0
                        If Not IsDBNull(dbtdetail.Rows(k8).Item("orgrate")) Then it_org_rate1 = Val(dbtdetail.Rows(k8).Item("orgrate"))
                        ' The rate is first passed through MR_GetSaleRate with the tax rows. The
                        ' status checks below can then replace it.
                        it_purchase_rate1 = MR_GetSaleRate(it_org_rate1, dbtdetail.Rows(k8).Item("rate"), dtitemtax)
                        ' Status F, B or E lines take their rate from the scheme text. Any other
                        ' status except P keeps the value returned by MR_GetSaleRate.
                        If dbtdetail.Rows(k8).Item("status") = "F" Or dbtdetail.Rows(k8).Item("status") = "B" Or dbtdetail.Rows(k8).Item("status") = "E" Then
                            scheme1 = dbtdetail.Rows(k8).Item("scheme")
                            ' With an empty scheme or no plus sign, the full rate1 is used.
                            ' Example: rate1 120 and quantity 12 give mk_rate 1440, which the
                            ' division below turns back into 120 per unit.
                            If scheme1 = "" Or InStr(scheme1, "+") = 0 Then
                                mk_rate = dbtdetail.Rows(k8).Item("rate1") * dbtdetail.Rows(k8).Item("quantity2")
                            Else
                                ' A scheme "a+b" scales the rate by a / (a + b). Example: scheme
                                ' "10+2", rate1 120, quantity 12 gives mk_rate 1200 and a per-unit
                                ' rate of 100. An empty scheme keeps rate1 × quantity.
                                mk_plus = InStr(scheme1, "+")
                                mk_len = Len(LTrim(RTrim(scheme1)))
                                ' mk_first is the text before the plus and mk_second the text
                                ' after it, each read with Val, so stray text after a number is
                                ' ignored. Example: "10+2" gives 10 and 2.
                                mk_first = Val(Mid(scheme1, 1, mk_plus - 1))
                                mk_second = Val(Mid(scheme1, mk_plus + 1, mk_len))
                                mk_total = mk_first + mk_second
                                mk_rate = 0
                                ' A scheme whose two numbers add to 0 leaves mk_rate at 0, which
                                ' makes the line's rate 0 for any non-zero quantity.
                                If mk_total > 0 Then mk_rate = ((mk_first * dbtdetail.Rows(k8).Item("rate1")) / mk_total) * dbtdetail.Rows(k8).Item("quantity2")
                            End If
                            ' The division turns the scheme total back into a per-unit rate,
                            ' because the tax steps below multiply by quantity again.
                            it_purchase_rate1 = mk_rate / dbtdetail.Rows(k8).Item("quantity2")
                        Else
                            ' For status P only the difference rate2 − rate1 is taxed.
                            If dbtdetail.Rows(k8).Item("status") = "P" Then
                                it_purchase_rate1 = dbtdetail.Rows(k8).Item("rate2") - dbtdetail.Rows(k8).Item("rate1")
                            End If
                        End If
                        itgstpayc = 0
                        txblamt1 = 0
                        amount_short_form = 0
                        itemwiseservice = 0
                        calculated_tax_amount = 0
                        total_tax_on_tax = 0
                        total_tax = 0
                        itc_taxable = 0
                        tottaxon = 0
                        it_chk = 0
                        txblamt1 = 0
                        amount_short_form = 0
                        itemwiseservice = 0
                        calculated_tax_amount = 0
                        total_tax_on_tax = 0
                        total_tax_on_taxfree = 0
                        total_tax = 0
                        itc_taxable = 0
                        tottaxon = 0
                        calculated_tax_amount2 = 0
                        ' The component steps repeat the purchase loop unchanged. Only the way
                        ' each result reaches the row differs: amounts are taken off instead of
                        ' added.
                        For it_chk = 0 To Val(dtitemtax.Rows.Count - 1)
                            change = 0
                            tottaxon = tottaxon + total_tax_on_tax
                            it_sur3 = dtitemtax.Rows(it_chk).Item("taxsur")
                            it_perform3 = dtitemtax.Rows(it_chk).Item("afterbefore")
                            it_onratefree3 = dtitemtax.Rows(it_chk).Item("taxonrate")
                            it_onratefree_free3 = dtitemtax.Rows(it_chk).Item("taxonfree")
                            it_calculateon3 = dtitemtax.Rows(it_chk).Item("calculateon")
                            it_lessperamt3 = dtitemtax.Rows(it_chk).Item("lessperonamt")
                            If it_onratefree3 = 1 Then
                                If it_onratefree_free3 = 0 Then
                                    itc_taxable = it_purchase_rate1 * it_qty
                                    namount = it_purchase_rate1 * it_qty
                                Else
                                    If Not nofree Then
                                        itc_taxable = it_purchase_rate1 * (it_qty + it_free_qty)
                                        namount = it_purchase_rate1 * (it_qty + it_free_qty)
                                    Else
                                        itc_taxable = it_purchase_rate1 * it_qty
                                        namount = it_purchase_rate1 * it_qty
                                    End If
                                End If
                                If tottrade > 0 Then
                                    cdiscount = tottrade
                                Else
                                    cdiscount = Format(namount * it_dis / 100, "##########0.00")
                                End If
                                If tottrade_adj > 0 Then
                                    cdiscount = cdiscount + tottrade_adj
                                End If
                            Else
                                If it_onratefree3 = 2 Then
                                    If it_onratefree_free3 = 0 Then
                                        itc_taxable = regmrp * it_qty
                                    Else
                                        If nofree Then
                                            itc_taxable = regmrp * it_qty
                                        Else
                                            itc_taxable = regmrp * (it_qty + it_free_qty)
                                        End If
                                    End If
                                    cdiscount = 0
                                Else
                                    If it_onratefree3 = 3 Then
                                        If it_onratefree_free3 = 0 Then
                                            itc_taxable = 100 / (100 + Val(dtitemtax.Rows(it_chk).Item("percent"))) * regmrp * it_qty
                                        Else
                                            If nofree Then
                                                itc_taxable = 100 / (100 + Val(dtitemtax.Rows(it_chk).Item("percent"))) * regmrp * it_qty
                                            Else
                                                itc_taxable = 100 / (100 + Val(dtitemtax.Rows(it_chk).Item("percent"))) * regmrp * (it_qty + it_free_qty)
                                            End If
                                        End If
                                        cdiscount = 0
                                    End If
                                End If
                            End If
                            If it_calculateon3 = 2 Then
                                itc_taxable = itc_taxable
                            Else
                                itc_taxable = itc_taxable + total_tax_on_tax
                            End If
                            If it_lessperamt3 <> 0 Then
                                itc_taxable = itc_taxable - itc_taxable * it_lessperamt3 / 100
                            End If
                            If totalty_addl_cess <> 0 Then
                                itc_taxable = itc_taxable + totalty_addl_cess * it_qty
                            End If
                            If tot_itc_amt_adj > 0 Then
                                cdiscount = cdiscount - cdiscount * tot_itc_amt_adj / 100
                            End If
                            tx_pc = 0
                            it_tax_amount_base1 = itc_taxable
                            calculated_tax_amount = it_tax_amount_base1
                            If Val(dtitemtax.Rows(it_chk).Item("percent")) >= 0 Then
                                If dtitemtax.Rows(it_chk).Item("taxsur") = 2 Then
                                    If it_calculateon3 = 2 Then
                                        calculated_tax_amount = total_tax_on_taxfree
                                    Else
                                        calculated_tax_amount = total_tax
                                    End If
                                End If
                                If dtitemtax.Rows(it_chk).Item("afterbefore") = 1 Then
                                    If dtitemtax.Rows(it_chk).Item("taxsur") = 3 Then
                                        tot_sur = total_tax - tot_sur + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        it_tax_amount_base = it_tax_amount_base + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        it_tax_amount_base1 = it_tax_amount_base1 - (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    Else
                                        total_tax = total_tax - tot_sur + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        total_tax_on_tax = total_tax_on_tax + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        tx_pc = (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        it_tax_amount_base1 = it_tax_amount_base1 + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        txblamt1 = calculated_tax_amount - cdiscount
                                    End If
                                Else
                                    If dtitemtax.Rows(it_chk).Item("taxsur") = 3 Then
                                        tot_sur = total_tax - tot_sur + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        it_tax_amount_base = it_tax_amount_base + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        it_tax_amount_base1 = it_tax_amount_base1 - (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                    Else
                                        total_tax = total_tax - tot_sur + calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        total_tax_on_tax = total_tax_on_tax + calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        tx_pc = calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        it_tax_amount_base1 = it_tax_amount_base1 + calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                        txblamt1 = calculated_tax_amount
                                    End If
                                End If
                                If total_tax_on_taxfree = 0 Then total_tax_on_taxfree = total_tax_on_tax
                                If dtitemtax.Rows(it_chk).Item("taxsur") = 1 Then
                                    calculated_tax_amount = it_tax_amount_base1
                                Else
                                    If dtitemtax.Rows(it_chk).Item("taxsur") = 3 Then
                                        calculated_tax_amount = it_tax_amount_base1
                                    End If
                                End If
                                taxinqty = 0
                                taxinqty = IIf(IsDBNull(dtitemtax.Rows(it_chk).Item("TAXINQTY")), 0, dtitemtax.Rows(it_chk).Item("TAXINQTY"))
                                If taxinqty > 0 Then
                                    tx_pc = 0
                                    tx_pc = it_qty * dtitemtax.Rows(it_chk).Item("TAXINQTY")
                                End If
                                qty_1 = 0
                                iec = 1
                                it_code_c1 = 0
                                ' Matching and slot numbering work as in the purchase loop, so a
                                ' note component lands in the same slot as the purchase component
                                ' of that account.
                                For it_code_c1 = 0 To dtsrv.Rows.Count - 1
                                    If dtitemtax.Rows(it_chk).Item("tx") = dtsrv.Rows(it_code_c1).Item("pname") Then
                                        If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 0 And dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString <> "" Then
                                            ' Same GSTTYPE mapping as for purchases, with the sign
                                            ' reversed.
                                            totalSGST1 = totalSGST1 - Format(Val(tx_pc), "########0.00")
                                            totalSGST = totalSGST - Format(Val(tx_pc), "########0.00")
                                        Else
                                            If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 1 Then
                                                totalIGST1 = totalIGST1 - Format(Val(tx_pc), "########0.00")
                                                totalIGST = totalIGST - Format(Val(tx_pc), "########0.00")
                                            Else
                                                If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 2 Then
                                                    totalCGST1 = totalCGST1 - Format(Val(tx_pc), "########0.00")
                                                    totalCGST = totalCGST - Format(Val(tx_pc), "########0.00")
                                                Else
                                                    If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 4 Then
                                                        totalSCESS1 = totalSCESS1 - Format(Val(tx_pc), "########0.00")
                                                        totalCESS = totalCESS - Format(Val(tx_pc), "########0.00")
                                                    End If
                                                End If
                                            End If
                                        End If
                                        pttotIGST(iec) = Val(pttotIGST(iec)) + Format(Val(tx_pc), "########0.00")
                                        ' The taxable value is reduced under the same gsttype
                                        ' rule, so a central/state pair reduces it once. Example:
                                        ' a credit line of 200 at 9% plus 9%, without discount,
                                        ' takes 200 off the taxable value and 18 off each of
                                        ' central and state.
                                        If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 0 And dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString <> "" Then
                                            itc_taxable_amt = itc_taxable_amt - 0
                                        Else
                                            If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 2 Then
                                                itc_taxable_amt = itc_taxable_amt - Val(txblamt1)
                                            Else
                                                If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 4 Then
                                                    itc_taxable_amt = itc_taxable_amt - 0
                                                Else
                                                    itc_taxable_amt = itc_taxable_amt - Val(txblamt1)
                                                End If
                                            End If
                                        End If
                                    End If
                                    iec = iec + 1
                                Next
                            End If
                        Next
                    Next
                End If
                ' Column layout: 2 unit, 3 quantity, 4 taxable value, 5 rate, 6 central, 7 state,
                ' 8 integrated, 9 cess.
                drw(5) = Format(Val(itc_taxper), "########0.00")
                drw(6) = Format(Val(totalCGST1), "########0.00")
                drw(7) = Format(Val(totalSGST1), "########0.00")
                drw(9) = Format(Val(totalSCESS1), "########0.00")
                drw(8) = Format(Val(totalIGST1), "########0.00")
                ' Format returns text, so columns 4 to 9 receive strings with two decimals rather
                ' than numbers. Val is applied first, so an empty total is written as 0.00.
                drw(4) = Format(Val(itc_taxable_amt), "########0.00")
                ' totaltaxval collects each written row's taxable value, taken after netting, for
                ' the header row.
                totaltaxval += Val(itc_taxable_amt)
                ' grandtotaltax is taxable value plus all four tax columns of every row written.
                grandtotaltax += Val(itc_taxable_amt) + Val(totalCGST1) + Val(totalSGST1) + Val(totalIGST1) + Val(totalSCESS1)
                totasst += itc_taxable_amt
                totadj += adjamt
                ' itc_taxable_amt accumulates across all lines of one row and must be cleared
                ' before the next group.
                itc_taxable_amt = 0
                adjamt = 0
                ' Rows are appended in the order of dt1_party, that is by group and then by
                ' rateoftax2.
                dtMain.Rows.Add(drw)
                rowcount = rowcount + 1
            Else
                ' A group with no purchase or transfer quantity produces a row only when netting
                ' is on and debit notes for it exist. Without either flag the group is skipped and
                ' writes nothing.
                If lcr Or lcrall Then
                    If lcrall Then
                        ' This branch handles groups that have no purchase or transfer quantity
                        ' but do have debit notes. Unlike the main branch, these debit lines are
                        ' not filtered by tax name, so every tax type in the group is included.
                        dttrqty = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from debitdetail where creditno in (select debit.creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) ", asCon)
                    Else
                        If lcr Then
                            ' Same registered/unregistered test as for credit notes, but debit
                            ' lines link to a purchase by sno instead of a sale by invno.
                            dttrqty = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from debitdetail where creditno in (select distinct debit.creditno from ((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join purchase on debitdetail.retinvno=purchase.sno )left join party on debit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCOM.Rows(0).Item("STATECODE") & "',purchase.gross >" & expamt & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) ", asCon)
                        End If
                    End If
                    ' Reaching this branch means the purchase sums were all zero, so after these
                    ' additions the totals hold the debit note figures alone.
                    If Not IsDBNull(dttrqty.Rows(0).Item("ss").ToString) Then totqty1 = totqty1 + Val(dttrqty.Rows(0).Item("ss").ToString)
                    If Not IsDBNull(dttrqty.Rows(0).Item("ssfree").ToString) Then totqty2 = totqty2 + Val(dttrqty.Rows(0).Item("ssfree").ToString)
                    If Not IsDBNull(dttrqty.Rows(0).Item("ssrepl").ToString) Then totqty3 = totqty3 + Val(dttrqty.Rows(0).Item("ssrepl").ToString)
                    If Not IsDBNull(dttrqty.Rows(0).Item("SSS").ToString) Then totscessval = totscessval + Val(dttrqty.Rows(0).Item("SSS").ToString)
                    If Not IsDBNull(dttrqty.Rows(0).Item("sssdis").ToString) Then totitcssval = totitcssval + Val(dttrqty.Rows(0).Item("sssdis").ToString)
                    If Not IsDBNull(dttrqty.Rows(0).Item("esssfree").ToString) Then fordifference = fordifference + Val(dttrqty.Rows(0).Item("esssfree").ToString)
                    ' As in the main branch, a row is written only when some quantity is positive.
                    ' Here the debit notes' own quantity decides this.
                    If totqty1 > 0 Or totqty2 > 0 Or totqty3 > 0 Then
                        drw = dtMain.NewRow
                        drw(0) = If(dt1_party.Rows(i).Item("ProdPack").ToString = "Blank", "", dt1_party.Rows(i).Item("ProdPack"))
                        ' The unit lookup runs over all debit lines of the group in the period
                        ' without the tax name filter, so the unit can come from a line of another
                        ' tax name.
                        iql = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN product ON debitdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and debitdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                        dtItem = pmsFillTable(iql, asCon)
                        iql = "SELECT  sum(debitdetail.amount) AS gross from (debit left join debitdetail on debit.creditno=debitdetail.creditno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) and debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        dtrate = pmsFillTable(iql, asCon)
                        drw(2) = findstr(dtItem.Rows(0).Item("unitname").ToString)
                        ' The quantity shown is the debit quantity itself. With no purchase
                        ' quantity for this group there is nothing to net it against.
                        If totqty1 > 0 Then
                            If Not Int(totqty1) - totqty1 = 0 Then totqty1 = Val(totqty1)
                            drw(3) = Format(totqty1, "########0.0")
                            totaltotalqty = totaltotalqty + totqty1
                        Else
                            drw(3) = 0
                        End If
                        DCN1 = 0
                        CRN1 = 0
                        cdnt = 7
                        itgstpayc = 0
                        col4chrc20 = 0
                        ' These columns keep their table names: amount, quantity, quantityfree,
                        ' disfornet and discountrs. The loop below reads them by those names
                        ' instead of the aliased names used in the main branch.
                        If lcrall Then
                            ' With lcrall, every debit line of the group in the period is taken,
                            ' whatever its party or linked purchase.
                            iql = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from debitdetail where creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                            dbtdetail = pmsFillTable(iql, asCon)
                        Else
                            If lcr Then
                                iql = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from debitdetail where creditno in (select distinct debit.creditno from ((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join purchase on debitdetail.retinvno=purchase.sno)left join party on debit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCOM.Rows(0).Item("STATECODE") & "',purchase.gross >" & expamt & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & prods & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tx_qur & " " & tx_qur1 & " " & tx_qur2 & "  or product.gstProdCategory is null )) "
                                dbtdetail = pmsFillTable(iql, asCon)
                            End If
                        End If
                        dt_no = cdnt
                        dt_sno = 1
                        increment = dt_sno
                        If lcr Or lcrall Then
                            totgrsamt1 = 0
                            totgrsamt2 = 0
                            k8 = 0
                            ' Here the debit amounts are subtracted from a row that starts at
                            ' zero, so the row comes out negative. Example: a debit line with
                            ' taxable 500 at 9% + 9% gives taxable -500, central -45 and state
                            ' -45.
                            For k8 = 0 To dbtdetail.Rows.Count - 1
                                gross_amount = dbtdetail.Rows(k8).Item("amount")
                                cdiscount = dbtdetail.Rows(k8).Item("discount")
                                total_tax = 0
                                ittax1 = dbtdetail.Rows(k8).Item("taxtype")
                                it_qty = dbtdetail.Rows(k8).Item("quantity")
                                it_free_qty = dbtdetail.Rows(k8).Item("quantityfree")
                                it_purchase_rate1 = dbtdetail.Rows(k8).Item("rate1")
                                it_dis = dbtdetail.Rows(k8).Item("discountper")
                                regmrp = dbtdetail.Rows(k8).Item("mrp")
                                tottrade_adj = dbtdetail.Rows(k8).Item("disfornet") + dbtdetail.Rows(k8).Item("discountrs")
                                dtitemtax = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(ittax1)), "'", "''") & "' order by orderby", asCon)
                                it_org_rate1 = 0
                                If Not IsDBNull(dbtdetail.Rows(k8).Item("orgrate")) Then it_org_rate1 = Val(dbtdetail.Rows(k8).Item("orgrate"))
                                it_purchase_rate1 = MR_GetSaleRate(it_org_rate1, dbtdetail.Rows(k8).Item("rate"), dtitemtax)
                                ' Status handling is the same as in the main branch's netting: a
                                ' scheme ratio for F, B and E, and the rate2 − rate1 difference
                                ' for P.
                                If dbtdetail.Rows(k8).Item("status") = "F" Or dbtdetail.Rows(k8).Item("status") = "B" Or dbtdetail.Rows(k8).Item("status") = "E" Then
                                    scheme1 = dbtdetail.Rows(k8).Item("scheme")
                                    If scheme1 = "" Or InStr(scheme1, "+") = 0 Then
                                        mk_rate = dbtdetail.Rows(k8).Item("rate1") * dbtdetail.Rows(k8).Item("quantity")
                                    Else
                                        mk_plus = InStr(scheme1, "+")
                                        mk_len = Len(LTrim(RTrim(scheme1)))
                                        mk_first = Val(Mid(scheme1, 1, mk_plus - 1))
                                        mk_second = Val(Mid(scheme1, mk_plus + 1, mk_len))
                                        mk_total = mk_first + mk_second
                                        mk_rate = 0
                                        If mk_total > 0 Then mk_rate = ((mk_first * dbtdetail.Rows(k8).Item("rate1")) / mk_total) * dbtdetail.Rows(k8).Item("quantity")
                                    End If
                                    it_purchase_rate1 = mk_rate / dbtdetail.Rows(k8).Item("quantity")
                                Else
                                    If dbtdetail.Rows(k8).Item("status") = "P" Then
                                        it_purchase_rate1 = dbtdetail.Rows(k8).Item("rate2") - dbtdetail.Rows(k8).Item("rate1")
                                    End If
                                End If
                                itgstpayc = 0
                                txblamt1 = 0
                                amount_short_form = 0
                                itemwiseservice = 0
                                calculated_tax_amount = 0
                                total_tax_on_tax = 0
                                total_tax = 0
                                itc_taxable = 0
                                tottaxon = 0
                                it_chk = 0
                                txblamt1 = 0
                                amount_short_form = 0
                                itemwiseservice = 0
                                calculated_tax_amount = 0
                                total_tax_on_tax = 0
                                total_tax_on_taxfree = 0
                                total_tax = 0
                                itc_taxable = 0
                                tottaxon = 0
                                calculated_tax_amount2 = 0
                                ' These are the same component steps as above. The results are
                                ' subtracted from a row whose totals were cleared at the top of
                                ' the loop.
                                For it_chk = 0 To Val(dtitemtax.Rows.Count - 1)
                                    change = 0
                                    tottaxon = tottaxon + total_tax_on_tax
                                    it_sur3 = dtitemtax.Rows(it_chk).Item("taxsur")
                                    it_perform3 = dtitemtax.Rows(it_chk).Item("afterbefore")
                                    it_onratefree3 = dtitemtax.Rows(it_chk).Item("taxonrate")
                                    it_onratefree_free3 = dtitemtax.Rows(it_chk).Item("taxonfree")
                                    it_calculateon3 = dtitemtax.Rows(it_chk).Item("calculateon")
                                    it_lessperamt3 = dtitemtax.Rows(it_chk).Item("lessperonamt")
                                    If it_onratefree3 = 1 Then
                                        If it_onratefree_free3 = 0 Then
                                            itc_taxable = it_purchase_rate1 * it_qty
                                            namount = it_purchase_rate1 * it_qty
                                        Else
                                            If Not nofree Then
                                                itc_taxable = it_purchase_rate1 * (it_qty + it_free_qty)
                                                namount = it_purchase_rate1 * (it_qty + it_free_qty)
                                            Else
                                                itc_taxable = it_purchase_rate1 * it_qty
                                                namount = it_purchase_rate1 * it_qty
                                            End If
                                        End If
                                        If tottrade > 0 Then
                                            cdiscount = tottrade
                                        Else
                                            cdiscount = Format(namount * it_dis / 100, "##########0.00")
                                        End If
                                        If tottrade_adj > 0 Then
                                            cdiscount = cdiscount + tottrade_adj
                                        End If
                                    Else
                                        If it_onratefree3 = 2 Then
                                            If it_onratefree_free3 = 0 Then
                                                itc_taxable = regmrp * it_qty
                                            Else
                                                If nofree Then
                                                    itc_taxable = regmrp * it_qty
                                                Else
                                                    itc_taxable = regmrp * (it_qty + it_free_qty)
                                                End If
                                            End If
                                            cdiscount = 0
                                        Else
                                            If it_onratefree3 = 3 Then
                                                If it_onratefree_free3 = 0 Then
                                                    itc_taxable = 100 / (100 + Val(dtitemtax.Rows(it_chk).Item("percent"))) * regmrp * it_qty
                                                Else
                                                    If nofree Then
                                                        itc_taxable = 100 / (100 + Val(dtitemtax.Rows(it_chk).Item("percent"))) * regmrp * it_qty
                                                    Else
                                                        itc_taxable = 100 / (100 + Val(dtitemtax.Rows(it_chk).Item("percent"))) * regmrp * (it_qty + it_free_qty)
                                                    End If
                                                End If
                                                cdiscount = 0
                                            End If
                                        End If
                                    End If
                                    If it_calculateon3 = 2 Then
                                        itc_taxable = itc_taxable
                                    Else
                                        itc_taxable = itc_taxable + total_tax_on_tax
                                    End If
                                    If it_lessperamt3 <> 0 Then
                                        itc_taxable = itc_taxable - itc_taxable * it_lessperamt3 / 100
                                    End If
                                    If totalty_addl_cess <> 0 Then
                                        itc_taxable = itc_taxable + totalty_addl_cess * it_qty
                                    End If
                                    If tot_itc_amt_adj > 0 Then
                                        cdiscount = cdiscount - cdiscount * tot_itc_amt_adj / 100
                                    End If
                                    tx_pc = 0
                                    it_tax_amount_base1 = itc_taxable
                                    calculated_tax_amount = it_tax_amount_base1
                                    If Val(dtitemtax.Rows(it_chk).Item("percent")) >= 0 Then
                                        If dtitemtax.Rows(it_chk).Item("taxsur") = 2 Then
                                            If it_calculateon3 = 2 Then
                                                calculated_tax_amount = total_tax_on_taxfree
                                            Else
                                                calculated_tax_amount = total_tax
                                            End If
                                        End If
                                        If dtitemtax.Rows(it_chk).Item("afterbefore") = 1 Then
                                            If dtitemtax.Rows(it_chk).Item("taxsur") = 3 Then
                                                tot_sur = total_tax - tot_sur + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                it_tax_amount_base = it_tax_amount_base + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                it_tax_amount_base1 = it_tax_amount_base1 - (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                            Else
                                                total_tax = total_tax - tot_sur + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                total_tax_on_tax = total_tax_on_tax + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                tx_pc = (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                it_tax_amount_base1 = it_tax_amount_base1 + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                txblamt1 = calculated_tax_amount - cdiscount
                                            End If
                                        Else
                                            If dtitemtax.Rows(it_chk).Item("taxsur") = 3 Then
                                                tot_sur = total_tax - tot_sur + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                it_tax_amount_base = it_tax_amount_base + (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                it_tax_amount_base1 = it_tax_amount_base1 - (calculated_tax_amount - cdiscount) * dtitemtax.Rows(it_chk).Item("percent") / 100
                                            Else
                                                total_tax = total_tax - tot_sur + calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                total_tax_on_tax = total_tax_on_tax + calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                tx_pc = calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                it_tax_amount_base1 = it_tax_amount_base1 + calculated_tax_amount * dtitemtax.Rows(it_chk).Item("percent") / 100
                                                txblamt1 = calculated_tax_amount
                                            End If
                                        End If
                                        If total_tax_on_taxfree = 0 Then total_tax_on_taxfree = total_tax_on_tax
                                        If dtitemtax.Rows(it_chk).Item("taxsur") = 1 Then
                                            calculated_tax_amount = it_tax_amount_base1
                                        Else
                                            If dtitemtax.Rows(it_chk).Item("taxsur") = 3 Then
                                                calculated_tax_amount = it_tax_amount_base1
                                            End If
                                        End If
                                        taxinqty = 0
                                        taxinqty = IIf(IsDBNull(dtitemtax.Rows(it_chk).Item("TAXINQTY")), 0, dtitemtax.Rows(it_chk).Item("TAXINQTY"))
                                        If taxinqty > 0 Then
                                            tx_pc = 0
                                            tx_pc = it_qty * dtitemtax.Rows(it_chk).Item("TAXINQTY")
                                        End If
                                        qty_1 = 0
                                        iec = 1
                                        it_code_c1 = 0
                                        For it_code_c1 = 0 To dtsrv.Rows.Count - 1
                                            ' As elsewhere, only components whose account name
                                            ' appears in dtsrv reach the row, and iec follows
                                            ' dtsrv's row position.
                                            If dtitemtax.Rows(it_chk).Item("tx") = dtsrv.Rows(it_code_c1).Item("pname") Then
                                                If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 0 And dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString <> "" Then
                                                    totalSGST1 = totalSGST1 - Format(Val(tx_pc), "########0.00")
                                                    totalSGST = totalSGST - Format(Val(tx_pc), "########0.00")
                                                Else
                                                    If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 1 Then
                                                        totalIGST1 = totalIGST1 - Format(Val(tx_pc), "########0.00")
                                                        totalIGST = totalIGST - Format(Val(tx_pc), "########0.00")
                                                        ' In this branch the rate column is also set while
                                                        ' netting. In the netting block of the main branch
                                                        ' it is left as the purchase lines set it.
                                                        itc_taxper = Val(dt1_party.Rows(i).Item("rateoftax"))
                                                    Else
                                                        If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 2 Then
                                                            totalCGST1 = totalCGST1 - Format(Val(tx_pc), "########0.00")
                                                            totalCGST = totalCGST - Format(Val(tx_pc), "########0.00")
                                                            itc_taxper = Val(dt1_party.Rows(i).Item("rateoftax")) * 2
                                                        Else
                                                            If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 4 Then
                                                                totalSCESS1 = totalSCESS1 - Format(Val(tx_pc), "########0.00")
                                                                totalCESS = totalCESS - Format(Val(tx_pc), "########0.00")
                                                                itc_taxper = itc_taxper + Val(dt1_party.Rows(i).Item("rateoftax"))
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                                pttotIGST(iec) = Val(pttotIGST(iec)) + Format(Val(tx_pc), "########0.00")
                                                If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 0 And dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString <> "" Then
                                                    itc_taxable_amt = itc_taxable_amt - 0
                                                Else
                                                    If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 2 Then
                                                        itc_taxable_amt = itc_taxable_amt - Val(txblamt1)
                                                    Else
                                                        If Val(dtitemtax.Rows(it_chk).Item("GSTTYPE").ToString) = 4 Then
                                                            itc_taxable_amt = itc_taxable_amt - 0
                                                        Else
                                                            itc_taxable_amt = itc_taxable_amt - Val(txblamt1)
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            iec = iec + 1
                                        Next
                                    End If
                                Next
                            Next
                        End If
                        ' Unlike the main branch, the rate here can only come from the debit
                        ' components matched just above, because itc_taxper was cleared for this
                        ' group.
                        drw(5) = Format(Val(itc_taxper), "########0.00")
                        drw(6) = Format(Val(totalCGST1), "########0.00")
                        drw(7) = Format(Val(totalSGST1), "########0.00")
                        drw(9) = Format(Val(totalSCESS1), "########0.00")
                        drw(8) = Format(Val(totalIGST1), "########0.00")
                        drw(4) = Format(Val(itc_taxable_amt), "########0.00")
                        ' A debit-only row lowers totaltaxval and grandtotaltax by its amounts, so
                        ' the header reflects the netting.
                        totaltaxval += Val(itc_taxable_amt)
                        grandtotaltax += Val(itc_taxable_amt) + Val(totalCGST1) + Val(totalSGST1) + Val(totalIGST1) + Val(totalSCESS1)
                        totasst += itc_taxable_amt
                        totadj += adjamt
                        itc_taxable_amt = 0
                        adjamt = 0
                        ' The row joins dtMain at the point where the loop meets its group,
                        ' between the rows written by the main branch.
                        dtMain.Rows.Add(drw)
                        rowcount = rowcount + 1
                    End If
                End If
            End If
        Next
        ssno9 = 0
        ' Counts distinct values in the group column across all rows, so data rows with the same
        ' group name count once. Three is taken off that count before it is stored in the header.
        dtsort = dtMain.DefaultView.ToTable(True, "Summary For HSN(12)")
        ' DefaultView applies any RowFilter already set on dtMain. The distinct count includes
        ' every row's value, header rows and empty group names alike. Example: 7 distinct values
        ' store 4 in the header.
        ssno9 = dtsort.Rows.Count
        ' Row 1 of dtMain is the header/totals row. dtMain must already hold at least two rows and
        ' a column named "Summary For HSN(12)" before this runs. Otherwise these assignments fail
        ' and, under On Error Resume Next, are silently skipped.
        dtMain.Rows(1).Item(0) = ssno9 - 3
        ' The header uses the run-wide totals. Netted notes have already been subtracted from
        ' these, so they can differ from adding up the visible rows only when rounding differs.
        dtMain.Rows(1).Item(4) = Format(totaltaxval, "#######0.00")
        ' Column 8 takes the run's integrated total, which matches the per-row integrated column.
        dtMain.Rows(1).Item(8) = Format(totalIGST, "#######0.00")
        ' Central and state totals go to columns 6 and 7, the same columns the rows use. Any
        ' netted note amounts are already subtracted.
        dtMain.Rows(1).Item(6) = Format(totalCGST, "#######0.00")
        dtMain.Rows(1).Item(7) = Format(totalSGST, "#######0.00")
        ' Cess goes to column 9 like the per-row cess. Column 5, the rate, gets no header value
        ' from this routine.
        dtMain.Rows(1).Item(9) = Format(totalCESS, "#######0.00")
    End Sub

End Module
