' Builds an outward HSN summary for the period held in P_Dt1 and P_Dt2 and shows it in dg.
' MR_HSNSUMMARYOUT first reads the tax ledgers and product numbers used by the period's sales,
' transfers out and, when asked, credit notes. It turns the products into a quoted HSN list and
' walks the ledger rows to build SQL column strings per ledger and per tax type. These strings go
' into one source query per document kind, and the sources are unioned and grouped by HSN into a
' detail table and a one-row total. Blank, TOTAL and blank rows are appended before the table goes
' to gsthsn and dg.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dg with one row per HSN code for the period: counts, amounts, each tax ledger's net
    ''' sale, taxable amount and tax, then CGST, SGST, IGST and CESS totals. Credit notes are
    ''' subtracted when lcr or lcrall is set, and a TOTAL row sits between two blank rows at the
    ''' end.
    ''' </summary>
    Friend Sub MR_HSNSUMMARYOUT(ByVal frm1 As Object, ByVal dtMain As DataTable, ByVal dg As DataGridView, ByVal FromDate As Date,
     ByVal ToDate As Date, ByVal qtype As Integer, ByVal asCon As OleDbConnection, ByVal exemptrate As Boolean,
      ByVal nilrate As Boolean, ByVal nongstrate As Boolean, Optional ByVal useCusParty As Boolean = True,
       Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)
        ' Any failing statement is skipped and the next one runs. A failed query leaves its
        ' variable as it was, often an empty table or string, and the report carries on. Only the
        ' explicit Exit Sub statements stop early.
        On Error Resume Next
        ' dtGross holds the threshold lookup, and dtBill holds the tax ledger rows whose names
        ' become every dynamic column. topt receives the one-row totals result that is copied into
        ' the TOTAL line at the end.
        Dim dtGross As New DataTable
        Dim dtBill As New DataTable
        ' dr is reused for each of the three rows appended after the HSN rows: a blank spacer, the
        ' TOTAL row and a trailing blank.
        Dim dr As DataRow
        Dim topt As New DataTable
        ' stw is the sale-gross threshold spliced into creditQry. gt is reused three times and
        ' reset before each use: as the index over ledger rows in dtBill, then over dtMain columns
        ' when the TOTAL row is filled, then over grid columns when styling.
        Dim stw As Double, gt As Integer
        Dim qry As String, lst As String
        Dim rbyadd As String, reydvalue As String, rbytax1 As String
        Dim reydqtyup As String, reydqtyup1 As String, reydqtyup2 As String
        Dim dbyvalueup As String, dbyvalueup1 As String, dbyvalueup2 As String
        Dim rbyvalue As String, rbyvalue1 As String, rbyrupup2 As String
        ' The column-list strings from here on start empty on purpose. The ledger loop compares
        ' them with "" to choose between starting a list and appending a separator plus the next
        ' term, so a non-empty start value would add a stray term or separator.
        Dim partyCols As String = ""
        Dim taxName As String = ""
        Dim sty2 As String = ""
        Dim sty1 As String = ""
        Dim sbil As String = ""
        Dim rty As String = ""
        Dim taxableSum As String = ""
        Dim netSaleSum As String = ""
        Dim taxSum As String = ""
        Dim rbyrup As String = ""
        Dim reydtaxableamt As String = ""
        Dim reydsalevalue As String = ""
        Dim rbyrcdaddonvalue As String = ""
        Dim rbyaddonvalue As String = ""
        ' mainQry first holds the transfer half of the qtype 3 ledger query and is later cleared
        ' and rebuilt as the detail query. creditQry and creditAllQry are both built on every run,
        ' and the flags only choose which one joins the union.
        Dim mainQry As String, saleQry As String, creditQry As String, totalQry As String
        Dim creditAllQry As String, transferQry As String

        Dim dttxsl As New DataTable, dttx0 As New DataTable
        Dim dtparty As New DataTable, dtcmp As New DataTable
        dttxsl = pmsFillTable("Select * from taxplan", asCon)

        ' stw is the GSTUNREGINVOICEVALUE parameter when it is a positive number, otherwise
        ' 250000. Only creditQry uses it.
        qry = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtGross = pmsFillTable(qry, asCon)
        If dtGross.Rows.Count > 0 Then
            ' Val reads only leading digits, so a blank or non-numeric parameter gives 0 and falls
            ' through to the 250000 default, just like a zero or negative value. A value such as
            ' 300000 is used as is, and creditQry then compares sale.gross with 300000.
            If Val(dtGross.Rows(0).Item("ugross")) > 0 Then
                stw = CDbl(dtGross.Rows(0).Item("ugross"))
                dtGross.Dispose()
            Else
                stw = 250000
            End If
        Else
            stw = 250000
        End If
        ' The bar is shown before any of the long queries run. The only JK_CloseProgressbar call
        ' in this method comes at the very end, after the grid is bound and styled.
        JK_Modprogress.JK_ShowProgressbar("HSN BILL COPY REPORT ", "Preparing...", frm1, 0, 0, "", False)
        dttx0 = pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = pmsFillTable("select * from Party", asCon)
        ' dtcmp's first row supplies the home STATECODE that creditQry compares with each party's
        ' STATECODE. The value is pasted into the query text when the string is built, not looked
        ' up inside Access.
        dtcmp = pmsFillTable("select * from Company", asCon)

        Dim i As Integer
        ' cndt, cndtd and cndte hold the optional category clauses. accs and accs1 hold the
        ' ledger-account query and its credit part.
        Dim cndt As String, cndtd As String, cndte As String, accs As String, accs1 As String
        Dim chk As String, rByPartyPack As String
        Dim ugst1 As String, uncs1 As String, creditCols As String
        ' Each tax type gets four strings. Fmt formats the line-level sum in the single-level
        ' sales query, Sum returns the per-HSN sum from sale and transfer sources, Neg returns it
        ' negated from credit sources, and Tot formats the summed source values in the outer union
        ' query.
        Dim cgstFmt As String, cgstSum As String, cgstTot As String, cgstNeg As String
        Dim sgstFmt As String, sgstSum As String, sgstTot As String, sgstNeg As String
        Dim igstFmt As String, igstSum As String, igstTot As String, igstNeg As String
        Dim cessFmt As String, cessSum As String, cessTot As String, cessNeg As String

        ' The FromDate and ToDate arguments are always replaced by P_Dt1 and P_Dt2.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)

        ' With exemptrate and nilrate set and nongstrate clear, the product filter reads
        ' (gstProdCategory=1 or gstProdCategory=0 or gstProdCategory=3 or gstProdCategory=2 or
        ' gstProdCategory is null). Each clause starts with " or ", so it can be spliced between
        ' the fixed terms, and an empty clause adds only spaces.
        cndt = ""
        cndtd = ""
        cndte = ""
        ' Each flag adds one gstProdCategory value to the base 1 and 0 set: exemptrate adds 3,
        ' nilrate adds 2 and nongstrate adds 4.
        If exemptrate Then
            cndt = " or product.gstProdCategory=3 "
        End If
        If nilrate Then
            cndtd = " or product.gstProdCategory=2 "
        End If
        If nongstrate Then
            cndte = " or product.gstProdCategory=4 "
        End If

        accs = ""
        accs1 = ""
        ' dtord1 receives the acc_cd column from accs, and its rows become the unquoted ledger
        ' list chk.
        Dim dtord1 As New DataTable
        ' accs lists the distinct tax ledger accounts used by the period's documents: qtype 1 for
        ' sales, 2 for transfers out, 3 for both, with credit notes added when lcr or lcrall is
        ' set. Any other qtype leaves accs empty, dtord1 gets no rows, chk ends up empty and the
        ' method exits.
        If qtype = 1 Then
            ' Access reads #...# literals as month/day/year, hence the fixed MM/dd/yyyy format.
            ' BETWEEN includes both end dates.
            accs = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno)" +
           " inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                accs1 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno)" +
                          " inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                ' UNION, unlike UNION ALL, removes account codes that appear in both the sale and
                ' credit parts. chk therefore holds each account once even when both document
                ' kinds used it.
                accs = accs & " UNION " & accs1
            End If
        Else
            If qtype = 2 Then
                ' Transfer lines reach taxplan through transferoutdetail.taxper, matched on
                ' taxname in the same way that sale lines are matched through saledetail.taxper.
                accs = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno)" +
               " inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr Or lcrall Then
                    ' Credit lines reach taxplan through creditdetail.taxtype. The credit part has
                    ' the same text for every qtype; only the parts it is unioned with change.
                    accs1 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno)" +
                              " inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    accs = accs & " UNION " & accs1
                End If
            Else
                If qtype = 3 Then
                    ' For qtype 3, qry and mainQry hold the sale and transfer halves before they
                    ' are joined. Both variables are reassigned later, so these values matter only
                    ' for accs.
                    qry = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno)" +
               " inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    mainQry = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno)" +
               " inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    ' UNION removes accounts used by both sales and transfers, so each appears
                    ' once in chk.
                    accs = qry & " UNION " & mainQry
                    If lcr Or lcrall Then
                        accs1 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno)" +
                          " inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                        accs = accs & " UNION " & accs1
                    End If
                End If
            End If
        End If
        ' chk stays empty unless the Else block below fills it, and it controls the early exit
        ' taken when no ledger was used.
        chk = ""
        dtord1 = New DataTable

        Dim sByPartyPackSal As String, sByPartyPackCre As String, rbypno1 As String
        Dim dtByPartyPack As DataTable
        Dim rw() As DataRow
        Dim pcodeNo As Long, sFQty As Long, sNQty As Long

        ' Each fill uses a fresh connection built from asCon's connection string. The adapter
        ' opens and closes it itself.
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adpt As New OleDbDataAdapter(accs, cn)
            adpt.Fill(dtord1)
        End Using
        ' A True result from JK_ReSetProgressbar ends the report wherever it is checked. Here it
        ' skips the whole Else block, which has the same effect.
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) = True Then
        Else
            ' chk is set to "0" first. If the join below or its ToString fails, chk keeps "0", and
            ' the ledger query later runs with IN (0) instead of leaving the method.
            chk = "0"
            ' Codes are joined unquoted, for example 101,102, and are used only inside IN (...).
            ' row is typed Object, so row.item is resolved at run time.
            lst = String.Join(",", dtord1.Rows.Cast(Of Object)().Select(Function(row) row.item("acc_cd")).ToArray())
            chk = lst.ToString
            lst = ""
            dtord1.Dispose()
            ' If no ledger was used in the period, there is nothing to report and the grid is left
            ' unchanged.
            If chk = "" Then Exit Sub

            sByPartyPackSal = ""
            sByPartyPackCre = ""
            ' This first assignment is the sale-only product query. The qtype branches below
            ' replace it; the qtype 1 branch rebuilds the same text and may add credit lines.
            sByPartyPackSal = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno  where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If qtype = 1 Then
                sByPartyPackSal = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr Or lcrall Then
                    ' Unlike creditQry, this credit part is not limited to posted credits or to
                    ' any party condition, so the HSN list can hold codes that no source query
                    ' matches later. Such codes add no detail rows, because rows come only from
                    ' grouped source data.
                    sByPartyPackCre = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    sByPartyPackSal = sByPartyPackSal & " UNION " & sByPartyPackCre
                End If
            Else
                If qtype = 2 Then
                    ' Transfers read transferout.invdate with the same inclusive date range as
                    ' sales.
                    sByPartyPackSal = "select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    If lcr Or lcrall Then
                        sByPartyPackCre = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                        sByPartyPackSal = sByPartyPackSal & " UNION " & sByPartyPackCre
                    End If
                Else
                    If qtype = 3 Then
                        ' For qtype 3 the sale and transfer parts are joined inside one string
                        ' with UNION. The credit part, when asked for, is appended after them with
                        ' another UNION.
                        sByPartyPackSal = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
                                          "Union select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                        If lcr Or lcrall Then
                            sByPartyPackCre = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                            sByPartyPackSal = sByPartyPackSal & " UNION " & sByPartyPackCre
                        End If
                    End If
                End If
            End If

            rbypno1 = ""
            rByPartyPack = ""
            ' Access needs the union wrapped as a derived table before DISTINCT applies.
            ' len(pno1)>0 drops both empty and Null product numbers, since Len of Null is Null and
            ' fails the test.
            rByPartyPack = "Select distinct pno1 from (" & sByPartyPackSal & ") where len(pno1)>0"
            dtByPartyPack = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adpt As New OleDbDataAdapter(rByPartyPack, cn)
                adpt.Fill(dtByPartyPack)
            End Using
            If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
            ' Unlike an empty chk, an empty product list does not end the report. rbypno1 becomes
            ' an empty string and goes straight into the IN list of the HSN query below.
            rbypno1 = "0"
            ' Product numbers are joined without quotes, for example 12,15,40, and are spliced
            ' into product.pno1 in (...) as written.
            lst = String.Join(",", dtByPartyPack.Rows.Cast(Of Object)().Select(Function(row) row.item("pno1")).ToArray())
            rbypno1 = lst.ToString
            lst = ""
            dtByPartyPack.Dispose()

            ' HSN codes come from product.ProdPack, with Null and empty both turned into '', so
            ' blank products form one list entry. The category filter is the same string spliced
            ' into every source query, which keeps the HSN list and the report rows in step.
            qry = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','',product.ProdPack ) as ProdPack " +
           " FROM product where product.pno1 in (" & rbypno1 & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & cndt & " " & cndtd & " " & cndte & "  or product.gstProdCategory is null )" +
           " order by ProdPack  ) order by prodpack "
            ' dtByPartyPack is refilled, this time with the distinct ProdPack column, and the same
            ' variable names are reused for the HSN step.
            dtByPartyPack = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adpt As New OleDbDataAdapter(qry, cn)
                adpt.Fill(dtByPartyPack)
            End Using
            If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
            ' From here on, rbypno1 holds the quoted HSN list instead of product numbers. Every
            ' source query matches each product's normalised ProdPack against it with IN.
            rbypno1 = "0"
            ' The separator puts quote, comma, quote between codes, and the outer quotes are added
            ' on the next line.
            lst = String.Join("','", dtByPartyPack.Rows.Cast(Of Object)().Select(Function(row) row.item("ProdPack")).ToArray())
            ' This produces a quoted list such as '','3004','3306'. With no rows it becomes '', so
            ' only products with a blank HSN match.
            rbypno1 = "'" & lst.ToString & "'"
            lst = ""
            dtByPartyPack.Dispose()

            ' sFQty and sNQty stay 0 when dtBill has no rows, and they are read only inside the
            ' ledger block below.
            sFQty = 0
            sNQty = 0
            ' Tax ledgers are parties of accounttype 20 whose code is in chk. Ordering by pcode
            ' fixes the order of the per-ledger columns in every query and in the grid. A ledger
            ' has a row per percent and structure; only its first row, at its lowest percent, is
            ' used below.
            qry = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype" +
                       " from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" & chk & ")) order by pcode,percent"
            ' dtBill can hold several rows per pcode, one for each distinct percent, structure
            ' name and gsttype. Both joins are LEFT joins, so a ledger with no taxplan or
            ' taxplanstructure row still appears, with Null percent or gsttype.
            dtBill = pmsFillTable(qry, asCon)
            gt = 0
            ' Everything below assumes at least one ledger row. With none, the column lists stay
            ' empty.
            If Val(dtBill.Rows.Count) > 0 Then
                ' sFQty counts gsttype-2 ledgers with a percent above 0 and sNQty counts gsttype-0
                ' ones. Both feed the taxable-value rule in the loop.
                rw = dtBill.Select("gsttype=2 and percent>0")
                ' Select counts rows, not ledgers, so a ledger with two positive gsttype-2 rows
                ' counts twice. The taxable rule only tests whether sFQty is 0 and whether sNQty
                ' is at least 1, so such duplicates change nothing. Rows whose gsttype or percent
                ' is Null match neither filter.
                sFQty = rw.Length
                rw = dtBill.Select("gsttype=0 and percent>0")
                sNQty = rw.Length
                gt = 0
                ' Progress is checked three times for each ledger row: at the top, before the
                ' column lists are extended, and before gt advances.
                While gt <= dtBill.Rows.Count - 1
                    If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
                    ' When MR_SameLedgerAsRowBefore returns True for this row, the row adds
                    ' nothing to any list. gt is raised before Continue While, so the loop still
                    ' moves on.
                    If MR_SameLedgerAsRowBefore(dtBill, gt) Then
                        gt = gt + 1
                        Continue While
                    End If
                    ' Only the period and the space are changed in the name, and every other
                    ' character of pname is copied into the bracketed column names unchanged.
                    ' Renaming a ledger in Party therefore changes the column names that the
                    ' queries read.
                    taxName = dtBill.Rows(gt).Item("pname").ToString
                    ' Ledger names become part of bracketed Access column names, which cannot
                    ' contain a period, so "." becomes "@" and spaces are dropped. With pcode 101
                    ' and pname "CGST 2.5", the line-level columns read are [101_CGST2@5],
                    ' [101_NET_SALE_CGST2@5] and [101_ON_AMT_CGST2@5]. A joined table must carry
                    ' columns with exactly these names or the report query fails.
                    taxName = taxName.Replace(".", "@").Replace(" ", "")
                    ' Val keeps leading digits and gives 0 for a non-numeric pcode, so "101"
                    ' becomes 101.
                    pcodeNo = CLng(Val(dtBill.Rows(gt).Item("pcode").ToString))
                    ' A ledger with Null gsttype joins none of the four tax-type lists. The code
                    ' after this block still adds its columns to partyCols, creditCols and Tax(T).
                    If IsDBNull(dtBill.Rows(gt).Item("gsttype")) = False Then
                        ' gsttype comes back as Object, so the comparisons with 0, 2, 1 and 4 are
                        ' resolved at run time. The test above keeps the Null case out.
                        If dtBill.Rows(gt).Item("gsttype") = 0 Then
                            ' From the aliases given below, gsttype 0 ledgers add into SGST, 2
                            ' into CGST, 1 into IGST and 4 into CESS. Any other gsttype reaches
                            ' only Tax(T).
                            If sty1 = "" Then
                                ' SUM over rows with no value returns Null, and Null plus anything
                                ' is Null. Each ledger's SUM is therefore turned into 0 before the
                                ' terms are joined with "+".
                                sty1 = "iif(SUM([" & pcodeNo & "_" & taxName & "]) is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                            Else
                                ' Later gsttype-0 ledgers append with "+", so two of them give
                                ' sty1 as iif(...)+iif(...). After the loop, the bracketed wrapper
                                ' sums them under one alias.
                                sty1 = sty1 & "+iif(SUM([" & pcodeNo & "_" & taxName & "]) is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                            End If
                        End If
                        ' The four tests are separate Ifs, but one gsttype value can satisfy at
                        ' most one of them, so a ledger lands in at most one tax-type list. For
                        ' example, two gsttype-2 ledgers give sty2 as term1+term2.
                        If dtBill.Rows(gt).Item("gsttype") = 2 Then
                            If sty2 = "" Then
                                sty2 = "iif(SUM([" & pcodeNo & "_" & taxName & "]) is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                            Else
                                sty2 = sty2 & "+iif(SUM([" & pcodeNo & "_" & taxName & "]) is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                            End If
                        End If
                        If dtBill.Rows(gt).Item("gsttype") = 1 Then
                            If sbil = "" Then
                                sbil = "iif(SUM([" & pcodeNo & "_" & taxName & "]) is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                            Else
                                sbil = sbil & "+iif(SUM([" & pcodeNo & "_" & taxName & "]) is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                            End If
                        End If
                        If dtBill.Rows(gt).Item("gsttype") = 4 Then
                            If rty = "" Then
                                rty = "iif(SUM([" & pcodeNo & "_" & taxName & "]) is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                            Else
                                rty = rty & "+iif(SUM([" & pcodeNo & "_" & taxName & "]) is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                            End If
                        End If
                    End If
                    If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
                    ' These three aliases are the same on every pass. They name the line-level
                    ' totals inside each source query, which rbyadd, reydqtyup, dbyvalueup and the
                    ' other wrappers built after the loop then sum by HSN.
                    reydtaxableamt = "[ON AMT(T)4]"
                    reydsalevalue = "[NET SALE(T)4]"
                    rbytax1 = "[Tax(T)4]"
                    ' partyCols is empty only for the first ledger. That branch starts every list,
                    ' and the other branch appends with a comma or "+".
                    If partyCols = "" Then
                        ' Each ledger's columns pass through three levels. The line-level SUM is
                        ' aliased [CGST2@5PMS4], each source query sums that into [CGST2@5PMS44]
                        ' (negated for credits), and the outer query formats it as [CGST2@5PMS].
                        ' The total columns follow the same pattern with suffixes 4, 2 and none,
                        ' so renaming one level means renaming its readers.
                        partyCols = "SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcodeNo & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                        ' creditCols has the same text as partyCols, but the credit queries
                        ' evaluate it over their own joins. The same pcode_name columns must
                        ' therefore exist on the credit side for those queries to build.
                        creditCols = "SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcodeNo & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                        If taxableSum = "" Then
                            If IsDBNull(dtBill.Rows(gt).Item("gsttype")) = False Then
                                ' A ledger's ON_AMT and NET_SALE columns join the taxable and
                                ' net-sale totals only in these cases: its gsttype is 2 or 1; it
                                ' is gsttype 0 at a zero percent; or the period has no gsttype-2
                                ' ledger with a positive percent but has at least one positive
                                ' gsttype-0 ledger, in which case every gsttype-0 ledger joins. So a
                                ' positive gsttype-0 ledger is left out whenever a positive
                                ' gsttype-2 ledger exists. sFQty and sNQty count the whole ledger
                                ' list, so the result depends on which ledgers occur in the
                                ' period, not on each line.
                                If dtBill.Rows(gt).Item("gsttype") = 2 Or dtBill.Rows(gt).Item("gsttype") = 1 Or (dtBill.Rows(gt).Item("gsttype") = 0 And sFQty = 0 And sNQty >= 1) Then
                                    taxableSum = "iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                    ' taxableSum and netSaleSum are always started or extended
                                    ' together, so the taxable and net-sale totals take exactly
                                    ' the same set of ledgers.
                                    netSaleSum = "iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                                Else
                                    ' A Null percent reads as "", and Val gives 0 for it, so a
                                    ' gsttype-0 ledger without a taxplan percent also joins the
                                    ' totals here.
                                    If Val(dtBill.Rows(gt).Item("gsttype").ToString) = 0 And Val(dtBill.Rows(gt).Item("percent").ToString) = 0 Then
                                        taxableSum = "iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                        netSaleSum = "iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                                    End If
                                End If
                            Else
                                ' A ledger with no gsttype always feeds the taxable and net-sale
                                ' totals.
                                taxableSum = "iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = "iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                            End If
                        Else
                            If IsDBNull(dtBill.Rows(gt).Item("gsttype")) = False Then
                                If dtBill.Rows(gt).Item("gsttype") = 2 Or dtBill.Rows(gt).Item("gsttype") = 1 Or (dtBill.Rows(gt).Item("gsttype") = 0 And sFQty = 0 And sNQty >= 1) Then
                                    taxableSum = taxableSum & "+iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                    netSaleSum = netSaleSum & "+iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                                Else
                                    If Val(dtBill.Rows(gt).Item("gsttype").ToString) = 0 And Val(dtBill.Rows(gt).Item("percent").ToString) = 0 Then
                                        taxableSum = taxableSum & "+iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                        netSaleSum = netSaleSum & "+iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                                    End If
                                End If
                            Else
                                taxableSum = taxableSum & "+iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                            End If
                        End If
                        ' Tax(T) adds every ledger whatever its gsttype. It can therefore exceed
                        ' CGST+SGST+IGST+CESS when a ledger has another gsttype or none.
                        taxSum = "iif(SUM([" & pcodeNo & "_" & taxName & "])is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                        ugst1 = "sum([NET_SALE_" & taxName & "PMS4]) as [NET_SALE_" & taxName & "PMS44], SUM([ON_AMT_" & taxName & "PMS4]) AS [ON_AMT_" & taxName & "PMS44],SUM([" & taxName & "PMS4]) AS [" & taxName & "PMS44]"
                        ' Negating in the credit source lets the outer SUM net credits against
                        ' sales. For one HSN, sale lines worth 2000 and a credit line worth 500
                        ' give PMS44 values of 2000 and -500, and the outer query shows 1500.00.
                        uncs1 = "sum([NET_SALE_" & taxName & "PMS4])*(-1) as [NET_SALE_" & taxName & "PMS44], SUM([ON_AMT_" & taxName & "PMS4])*(-1) AS [ON_AMT_" & taxName & "PMS44],SUM([" & taxName & "PMS4])*(-1) AS [" & taxName & "PMS44]"
                        ' rbyrcdaddonvalue formats the PMS4 sums directly and is read only by the
                        ' single-level sales query. rbyaddonvalue formats the PMS44 sums that the
                        ' union sources return.
                        rbyrcdaddonvalue = "Format(sum([NET_SALE_" & taxName & "PMS4]),'########0.00') as [NET_SALE_" & taxName & "PMS], Format(SUM([ON_AMT_" & taxName & "PMS4]),'########0.00') AS [ON_AMT_" & taxName & "PMS],Format(SUM([" & taxName & "PMS4]),'########0.00') AS [" & taxName & "PMS]"
                        rbyaddonvalue = "Format(sum([NET_SALE_" & taxName & "PMS44]),'########0.00') as [NET_SALE_" & taxName & "PMS], Format(SUM([ON_AMT_" & taxName & "PMS44]),'########0.00') AS [ON_AMT_" & taxName & "PMS],Format(SUM([" & taxName & "PMS44]),'########0.00') AS [" & taxName & "PMS]"
                    Else
                        ' Later ledgers append with a leading comma, while the first ledger's text
                        ' has none. Each list is therefore a comma-separated run of three columns
                        ' per ledger with no stray comma at either end.
                        partyCols = partyCols & ",SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcodeNo & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                        creditCols = creditCols & ",SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcodeNo & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                        ' taxableSum can still be empty here even though partyCols is not, when
                        ' every earlier ledger was left out of the taxable total. In that case the
                        ' first qualifying ledger starts the list instead of appending with "+".
                        If taxableSum = "" Then
                            If IsDBNull(dtBill.Rows(gt).Item("gsttype")) = False Then
                                ' Worked case: ledgers CGST 2.5 (gsttype 2), SGST 2.5 (gsttype 0)
                                ' and IGST 5 (gsttype 1), all positive, give sFQty 1 and sNQty 1.
                                ' CGST and IGST join the taxable total and SGST does not. A line
                                ' whose CGST and SGST ON_AMT columns both hold 1000 therefore adds
                                ' 1000 to TAXABLE VALUE, not 2000.
                                If dtBill.Rows(gt).Item("gsttype") = 2 Or dtBill.Rows(gt).Item("gsttype") = 1 Or (dtBill.Rows(gt).Item("gsttype") = 0 And sFQty = 0 And sNQty >= 1) Then
                                    taxableSum = "iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                    netSaleSum = "iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                                Else
                                    If Val(dtBill.Rows(gt).Item("gsttype").ToString) = 0 And Val(dtBill.Rows(gt).Item("percent").ToString) = 0 Then
                                        taxableSum = "iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                        netSaleSum = "iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                                    End If
                                End If
                            Else
                                taxableSum = "iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = "iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                            End If
                        Else
                            If IsDBNull(dtBill.Rows(gt).Item("gsttype")) = False Then
                                If dtBill.Rows(gt).Item("gsttype") = 2 Or dtBill.Rows(gt).Item("gsttype") = 1 Or (dtBill.Rows(gt).Item("gsttype") = 0 And sFQty = 0 And sNQty >= 1) Then
                                    taxableSum = taxableSum & "+iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                    netSaleSum = netSaleSum & "+iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                                Else
                                    If Val(dtBill.Rows(gt).Item("gsttype").ToString) = 0 And Val(dtBill.Rows(gt).Item("percent").ToString) = 0 Then
                                        taxableSum = taxableSum & "+iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                        netSaleSum = netSaleSum & "+iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                                    End If
                                End If
                            Else
                                taxableSum = taxableSum & "+iif(SUM([" & pcodeNo & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcodeNo & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcodeNo & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcodeNo & "_NET_SALE_" & taxName & "]))"
                            End If
                        End If
                        ' Every ledger reaching this branch adds one "+" term to Tax(T), whatever
                        ' its gsttype.
                        taxSum = taxSum & "+iif(SUM([" & pcodeNo & "_" & taxName & "])is null,0,SUM([" & pcodeNo & "_" & taxName & "]))"
                        ' ugst1 and uncs1 grow in step with partyCols, so each ledger has the same
                        ' three PMS44 columns in the sale, transfer and credit sources. The unions
                        ' need this because they line up columns by position.
                        ugst1 = ugst1 & ",sum([NET_SALE_" & taxName & "PMS4]) as [NET_SALE_" & taxName & "PMS44], SUM([ON_AMT_" & taxName & "PMS4]) AS [ON_AMT_" & taxName & "PMS44],SUM([" & taxName & "PMS4]) AS [" & taxName & "PMS44]"
                        uncs1 = uncs1 & ",sum([NET_SALE_" & taxName & "PMS4])*(-1) as [NET_SALE_" & taxName & "PMS44], SUM([ON_AMT_" & taxName & "PMS4])*(-1) AS [ON_AMT_" & taxName & "PMS44],SUM([" & taxName & "PMS4])*(-1) AS [" & taxName & "PMS44]"
                        rbyrcdaddonvalue = rbyrcdaddonvalue & ",Format(sum([NET_SALE_" & taxName & "PMS4]),'########0.00') as [NET_SALE_" & taxName & "PMS], Format(SUM([ON_AMT_" & taxName & "PMS4]),'########0.00') AS [ON_AMT_" & taxName & "PMS],Format(SUM([" & taxName & "PMS4]),'########0.00') AS [" & taxName & "PMS]"
                        ' rbyaddonvalue ends up with one formatted NET_SALE, ON_AMT and tax column
                        ' per ledger, in pcode order, and is used by both mainQry and totalQry in
                        ' the union cases.
                        rbyaddonvalue = rbyaddonvalue & ",Format(sum([NET_SALE_" & taxName & "PMS44]),'########0.00') as [NET_SALE_" & taxName & "PMS], Format(SUM([ON_AMT_" & taxName & "PMS44]),'########0.00') AS [ON_AMT_" & taxName & "PMS],Format(SUM([" & taxName & "PMS44]),'########0.00') AS [" & taxName & "PMS]"
                    End If
                    If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
                    gt = gt + 1
                End While

                ' A tax type with no ledger still emits a constant '0.00' column under the same
                ' alias. Every source query and the total therefore keep one column list.
                If sty2 = "" Then
                    ' The text literal '0.00' stands under the same alias as a real sum. cgstFmt,
                    ' cgstSum and cgstNeg therefore still find a [CGST TAX4] column when no ledger
                    ' has gsttype 2.
                    sty2 = "'0.00' AS [CGST TAX4]"
                    ' The four wrapper strings are the same in both branches; only sty2 itself
                    ' differs.
                    cgstFmt = "Format(SUM([CGST TAX4]),'########0.00') AS [CGST TAX]"
                    cgstSum = "SUM([CGST TAX4]) AS [CGST TAX2]"
                    cgstTot = "Format(SUM([CGST TAX2]),'########0.00') AS [CGST TAX]"
                    cgstNeg = "SUM([CGST TAX4])*(-1) AS [CGST TAX2]"
                Else
                    sty2 = "(" & sty2 & ") AS [CGST TAX4]"
                    cgstFmt = "Format(SUM([CGST TAX4]),'########0.00') AS [CGST TAX]"
                    cgstSum = "SUM([CGST TAX4]) AS [CGST TAX2]"
                    cgstTot = "Format(SUM([CGST TAX2]),'########0.00') AS [CGST TAX]"
                    cgstNeg = "SUM([CGST TAX4])*(-1) AS [CGST TAX2]"
                End If
                If sty1 = "" Then
                    ' SGST follows the CGST pattern. sty1 becomes either the literal or the
                    ' bracketed sum of the gsttype-0 ledgers, under [SGST TAX4].
                    sty1 = "'0.00' AS [SGST TAX4]"
                    sgstFmt = "Format(SUM([SGST TAX4]),'########0.00') AS [SGST TAX]"
                    sgstSum = "SUM([SGST TAX4]) AS [SGST TAX2]"
                    sgstTot = "Format(SUM([SGST TAX2]),'########0.00') AS [SGST TAX]"
                    sgstNeg = "SUM([SGST TAX4])*(-1) AS [SGST TAX2]"
                Else
                    sty1 = "(" & sty1 & ") AS [SGST TAX4]"
                    sgstFmt = "Format(SUM([SGST TAX4]),'########0.00') AS [SGST TAX]"
                    sgstSum = "SUM([SGST TAX4]) AS [SGST TAX2]"
                    sgstTot = "Format(SUM([SGST TAX2]),'########0.00') AS [SGST TAX]"
                    sgstNeg = "SUM([SGST TAX4])*(-1) AS [SGST TAX2]"
                End If
                If sbil = "" Then
                    ' IGST follows the same pattern with sbil and the gsttype-1 ledgers, under
                    ' [IGST TAX4].
                    sbil = "'0.00' AS [IGST TAX4]"
                    igstFmt = "Format(SUM([IGST TAX4]),'########0.00') AS [IGST TAX]"
                    igstSum = "SUM([IGST TAX4]) AS [IGST TAX2]"
                    igstTot = "Format(SUM([IGST TAX2]),'########0.00') AS [IGST TAX]"
                    igstNeg = "SUM([IGST TAX4])*(-1) AS [IGST TAX2]"
                Else
                    sbil = "(" & sbil & ") AS [IGST TAX4]"
                    igstFmt = "Format(SUM([IGST TAX4]),'########0.00') AS [IGST TAX]"
                    igstSum = "SUM([IGST TAX4]) AS [IGST TAX2]"
                    igstTot = "Format(SUM([IGST TAX2]),'########0.00') AS [IGST TAX]"
                    igstNeg = "SUM([IGST TAX4])*(-1) AS [IGST TAX2]"
                End If
                If rty = "" Then
                    ' CESS follows the same pattern with rty and the gsttype-4 ledgers. Its
                    ' aliases are [CESS4], [CESS2] and [CESS], without the word TAX.
                    rty = "'0.00' AS [CESS4]"
                    cessFmt = "Format(SUM([CESS4]),'########0.00') AS [CESS]"
                    cessSum = "SUM([CESS4]) AS [CESS2]"
                    cessTot = "Format(SUM([CESS2]),'########0.00') AS [CESS]"
                    cessNeg = "SUM([CESS4])*(-1) AS [CESS2]"
                Else
                    rty = "(" & rty & ") AS [CESS4]"
                    cessFmt = "Format(SUM([CESS4]),'########0.00') AS [CESS]"
                    cessSum = "SUM([CESS4]) AS [CESS2]"
                    cessTot = "Format(SUM([CESS2]),'########0.00') AS [CESS]"
                    cessNeg = "SUM([CESS4])*(-1) AS [CESS2]"
                End If

                ' The parentheses keep the whole "+" chain under one alias, for example "(a+b) AS
                ' [ON AMT(T)4]".
                taxableSum = "(" & taxableSum & ") AS " & reydtaxableamt
                ' Each derived total has three forms. rbyadd formats it for the single-level
                ' query, reydqtyup sums it for sale and transfer sources, and dbyvalueup sums and
                ' negates it for credit sources. The pattern '########0.00' gives two decimals and
                ' at least one digit before the point, so 1234.5 shows as 1234.50 and 0 as 0.00.
                rbyadd = "Format(SUM(" & reydtaxableamt & "),'########0.00') AS [TAXABLE VALUE]"
                reydqtyup = "SUM(" & reydtaxableamt & ") AS [TAXABLE VALUE2]"
                dbyvalueup = "SUM(" & reydtaxableamt & ")*(-1) AS [TAXABLE VALUE2]"
                netSaleSum = "(" & netSaleSum & ") AS " & reydsalevalue
                ' Net sale follows the same three forms, under NET SALE(T), NET SALE(T)2 and the
                ' negated NET SALE(T)2.
                reydvalue = "Format(SUM(" & reydsalevalue & "),'########0.00') AS [NET SALE(T)]"
                reydqtyup1 = "SUM(" & reydsalevalue & ") AS [NET SALE(T)2]"
                dbyvalueup1 = "SUM(" & reydsalevalue & ")*(-1) AS [NET SALE(T)2]"
                taxSum = "(" & taxSum & ") AS " & rbytax1
                ' Tax(T) follows the same pattern, with Tax(T) for the formatted form and Tax(T)2
                ' for the source sums.
                rbyrup = "Format(SUM(" & rbytax1 & "),'########0.00') AS [Tax(T)]"
                reydqtyup2 = "SUM(" & rbytax1 & ") AS [Tax(T)2]"
                dbyvalueup2 = "SUM(" & rbytax1 & ")*(-1) AS [Tax(T)2]"

                ' The outer queries format the suffix-2 sums that the source queries return.
                rbyvalue = "Format(SUM([TAXABLE VALUE2]),'########0.00') AS [TAXABLE VALUE]"
                ' rbyvalue1 and rbyrupup2 read the net-sale and Tax(T) source columns in the same
                ' way that rbyvalue reads TAXABLE VALUE2.
                rbyvalue1 = "Format(SUM([NET SALE(T)2]),'########0.00') AS [NET SALE(T)]"
                rbyrupup2 = "Format(SUM([Tax(T)2]),'########0.00') AS [Tax(T)]"
            End If
            If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub

            ' For qtype 3, mainQry still holds text from the ledger step, so it is cleared before
            ' being rebuilt.
            mainQry = ""
            ' This sales-only query runs as is only for qtype 1 when neither lcr nor lcrall is
            ' set; every other case replaces it below. A blank HSN code is shown as BLANK.
            mainQry = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY],SUM([crd amt]) AS [CR AMT],SUM(quantity) AS QTY,SUM(freequantity) AS FREE,SUM(repqty) AS [RPL],SUM(amt1) AS AMOUNT,SUM(discount) AS DISC,SUM(ntamt1) AS [AMT-DISC]," &
                rbyrcdaddonvalue & "," & reydvalue & "," & rbyrup & "," & rbyadd & "," & cgstFmt & "," & sgstFmt & "," & igstFmt & "," & cessFmt &
                " from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
                partyCols & "," & netSaleSum & "," & taxSum & "," & taxableSum & "," & sty2 & "," & sty1 & "," & sbil & "," & rty &
                " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
                rbypno1 & ") and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
                "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & cndt & " " & cndtd & " " & cndte &
                "  or product.gstProdCategory is null ) AND saledetail.quantity > 0  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by HSNCODE ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

            ' Sale lines are reached through Sale_TaxAc: saledetail joins on its invno, product,
            ' batch and position, with a Null position read as 0. A saledetail line with no
            ' matching Sale_TaxAc row never enters the result. A sale with no Sale_TaxAc rows
            ' yields Null quantities that fail quantity > 0, and lines with quantity 0 and only
            ' free quantity are left out as well.
            saleQry = ""
            ' Each source query returns unformatted per-HSN sums with suffix 2 and PMS44 for the
            ' outer union. CR QTY2 and CR AMT2 are always 0 for sales and transfers.
            saleQry = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY2],SUM([crd amt]) AS [CR AMT2],SUM(quantity) AS QTY2,SUM(freequantity) AS FREE2,SUM(repqty) AS [RPL2],SUM(amt1) AS AMOUNT2,SUM(discount) AS DISC2,SUM(ntamt1) AS [AMT-DISC2]," &
                ugst1 & "," & reydqtyup1 & "," & reydqtyup2 & "," & reydqtyup & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
                " from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
                partyCols & "," & netSaleSum & "," & taxSum & "," & taxableSum & "," & sty2 & "," & sty1 & "," & sbil & "," & rty &
                " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
                rbypno1 & ") and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
                "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & cndt & " " & cndtd & " " & cndte &
                "  or product.gstProdCategory is null ) AND saledetail.quantity > 0  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by HSNCODE"

            ' The inner GROUP BY uses line fields only, so several Sale_TaxAc rows for one line
            ' fall into one group. Quantity and amount are taken once, while each ledger SUM adds
            ' across those rows. mrsql4 is grouped by taxname, so the left join adds at most one
            ' match per line and cannot multiply the sums.
            transferQry = ""
            ' Transfer lines take their ledger amounts from Sale_TaxAc rows matched by transfer
            ' invno, product, batch and position. No other tax table is joined here.
            transferQry = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY2],SUM([crd amt]) AS [CR AMT2],SUM(quantity) AS QTY2,SUM(freequantity) AS FREE2,SUM(repqty) AS [RPL2],SUM(amt1) AS AMOUNT2,SUM(discount) AS DISC2,SUM(ntamt1) AS [AMT-DISC2]," &
                ugst1 & "," & reydqtyup1 & "," & reydqtyup2 & "," & reydqtyup & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
                " from(  Select distinct 'S' as doctype,TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,sale_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
                partyCols & "," & netSaleSum & "," & taxSum & "," & taxableSum & "," & sty2 & "," & sty1 & "," & sbil & "," & rty &
                " from ((((( TRANSFEROUT left join Sale_TaxAc On TRANSFEROUT.invno=Sale_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (SALE_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And SALE_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And SALE_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
                rbypno1 & ") and TRANSFEROUT.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
                "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & cndt & " " & cndtd & " " & cndte &
                "  or product.gstProdCategory is null ) AND TRANSFEROUTDETAIL.quantity > 0  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,sale_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by HSNCODE"

            ' Credit columns are renamed to the sale names, such as quantityfree as freequantity
            ' and qtyrepl as repqty, so all sources line up in the union. [crd qty] and [crd amt]
            ' carry the credit values unsigned, while QTY2 and AMOUNT2 are negated. A credit of 10
            ' units worth 500 therefore shows CR QTY 10 and CR AMT 500, and lowers QTY by 10 and
            ' AMOUNT by 500.
            creditQry = ""
            ' Only posted credits count (postinginaccount=True). A party with a non-empty bstno
            ' always counts. A party without one counts only when its STATECODE differs from the
            ' first Company row's STATECODE and the linked sale's gross is above stw. With stw at
            ' 250000, such a credit against a 300000 sale counts and one against a 200000 sale
            ' does not. Unregistered parties in the home state drop out. A Null STATECODE makes
            ' the iif condition Null, so it takes the bstno branch. The sale is linked by the
            ' whole retinvno or by retinvno less a "SALE-" or "TOUT-" prefix. The Company table must
            ' hold at least one row for this string to build.
            creditQry = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY2],SUM([crd amt]) AS [CR AMT2],SUM(quantity)*(-1) AS QTY2,SUM(freequantity)*(-1) AS FREE2,SUM(repqty)*(-1) AS [RPL2],SUM(amt1)*(-1) AS AMOUNT2,SUM(discount)*(-1) AS DISC2,SUM(ntamt1)*(-1) AS [AMT-DISC2]," &
                uncs1 & "," & dbyvalueup1 & "," & dbyvalueup2 & "," & dbyvalueup & "," & cgstNeg & "," & sgstNeg & "," & igstNeg & "," & cessNeg &
                " from(  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " &
                creditCols & "," & netSaleSum & "," & taxSum & "," & taxableSum & "," & sty2 & "," & sty1 & "," & sbil & "," & rty &
                " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True And  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
                rbypno1 & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & cndt & " " & cndtd & " " & cndte &
                "  or product.gstProdCategory is null ) AND Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
                "# and iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcmp.Rows(0).Item("STATECODE") & "',sale.gross >" & stw & ",party.bstno <> '') AND Creditdetail.quantity>0 " &
                " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " &
                " from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by HSNCODE"

            ' Apart from that condition, the text matches creditQry, including
            ' postinginaccount=True and Creditdetail.quantity>0. The two therefore produce the
            ' same columns, and either one can close the union.
            creditAllQry = ""
            ' This is creditQry without the bstno, state and sale-gross condition, so every posted
            ' credit in the period is subtracted.
            creditAllQry = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY2],SUM([crd amt]) AS [CR AMT2],SUM(quantity)*(-1) AS QTY2,SUM(freequantity)*(-1) AS FREE2,SUM(repqty)*(-1) AS [RPL2],SUM(amt1)*(-1) AS AMOUNT2,SUM(discount)*(-1) AS DISC2,SUM(ntamt1)*(-1) AS [AMT-DISC2]," &
                uncs1 & "," & dbyvalueup1 & "," & dbyvalueup2 & "," & dbyvalueup & "," & cgstNeg & "," & sgstNeg & "," & igstNeg & "," & cessNeg &
                " from(  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " &
                creditCols & "," & netSaleSum & "," & taxSum & "," & taxableSum & "," & sty2 & "," & sty1 & "," & sbil & "," & rty &
                " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True And IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
                rbypno1 & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & cndt & " " & cndtd & " " & cndte &
                "  or product.gstProdCategory is null ) AND Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
                "# AND Creditdetail.quantity>0  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by HSNCODE"

            ' lcrall is tested before lcr, so when both are set, every posted credit is subtracted
            ' and creditQry is not used.
            If lcrall = True Then
                ' The branches below differ only in which sources the union reads: qtype 3 takes
                ' sales, transfers and credits, qtype 1 takes sales and credits, and qtype 2 takes
                ' transfers and credits. In each pair, mainQry and totalQry read the same sources.
                If qtype = 3 Then
                    ' UNION ALL keeps rows that are identical across sources. A plain UNION would
                    ' drop one of them, for example a sale row and a transfer row for the same HSN
                    ' with equal totals. Every outer sum is formatted with '########0.00', so the
                    ' grid receives text with two decimals, and ORDER BY HSNNO sorts as text.
                    mainQry = "Select HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & saleQry & " union all " & transferQry & " union all " & creditAllQry & ") group by HSNNO order by HSNNO"
                    ' totalQry selects the same columns in the same order as mainQry, minus HSNNO.
                    ' The TOTAL row copies column gt-1 of this result into column gt, so the two
                    ' select lists must change together.
                    totalQry = "Select Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & saleQry & " union all " & transferQry & " union all " & creditAllQry & ") "
                Else
                    If qtype = 1 Then
                        mainQry = "Select HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & saleQry & " union all " & creditAllQry & ") group by HSNNO order by HSNNO"
                        totalQry = "Select Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & saleQry & " union all " & creditAllQry & ") "
                    Else
                        If qtype = 2 Then
                            mainQry = "Select HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & transferQry & " union all " & creditAllQry & ") group by HSNNO order by HSNNO"
                            totalQry = "Select Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & transferQry & " union all " & creditAllQry & ") "
                        End If
                    End If
                End If
            Else
                ' With only lcr set, the same three layouts are used with creditQry. Some credits
                ' are then not subtracted: those from home-state parties without a bstno, and
                ' those from other-state parties without one whose linked sale's gross is not
                ' above stw or that link to no sale.
                If lcr = True Then
                    If qtype = 3 Then
                        mainQry = "Select HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & saleQry & " union all " & transferQry & " union all " & creditQry & ") group by HSNNO order by HSNNO"
                        totalQry = "Select Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & saleQry & " union all " & transferQry & " union all " & creditQry & ") "
                    Else
                        If qtype = 1 Then
                            mainQry = "Select HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & saleQry & " union all " & creditQry & ") group by HSNNO order by HSNNO"
                            totalQry = "Select Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & saleQry & " union all " & creditQry & ") "
                        Else
                            If qtype = 2 Then
                                mainQry = "Select HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & transferQry & " union all " & creditQry & ") group by HSNNO order by HSNNO"
                                totalQry = "Select Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & transferQry & " union all " & creditQry & ") "
                            End If
                        End If
                    End If
                Else
                    ' Without credit notes only the qtype's own parts are read. Sales alone keep
                    ' the query built first; transfers, alone or with sales, are grouped as above.
                    qry = saleQry
                    ' For qtype 2 and 3, qry is replaced here. For qtype 1 it stays saleQry, which
                    ' only the total query reads, because mainQry keeps its single-level form.
                    If qtype = 2 Then qry = transferQry
                    If qtype = 3 Then qry = saleQry & " union all " & transferQry
                    If qtype <> 1 Then mainQry = "Select HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & qry & ") group by HSNNO order by HSNNO"
                    ' The total reads the source queries even for qtype 1, whose detail rows come
                    ' from the single-level query. Both read the same sale lines with the same
                    ' filters, so the TOTAL row agrees with the HSN rows.
                    totalQry = "Select Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & rbyaddonvalue & "," & rbyvalue1 & "," & rbyrupup2 & "," & rbyvalue & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & qry & ") "
                End If
            End If

            ' dtMain is passed ByVal, so the caller's table is only cleared here. The new table
            ' reaches the caller through gsthsn and the grid, not through the argument.
            dtMain.Clear()
            dtMain.Columns.Clear()
            dtMain.Dispose()
            dtMain = New DataTable
            ' Query aliases become dtMain's column names and therefore the grid headers, for
            ' example NET_SALE_CGST2@5PMS or TAXABLE VALUE.
            dtMain = pmsFillTable(mainQry, asCon)

            topt.Clear()
            topt.Columns.Clear()
            topt.Dispose()
            topt = New DataTable
            ' An aggregate with no GROUP BY returns one row even when no line matches, so topt
            ' normally holds exactly one row.
            topt = pmsFillTable(totalQry, asCon)
            If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
            ' The table name is set before dtMain joins gsthsn below.
            dtMain.TableName = "HSN DETAIL"
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
            ' i is the second of the three added rows. With 5 HSN rows, indexes 0 to 4 hold data,
            ' 5 is blank, 6 is TOTAL and 7 is blank.
            i = dtMain.Rows.Count - 1
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
            ' gt starts at 1 because column 0 holds HSNNO and the TOTAL label. dtMain column 1,
            ' [CR QTY], takes topt column 0, also [CR QTY], and the last dtMain column takes the
            ' last topt column.
            gt = 1
            ' The label goes into column 0, HSNNO, before the loop fills the other columns from
            ' topt.
            dtMain.Rows(i)(0) = "TOTAL"
            While gt <= dtMain.Columns.Count - 1
                ' If topt came back empty, this index fails and On Error Resume Next moves on,
                ' leaving the TOTAL row blank beyond its label.
                dtMain.Rows(i)(gt) = topt.Rows(0)(gt - 1)
                gt = gt + 1
            End While

            ' dtMain is added only after the TOTAL row is filled, so readers of gsthsn see the
            ' blank and TOTAL rows as part of the table.
            gsthsn.Tables.Add(dtMain)
            ' frm1 is typed Object, so SplitContainer1 is resolved at run time.
            frm1.SplitContainer1.Panel2.Visible = False
            frm1.SplitContainer1.Dock = DockStyle.Fill
            frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
            ' dg.Tag records which report the grid now shows; nothing in this method reads it
            ' back.
            dg.Tag = "HSNSMRYOUT"
            ' DataSource is cleared first because Rows.Clear throws on a bound grid.
            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            ' Binding after the clears lets the grid create its columns from dtMain in table
            ' order. The styling loop below walks those columns by index.
            dg.DataSource = dtMain
            gt = 0
            ' All columns are right-aligned and 110 wide, and column 0 is reset below. Grid row i
            ' matches table row i because the grid was just bound and is unsorted.
            While gt <= dg.Columns.Count - 1
                If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) = True Then Exit Sub
                dg.Columns(gt).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                dg.Columns(gt).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                ' color code the total row
                dg.Rows(i).Cells(gt).Style.BackColor = Color.Yellow
                dg.Columns(gt).Width = 110
                gt = gt + 1
            End While

            ' Column 0 holds HSNNO and the TOTAL label, so it is narrowed and left-aligned after
            ' the loop has given every column a width of 110 and right alignment.
            dg.Columns(0).Width = 70
            dg.Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

            ' The progress bar shown at the start is closed here, once the grid is bound and
            ' styled.
            JK_Modprogress.JK_CloseProgressbar(True)
        End If
    End Sub

End Module
