' Builds a reverse-charge inward-supplies grid with two sections: 4A for suppliers that have a
' GSTIN and 4B for suppliers without one. MR_RCM first loads lookup tables and rebuilds the shared
' temp table, which maps each tax plan name to its percent and GST type. It then builds SQL for
' purchase, voucher and journal reverse-charge detail lines, each joined to temp. For each section
' it runs one detail query and several count and sum queries over it, walks the sorted lines to
' fill one grid row per document and tax rate, and ends with a totals row. Voucher and journal
' lines are included only when their detail tables exist, and section 4A is filled only when both
' tables exist.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Clears and rebuilds dg's columns and rows on every call. Under On Error Resume Next, any
    ''' statement that raises an error is skipped, and the method carries on with whatever values
    ''' the variables already hold.
    ''' </summary>
    Private Sub MR_RCM(ByVal dg As DataGridView, Optional ByVal src As Integer = 0)
        On Error Resume Next
        Dim cn3 As New OleDbConnection
        ' This one connection serves every query below and every call to pmsCalTaxAmt.
        pmsOpenConnection(cn3)
        Dim dt1 As New DataTable
        Dim dt2s As New DataTable
        Dim dt3 As New DataTable
        Dim dt3s As New DataTable
        Dim dt2 As New DataTable
        Dim dt4 As New DataTable
        Dim dt9 As New DataTable
        Dim dt10 As New DataTable
        Dim dt11 As New DataTable
        Dim dt12 As New DataTable
        Dim amt, disamt, grossamt, dblrate, dbltaxable, dbltaxamt, dblsgst, dblcgst, dbligst, dblcess As Double
        Dim totaltaxable, totalsgst, totalcgst, totaligst, totalcess As Double
        Dim pcount, seriescount, ii, ii1, ii2, irow, pcnt, mcnt, rcmcount, cmcount, rcmvalue As Integer
        Dim strsql, ss, ssrc, strsc, strsub, strnostk, strp, strvoucher, strmjournal, strcountsql As String
        Dim strcsno, strdate, strsno, prevsno, strdoctype, prevdoctype, strkey, prevkey As String
        Dim dt16 As New DataTable
        Dim dt17 As New DataTable
        Dim dt22 As New DataTable
        Dim dt15 As New DataTable
        amt = 0
        disamt = 0
        grossamt = 0

        ' dt16 and dt17 are passed to pmsCalTaxAmt for every detail line, and dt22 to
        ' asFilterParty, so each table is read only once per report.
        dt16 = pmsFillTable("Select * from taxplan", cn3)
        dt17 = pmsFillTable("select * from taxplanstructure", cn3)
        dt22 = pmsFillTable("select * from Party", cn3)
        dt15 = pmsFillTable("select * from Company", cn3)
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' The backslash makes the slash literal whatever the system date separator is, giving
        ' month/day/year text for the #...# date literals below. cdt1 and cdt2 bound every date
        ' range in the report.
        ss = Format(cdt1, "MM\/dd\/yyyy")
        ssrc = Format(cdt2, "MM\/dd\/yyyy")

        Dim dtex As New DataTable
        ' temp is emptied before it is refilled, so each tax plan name appears once when the
        ' detail queries join on temp.dstring. Stale or repeated rows would multiply the joined
        ' detail lines.
        strsql = "delete * from temp"
        dt4 = pmsFillTable(strsql, cn3)
        ' The first query takes plans whose account has no GSTTYPE 1 structure and whose type is
        ' not 0, with their full percent. The second takes plans that do have a GSTTYPE 1
        ' structure and halves the percent, so a plan at 18 is stored as 9.
        strsql = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        strsc = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        ' UNION ALL keeps both halves, and the trailing ORDER BY sorts the combined rows.
        dt4 = pmsFillTable(strsql & " union all " & strsc, cn3)            ' Sorting by TaxPer
        For i = 0 To dt4.Rows.Count - 1
            ' Each tax plan becomes one temp row: its name in dstring (with single quotes doubled
            ' for the SQL literal), its percent in ddouble and its GST type in dinteger. ddouble
            ' later orders detail lines and splits grid rows, and dinteger is used to filter out
            ' type 4.
            strsql = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dt4.Rows(i).Item(0).ToString, "'", "''") & "'," & dt4.Rows(i).Item(1) & "," & dt4.Rows(i).Item(2) & ")"
            dt9 = pmsFillTable(strsql, cn3)
        Next
        dt4.Dispose()
        dt9.Dispose()
        ' Eleven columns, indexed 0 to 10. The tax loops write the rate to 4, the taxable value to
        ' 5, integrated tax to 6, central tax to 7, state/UT tax to 8, cess to 9, and state code
        ' and name to 10.
        dg.Columns.Add("1", "GSTIN/UIN of Recipient")
        dg.Columns.Add("2", "Invoice Number")
        dg.Columns.Add("3", "Invoice date")
        dg.Columns.Add("4", "Invoice Value")

        dg.Columns.Add("5", "Rate")
        dg.Columns.Add("6", "Taxable Value")
        dg.Columns.Add("7", "Integrated Tax Amount")
        dg.Columns.Add("8", "Central Tax Amount")
        dg.Columns.Add("9", "State/UT Tax Amount")
        dg.Columns.Add("10", "Cess Amount")
        dg.Columns.Add("11", "Place Of Supply")

        ' Row 0 becomes the heading row of section 4A.
        dg.Rows.Add()
        strp = ""
        strvoucher = ""
        strmjournal = ""

        ' Selects purchase reverse-charge lines for parties without a GSTIN, within the date
        ' range, for products of category 0, 1 or none, and whose temp type is not 4. The constant
        ' columns (seriesname, repqty, discountrs, DisForNet, StateType and others) give all three
        ' queries the same column list, so they can be joined with UNION.
        strp = " SELECT  'P' as doctype,purrevchargedetail.sno,'' as seriesname,purchase.autoinc as csno ," &
            " Purchase.sdate as invdate, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
            " StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode, " &
            " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purrevchargedetail.batchno, purrevchargedetail.quantity as qtybilled, " &
            " purrevchargedetail.freequantity as qtyfree, 0 as repqty, purrevchargedetail.taxplan as taxper," &
            " purrevchargedetail.taxamt,  " &
            " purrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, purrevchargedetail.purchaserate," &
            " purrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,Purchase.ReverseChargeBasis, temp.ddouble, temp.dinteger " &
            " FROM ((((purchase left join purrevchargedetail on purchase.sno=purrevchargedetail.sno )LEFT JOIN product ON purrevchargedetail.pno1 = product.pno1) " &
            " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)LEFT JOIN temp ON " &
            " purrevchargedetail.taxplan = temp.dstring where " &
            " (party.bstno IS NULL OR  party.bstno = '') and  purchase.ReverseChargeBasis=1 and purchase.sdate between #" & ss & "# and #" & ssrc & "# AND (product.gstProdCategory=1 or product.gstProdCategory=0 " &
            " or product.gstProdCategory is null )  and  temp.dinteger <> 4  "
        strvoucher = ""
        ' The voucher query is built only if voucherrevchargedetail exists. It filters on the
        ' detail REVDATE and takes the party from the Dr side of voucherdetail. It has no GSTIN
        ' condition, so each section appends its own.
        If asCheckTableExistance("voucherrevchargedetail") = True Then
            strvoucher = " SELECT  'V' as doctype,voucherrevchargedetail.sno ,'' as seriesname,voucher.autoinc as csno , " &
                "voucher.mdate as invdate, voucherdetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                " StateMaster.StateName, voucher.ReverseChargeBasisAmount as gross, ProductServe.itemno as ProductCode,  ProductServe.itemname as ProductName," &
                " ProductServe.ProdPack as HSNCode, '' as producttype,'' as gstProdCategory, voucherrevchargedetail.batchno, voucherrevchargedetail.quantity as qtybilled, " &
                " voucherrevchargedetail.freequantity as qtyfree, 0 as repqty, voucherrevchargedetail.taxplan as taxper," &
                " voucherrevchargedetail.taxamt,  " &
                " voucherrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, voucherrevchargedetail.purchaserate ," &
                " voucherrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,voucher.ReverseChargeBasis, temp.ddouble, temp.dinteger " &
                " FROM (((((voucher LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno)" &
                " left join voucherrevchargedetail on voucher.mno=voucherrevchargedetail.sno)LEFT JOIN" &
                " ProductServe ON voucherrevchargedetail.pno1 = ProductServe.itemno)  LEFT JOIN" &
                " party ON voucherdetail.pcode = party.pcode) left JOIN StateMaster ON PARTY.STATECODE = StateMaster.StateCode)LEFT JOIN temp ON" &
                " voucherrevchargedetail.taxplan = temp.dstring where  VOUCHER.ReverseChargeBasis=1  AND voucherdetail.acctype='Dr'  and voucherrevchargedetail.REVDATE between #" & ss & "#" &
                " and #" & ssrc & "#  and  temp.dinteger <> 4 "
        End If
        strmjournal = ""
        ' Same shape as the voucher query, for mjournal lines and their Dr-side party.
        If asCheckTableExistance("mjournalrevchargedetail") = True Then
            strmjournal = " SELECT  'M' as doctype,mjournalrevchargedetail.sno ,'' as seriesname,mjournal.autoinc as csno , " &
                "mjournal.mdate as invdate, mjournaldetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                " StateMaster.StateName, mjournal.ReverseChargeBasisAmount as gross, ProductServe.itemno as ProductCode,  ProductServe.itemname as ProductName," &
                " ProductServe.ProdPack as HSNCode, '' as producttype,'' as gstProdCategory, mjournalrevchargedetail.batchno, mjournalrevchargedetail.quantity as qtybilled, " &
                " mjournalrevchargedetail.freequantity as qtyfree, 0 as repqty, mjournalrevchargedetail.taxplan as taxper," &
                " mjournalrevchargedetail.taxamt,  " &
                " mjournalrevchargedetail.discountper, 0 as discountrs, 0 as DisForNet, mjournalrevchargedetail.purchaserate ," &
                " mjournalrevchargedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,mjournal.ReverseChargeBasis, temp.ddouble, temp.dinteger " &
                " FROM (((((mjournal LEFT JOIN mjournaldetail ON mjournal.mno = mjournaldetail.mno)" &
                " left join mjournalrevchargedetail on mjournal.mno=mjournalrevchargedetail.sno)LEFT JOIN" &
                " ProductServe ON mjournalrevchargedetail.pno1 = ProductServe.itemno)  LEFT JOIN" &
                " party ON mjournaldetail.pcode = party.pcode) left JOIN StateMaster ON PARTY.STATECODE = StateMaster.StateCode)LEFT JOIN temp ON" &
                " mjournalrevchargedetail.taxplan = temp.dstring where  mjournal.ReverseChargeBasis=1  AND mjournaldetail.acctype='Dr'  and mjournalrevchargedetail.REVDATE between #" & ss & "#" &
                " and #" & ssrc & "#  and  temp.dinteger <> 4  "
        End If

        'Registered suppliers
        strcountsql = ""
        If strvoucher <> "" And strmjournal <> "" Then
            ' The 4A detail query is voucher and journal lines whose party has a GSTIN. Purchase
            ' lines never appear here because strp selects only parties without one.
            strsql = strvoucher & "and    (party.bstno IS NOT NULL) AND (party.bstno <> '')  union  " & strmjournal & " and    (party.bstno IS NOT NULL) AND (party.bstno <> '') "
            ' Each branch returns a single count of reverse-charge headers with a GSTIN party,
            ' filtered on the header mdate rather than the detail REVDATE. UNION ALL keeps both
            ' counts even when they are equal, and strcountsql adds them.
            strsub = "select distinct count(voucher.mno) as pp from (voucher LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno)LEFT JOIN party ON voucherdetail.pcode = party.pcode " &
                " WHERE  party.bstno <>'' and  voucher.ReverseChargeBasis=1 and voucher.mdate between #" & ss & "# and #" & ssrc & "# " &
                " union all select distinct count(mjournal.mno) as pp from (mjournal LEFT JOIN mjournaldetail ON mjournal.mno = mjournaldetail.mno)LEFT JOIN party ON mjournaldetail.pcode = party.pcode " &
                " WHERE party.bstno <>'' and mjournal.ReverseChargeBasis=1 and mjournal.mdate between #" & ss & "# and #" & ssrc & "# "
            strcountsql = "select sum(pp) as pq from ( " & strsub & " )   "
        End If
        ' Ordering by date, document number and type, then temp percent and tax plan, keeps the
        ' lines of one document and one rate next to each other. The row-grouping key in the loop
        ' below depends on this.
        dt2 = pmsFillTable(strsql & " order by  invdate,csno,doctype, temp.ddouble,taxper,doctype", cn3)
        strsub = ""
        If dt2.Rows.Count > 0 Then
            Dim taxparts() As String
            Dim ochk As Boolean
            ' The counts and sums below overwrite these starting values. If one of those queries
            ' raises an error, its assignment is skipped and the starting value stays.
            rcmcount = 1
            cmcount = 0
            rcmvalue = 0
            seriescount = 0
            pcount = 0
            ' pcount is the number of distinct GSTINs among this section's lines, shown in the
            ' totals row.
            strnostk = "select distinct bstno as pp from ( " & strsql & " )  "
            dtex = pmsFillTable(strnostk, cn3)
            pcount = dtex.Rows.Count
            dtex.Dispose()
            dtex = pmsFillTable(strcountsql, cn3)
            rcmcount = CInt(dtex.Rows(0)("pq"))
            dtex.Dispose()
            ' The invoice value comes from the header ReverseChargeBasisAmount of each voucher or
            ' journal whose mno appears as sno in the detail query, so a header counts once
            ' however many lines it has. rcmvalue is an Integer, so CInt rounds the sum to a whole
            ' number before it is shown with two decimals.
            strsub = "select sum(voucher.ReverseChargeBasisAmount) as pp from voucher where VOUCHER.ReverseChargeBasis=1 and mno in(select distinct sno  from ( " & strsql & " ))" &
                " union  select sum(mjournal.ReverseChargeBasisAmount) as pp from mjournal where mjournal.ReverseChargeBasis=1 and mno in(select distinct sno  from ( " & strsql & " ))"
            strnostk = "select sum(pp) as pq from (" & strsub & ")"
            dtex = pmsFillTable(strnostk, cn3)
            rcmvalue = CInt(dtex.Rows(0)("pq"))
            dtex.Dispose()
            strcsno = ""
            strdate = ""
            strsno = ""
            prevsno = ""
            strdoctype = ""
            prevdoctype = ""
            strkey = ""
            prevkey = ""
            ii = 0
            ii1 = 0
            ii2 = 0
            ochk = False
            pcnt = 3
            ii = 0
            mcnt = 0
            irow = 0
            dbltaxable = 0
            dbltaxamt = 0
            dblsgst = 0
            dblcgst = 0
            dbligst = 0
            dblcess = 0
            totaltaxable = 0
            totalsgst = 0
            totalcgst = 0
            totaligst = 0
            totalcess = 0
            ' The heading row is read-only, tall and wrapped so the long section title fits in
            ' column 0.
            dg.Rows(irow).ReadOnly = True
            dg.Rows(irow).Height = 90
            dg.Rows(irow).Cells(0).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(irow).Cells(0).Style.BackColor = Color.Yellow
            dg.Rows(irow).Cells(0).Value = "4A.Inward Supplies received from a registered supplier(attracting reverse charge)"
            For ii = 0 To dt2.Rows.Count - 1
                ' A grid row stands for one GSTIN, document number, header gross and temp percent.
                ' A new key adds a row, folds the finished row's tax amounts into the section
                ' totals and resets them. For example, two 9-percent lines of one voucher share a
                ' row, while a third line at 14 percent starts the next.
                strkey = dt2.Rows(ii)("bstno").ToString & " " & dt2.Rows(ii)("sno").ToString & " " & dt2.Rows(ii)("gross").ToString & " " & dt2.Rows(ii)("ddouble").ToString
                ' The comparison ignores letter case. Because prevkey starts empty, the first line
                ' always moves to row 1.
                If UCase(strkey) <> UCase(prevkey) Then
                    dg.Rows.Add()
                    dbltaxable = 0
                    totalsgst += dblsgst
                    totalcgst += dblcgst
                    totaligst += dbligst
                    totalcess += dblcess
                    dblsgst = 0
                    dblcgst = 0
                    dbligst = 0
                    dblcess = 0
                    irow = irow + 1
                End If
                prevkey = dt2.Rows(ii)("bstno").ToString & " " & dt2.Rows(ii)("sno").ToString & " " & dt2.Rows(ii)("gross").ToString & " " & dt2.Rows(ii)("ddouble").ToString
                dblrate = 0
                ' These cells are rewritten for every line of a row, so they hold the values of
                ' the row's latest line.
                dg.Rows(irow).Cells(0).Value = dt2.Rows(ii)("bstno")
                If dt2.Rows(ii)("doctype") = "P" Then
                    ' The invoice number is the document number with a prefix telling purchase,
                    ' voucher and journal apart.
                    dg.Rows(irow).Cells(1).Value = "PUR-" & dt2.Rows(ii)("sno")
                ElseIf dt2.Rows(ii)("doctype") = "V" Then
                    dg.Rows(irow).Cells(1).Value = "VHR-" & dt2.Rows(ii)("sno")
                ElseIf dt2.Rows(ii)("doctype") = "M" Then
                    dg.Rows(irow).Cells(1).Value = "MJRL-" & dt2.Rows(ii)("sno")
                End If
                dg.Rows(irow).Cells(2).Value = Format(dt2.Rows(ii)("invdate"), "dd-MMM-yyyy")
                ' Gross is the header ReverseChargeBasisAmount, so every row of one document shows
                ' the same invoice value.
                dg.Rows(irow).Cells(3).Value = Format(dt2.Rows(ii)("Gross"), "########0.00")
                strsno = CStr(dt2.Rows(ii)("sno"))
                strdoctype = CStr(dt2.Rows(ii)("doctype"))
                If strsno <> prevsno Or strdoctype <> prevdoctype Then
                    amt = amt + dt2.Rows(ii)("Gross")
                End If
                prevdoctype = CStr(dt2.Rows(ii)("doctype"))
                prevsno = CStr(dt2.Rows(ii)("sno"))
                ' Place of supply is filled only when both the state code and the state name
                ' joined through the party are present.
                If Not IsDBNull(dt2.Rows(ii)("StateCode")) And Not IsDBNull(dt2.Rows(ii)("StateName")) Then
                    dg.Rows(irow).Cells(10).Value = dt2.Rows(ii)("StateCode") & "-" & dt2.Rows(ii)("StateName")
                End If
                Dim strtaxdetail As String = ""
                Dim dbldiscount As Double = 0
                ' discountrs and DisForNet are the constant 0 in all three queries, so the rupee
                ' discount passed on is 0.
                dbldiscount = dt2.Rows(ii)("discountrs") + dt2.Rows(ii)("DisForNet")
                ' pmsCalTaxAmt works from tax plan, quantity, purchase rate, MRP, free quantity
                ' and discount percent, and fills strtaxdetail with one entry per tax component.
                ' The loop below reads that string.
                Dim dbltax As Double = pmsCalTaxAmt(cn3, CStr(dt2.Rows(ii)("taxper")), CDbl(dt2.Rows(ii)("qtybilled")), CDbl(dt2.Rows(ii)("purchaserate")), CDbl(dt2.Rows(ii)("mrp")), CDbl(dt2.Rows(ii)("qtyfree")), CDbl(dt2.Rows(ii)("discountper")), 0, 0, 0, dbldiscount, strtaxdetail, dt16, dt17, "PMS", 0, Nothing)
                Dim dbltaxsum As Double = 0
                Dim dblfirsttaxable As Double = 0
                ' The rate is reset for each detail line, so the Rate cell shows the summed
                ' component rates of the row's latest line. Tax amounts, by contrast, keep
                ' accumulating across the row.
                dblrate = 0
                dbltaxamt = 0
                If strtaxdetail <> "" Then
                    ' Components are separated by "|PMS|" and fields by ";". Field 0 is the
                    ' taxable value, 1 the rate, 2 the tax amount, 3 a number passed to
                    ' asFilterParty, and 5 the GST type that picks the column.
                    Dim taxlines() As String = Split(strtaxdetail, "|PMS|")
                    For itax As Integer = 0 To taxlines.Length - 1
                        taxparts = Split(taxlines(itax), ";")
                        Dim strpartyname As String = ""
                        strpartyname = asFilterParty(dt22, CLng(Val(taxparts(3))))
                        dbltaxsum += Val(taxparts(1))
                        ' Only the first non-zero taxable value among a line's components is kept.
                        ' A line with a central and a state component at 1000 therefore adds 1000
                        ' once, not 2000.
                        If dblfirsttaxable = 0 Then
                            dblfirsttaxable = Val(taxparts(0))
                        End If
                        ' The non-empty check is needed because Val of an empty field is also 0.
                        ' Types 0, 1, 2 and 4 go to state/UT, integrated, central and cess; any
                        ' other type is ignored. Components of 9 percent type 2 and 9 percent type
                        ' 0 on 1000 give a rate of 18, central 90 and state 90.
                        If Val(taxparts(5)) = 0 And taxparts(5) <> "" Then
                            dblrate += Val(taxparts(1))
                            dg.Rows(irow).Cells(4).Value = Format(dblrate, "#######0.00")
                            dblsgst += Val(taxparts(2))
                            dg.Rows(irow).Cells(8).Value = Format(dblsgst, "#######0.00")
                        ElseIf Val(taxparts(5)) = 1 Then
                            dblrate += Val(taxparts(1))
                            dg.Rows(irow).Cells(4).Value = Format(dblrate, "#######0.00")
                            dbligst += Val(taxparts(2))
                            dg.Rows(irow).Cells(6).Value = Format(dbligst, "#######0.00")
                        ElseIf Val(taxparts(5)) = 2 Then
                            dblrate += Val(taxparts(1))
                            dg.Rows(irow).Cells(4).Value = Format(dblrate, "#######0.00")
                            dblcgst += Val(taxparts(2))
                            dg.Rows(irow).Cells(7).Value = Format(dblcgst, "#######0.00")
                        ElseIf Val(taxparts(5)) = 4 Then
                            dblrate += Val(taxparts(1))
                            dg.Rows(irow).Cells(4).Value = Format(dblrate, "#######0.00")
                            dblcess += Val(taxparts(2))
                            dg.Rows(irow).Cells(9).Value = Format(dblcess, "#######0.00")
                        End If
                    Next
                    ' The line's base goes into both the section total and the row's taxable
                    ' value, which resets only when a new row starts. Two lines of 1000 and 500 in
                    ' one row show 1500.
                    totaltaxable += Val(dblfirsttaxable)
                    dbltaxable += Val(dblfirsttaxable)
                    dg.Rows(irow).Cells(5).Value = Format(dbltaxable, "#######0.00")
                End If
            Next
            ' The last row is never flushed by a key change, so its tax amounts are added here
            ' before the totals row is written.
            totalsgst += dblsgst
            totalcgst += dblcgst
            totaligst += dbligst
            totalcess += dblcess
            ' The first added row stays blank as a separator, and the totals go into the second.
            dg.Rows.Add()
            dg.Rows.Add()
            irow = irow + 2
            ' The totals row shows the distinct GSTIN count, the document count from strcountsql,
            ' the header-based invoice value, and the summed taxable and tax amounts.
            dg.Rows(irow).Cells(0).Value = "Total:" & Val(pcount)
            dg.Rows(irow).Cells(0).Style.BackColor = Color.Yellow
            dg.Rows(irow).Cells(1).Value = rcmcount
            dg.Rows(irow).Cells(1).Style.BackColor = Color.Yellow
            dg.Rows(irow).Cells(3).Value = Format(rcmvalue, "#######0.00")
            dg.Rows(irow).Cells(5).Value = Format(totaltaxable, "#######0.00")
            dg.Rows(irow).Cells(8).Value = Format(totalsgst, "#######0.00")
            dg.Rows(irow).Cells(7).Value = Format(totalcgst, "#######0.00")
            dg.Rows(irow).Cells(6).Value = Format(totaligst, "#######0.00")
            dg.Rows(irow).Cells(9).Value = Format(totalcess, "#######0.00")
        End If
        ' Two rows are added and irow moves to the second, which becomes the 4B heading row. If
        ' section 4A was skipped, irow goes from 0 to 2.
        dg.Rows.Add()
        dg.Rows.Add()
        irow = irow + 2

        'Unregistered suppliers
        strsql = ""
        strcountsql = ""
        strsub = ""
        If strvoucher <> "" And strmjournal <> "" Then
            ' Section 4B combines unregistered purchase lines from strp with voucher and journal
            ' lines whose party has no GSTIN. If either of those tables is missing, only purchase
            ' lines are used.
            strsql = strp & " union  " & strvoucher & " and (party.bstno IS NULL OR  party.bstno = '')  union  " & strmjournal & " and (party.bstno IS NULL OR  party.bstno = '') "
            ' One count per document kind of reverse-charge headers in the range whose party has
            ' no GSTIN, filtered on header dates. The three counts are summed below.
            strsub = "select distinct count(purchase.sno) as pp from  (purchase LEFT JOIN party ON purchase.pcode = party.pcode ) WHERE (party.bstno is null or party.bstno ='') and purchase.ReverseChargeBasis=1 and purchase.sdate between #" & ss & "# and #" & ssrc & "# " &
                " union all  select distinct count(voucher.mno) as pp from (voucher LEFT JOIN voucherdetail ON voucher.mno = voucherdetail.mno)LEFT JOIN party ON voucherdetail.pcode = party.pcode " &
                " WHERE  (party.bstno is null or party.bstno ='') and  voucher.ReverseChargeBasis=1 and voucher.mdate between #" & ss & "# and #" & ssrc & "# " &
                " union all  select distinct count(mjournal.mno) as pp from (mjournal LEFT JOIN mjournaldetail ON mjournal.mno = mjournaldetail.mno)LEFT JOIN party ON mjournaldetail.pcode = party.pcode " &
                " WHERE (party.bstno is null or party.bstno ='') and mjournal.ReverseChargeBasis=1 and mjournal.mdate between #" & ss & "# and #" & ssrc & "# "
        Else
            strsql = strp
            ' Without the voucher and journal tables, the count covers purchase headers only and
            ' has no GSTIN condition.
            strsub = "select distinct count(sno) as pp from purchase WHERE purchase.ReverseChargeBasis=1 and purchase.sdate between #" & ss & "# and #" & ssrc & "# "
        End If
        ' Same ordering as section 4A, so the lines of one document and rate are adjacent for the
        ' grouping key.
        dt2 = pmsFillTable(strsql & " order by  invdate,csno,doctype, temp.ddouble,taxper", cn3)
        If dt2.Rows.Count > 0 Then
            Dim taxparts() As String
            Dim ochk As Boolean
            rcmcount = 1
            cmcount = 0
            rcmvalue = 0
            seriescount = 0
            pcount = 0
            ' As in 4A, the totals row reports distinct GSTIN values, the document count and the
            ' header invoice value. Here every line has an empty or null GSTIN.
            strnostk = "select distinct bstno as pp from ( " & strsql & " )"
            dtex = pmsFillTable(strnostk, cn3)
            pcount = dtex.Rows.Count
            dtex.Dispose()
            strcountsql = "select sum(pp) as pq from (" & strsub & ")"
            dtex = pmsFillTable(strcountsql, cn3)
            rcmcount = CInt(dtex.Rows(0)("pq"))
            dtex.Dispose()
            ' Purchase headers are matched on sno, and voucher and journal headers on mno, each
            ' against the sno column of the detail query. CInt again rounds the summed value to a
            ' whole number.
            strsub = "select sum(purchase.ReverseChargeBasisAmount) as pp from purchase where purchase.ReverseChargeBasis=1 and sno in(select distinct sno  from ( " & strsql & " ))" &
                " union select sum(voucher.ReverseChargeBasisAmount) as pp from voucher where VOUCHER.ReverseChargeBasis=1 and mno in(select distinct sno  from ( " & strsql & " ))" &
                " union select sum(mjournal.ReverseChargeBasisAmount) as pp from mjournal where mjournal.ReverseChargeBasis=1 and mno in(select distinct sno  from ( " & strsql & " ))"
            strnostk = "select sum(pp) as pq from (" & strsub & ")"
            dtex = pmsFillTable(strnostk, cn3)
            rcmvalue = CInt(dtex.Rows(0)("pq"))
            dtex.Dispose()
            strcsno = ""
            strdate = ""
            strsno = ""
            prevsno = ""
            strdoctype = ""
            prevdoctype = ""
            strkey = ""
            prevkey = ""
            ii = 0
            ii1 = 0
            ii2 = 0
            ochk = False
            If irow > 0 Then
            Else
                irow = 0
            End If
            pcnt = 3
            ii = 0
            mcnt = 0
            dbltaxable = 0
            dbltaxamt = 0
            dblsgst = 0
            dblcgst = 0
            dbligst = 0
            dblcess = 0
            totaltaxable = 0
            totalsgst = 0
            totalcgst = 0
            totaligst = 0
            totalcess = 0
            ' The 4B heading row gets the same read-only, tall, wrapped, yellow styling as 4A.
            dg.Rows(irow).ReadOnly = True
            dg.Rows(irow).Height = 90
            dg.Rows(irow).Cells(0).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(irow).Cells(0).Style.BackColor = Color.Yellow
            dg.Rows(irow).Cells(0).Value = "4B.Inward Supplies received from aN unregistered supplier"
            For ii = 0 To dt2.Rows.Count - 1
                ' Same grouping key as section 4A: a new GSTIN, document, gross or temp percent
                ' starts a new grid row and flushes the previous row's tax amounts into the
                ' totals.
                strkey = dt2.Rows(ii)("bstno").ToString & " " & dt2.Rows(ii)("sno").ToString & " " & dt2.Rows(ii)("gross").ToString & " " & dt2.Rows(ii)("ddouble").ToString
                If UCase(strkey) <> UCase(prevkey) Then
                    dg.Rows.Add()
                    dbltaxable = 0
                    totalsgst += dblsgst
                    totalcgst += dblcgst
                    totaligst += dbligst
                    totalcess += dblcess
                    dblsgst = 0
                    dblcgst = 0
                    dbligst = 0
                    dblcess = 0
                    irow = irow + 1
                End If
                prevkey = dt2.Rows(ii)("bstno").ToString & " " & dt2.Rows(ii)("sno").ToString & " " & dt2.Rows(ii)("gross").ToString & " " & dt2.Rows(ii)("ddouble").ToString
                dblrate = 0
                dg.Rows(irow).Cells(0).Value = dt2.Rows(ii)("bstno")
                If dt2.Rows(ii)("doctype") = "P" Then
                    dg.Rows(irow).Cells(1).Value = "PUR-" & dt2.Rows(ii)("sno")
                ElseIf dt2.Rows(ii)("doctype") = "V" Then
                    dg.Rows(irow).Cells(1).Value = "VHR-" & dt2.Rows(ii)("sno")
                ElseIf dt2.Rows(ii)("doctype") = "M" Then
                    dg.Rows(irow).Cells(1).Value = "MJRL-" & dt2.Rows(ii)("sno")
                End If
                dg.Rows(irow).Cells(2).Value = Format(dt2.Rows(ii)("invdate"), "dd-MMM-yyyy")
                dg.Rows(irow).Cells(3).Value = Format(dt2.Rows(ii)("Gross"), "########0.00")
                strsno = CStr(dt2.Rows(ii)("sno"))
                strdoctype = CStr(dt2.Rows(ii)("doctype"))
                If strsno <> prevsno Or strdoctype <> prevdoctype Then
                    amt = amt + dt2.Rows(ii)("Gross")
                End If
                prevdoctype = CStr(dt2.Rows(ii)("doctype"))
                prevsno = CStr(dt2.Rows(ii)("sno"))
                If Not IsDBNull(dt2.Rows(ii)("StateCode")) And Not IsDBNull(dt2.Rows(ii)("StateName")) Then
                    dg.Rows(irow).Cells(10).Value = dt2.Rows(ii)("StateCode") & "-" & dt2.Rows(ii)("StateName")
                End If
                Dim strtaxdetail As String = ""
                Dim dbldiscount As Double = 0
                dbldiscount = dt2.Rows(ii)("discountrs") + dt2.Rows(ii)("DisForNet")
                ' The tax components returned in strtaxdetail are spread over the rate, tax and
                ' cess columns exactly as in section 4A.
                Dim dbltax As Double = pmsCalTaxAmt(cn3, CStr(dt2.Rows(ii)("taxper")), CDbl(dt2.Rows(ii)("qtybilled")), CDbl(dt2.Rows(ii)("purchaserate")), CDbl(dt2.Rows(ii)("mrp")), CDbl(dt2.Rows(ii)("qtyfree")), CDbl(dt2.Rows(ii)("discountper")), 0, 0, 0, dbldiscount, strtaxdetail, dt16, dt17, "PMS", 0, Nothing)
                Dim dbltaxsum As Double = 0
                Dim dblfirsttaxable As Double = 0
                dblrate = 0
                dbltaxamt = 0
                If strtaxdetail <> "" Then
                    Dim taxlines() As String = Split(strtaxdetail, "|PMS|")
                    For itax As Integer = 0 To taxlines.Length - 1
                        taxparts = Split(taxlines(itax), ";")
                        Dim strpartyname As String = ""
                        strpartyname = asFilterParty(dt22, CLng(Val(taxparts(3))))
                        dbltaxsum += Val(taxparts(1))
                        If dblfirsttaxable = 0 Then
                            dblfirsttaxable = Val(taxparts(0))
                        End If
                        ' Type codes map to columns as in 4A: 0 to state/UT, 1 to integrated, 2 to
                        ' central and 4 to cess. An empty type field is skipped.
                        If Val(taxparts(5)) = 0 And taxparts(5) <> "" Then
                            dblrate += Val(taxparts(1))
                            dg.Rows(irow).Cells(4).Value = Format(dblrate, "#######0.00")
                            dblsgst += Val(taxparts(2))
                            dg.Rows(irow).Cells(8).Value = Format(dblsgst, "#######0.00")
                        ElseIf Val(taxparts(5)) = 1 Then
                            dblrate += Val(taxparts(1))
                            dg.Rows(irow).Cells(4).Value = Format(dblrate, "#######0.00")
                            dbligst += Val(taxparts(2))
                            dg.Rows(irow).Cells(6).Value = Format(dbligst, "#######0.00")
                        ElseIf Val(taxparts(5)) = 2 Then
                            dblrate += Val(taxparts(1))
                            dg.Rows(irow).Cells(4).Value = Format(dblrate, "#######0.00")
                            dblcgst += Val(taxparts(2))
                            dg.Rows(irow).Cells(7).Value = Format(dblcgst, "#######0.00")
                        ElseIf Val(taxparts(5)) = 4 Then
                            dblrate += Val(taxparts(1))
                            dg.Rows(irow).Cells(4).Value = Format(dblrate, "#######0.00")
                            dblcess += Val(taxparts(2))
                            dg.Rows(irow).Cells(9).Value = Format(dblcess, "#######0.00")
                        End If
                    Next
                    ' The row's taxable value accumulates until the next key change, while the
                    ' section total keeps growing across all rows.
                    totaltaxable += Val(dblfirsttaxable)
                    dbltaxable += Val(dblfirsttaxable)
                    dg.Rows(irow).Cells(5).Value = Format(dbltaxable, "#######0.00")
                End If
            Next
            ' Folds in the final row's amounts, then writes the 4B totals two rows below it.
            totalsgst += dblsgst
            totalcgst += dblcgst
            totaligst += dbligst
            totalcess += dblcess
            dg.Rows.Add()
            dg.Rows.Add()
            irow = irow + 2
            dg.Rows(irow).Cells(0).Value = "Total:" & Val(pcount)
            dg.Rows(irow).Cells(0).Style.BackColor = Color.Yellow
            dg.Rows(irow).Cells(1).Value = rcmcount
            dg.Rows(irow).Cells(1).Style.BackColor = Color.Yellow
            dg.Rows(irow).Cells(3).Value = Format(rcmvalue, "#######0.00")
            dg.Rows(irow).Cells(5).Value = Format(totaltaxable, "#######0.00")
            dg.Rows(irow).Cells(8).Value = Format(totalsgst, "#######0.00")
            dg.Rows(irow).Cells(7).Value = Format(totalcgst, "#######0.00")
            dg.Rows(irow).Cells(6).Value = Format(totaligst, "#######0.00")
            dg.Rows(irow).Cells(9).Value = Format(totalcess, "#######0.00")
        End If

        ' Columns 3 to 9 (value, rate and amounts) are right-aligned at width 100. The last
        ' column, place of supply, gets 120, and column 2 keeps its default width.
        dg.Columns(0).Width = 140
        dg.Columns(1).Width = 70
        For i = 3 To dg.Columns.Count - 2
            dg.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(i).Width = 100
        Next
        dg.Columns(dg.Columns.Count - 1).Width = 120

    End Sub

End Module
