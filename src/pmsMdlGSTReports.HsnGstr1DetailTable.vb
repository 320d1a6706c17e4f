' Builds a period summary of outward supplies by HSN code from an Access database over OleDb. It
' assembles SQL text in stages and then runs it. On the "PMS" path it first collects the tax
' accounts and product codes used in the period. It then turns each tax-ledger account into
' bracketed column expressions for its tax and its taxable base, and splices these into a sales
' query, plus negated credit-note queries joined by UNION ALL when lcr or lcrall is set. Any other
' prjnm reads the Chalan table instead. Module state is shared: HSNVLD diverts the run into
' storing a duplicate-rate query in vldhsn, Fast picks the detail joins, and otherwise the result
' becomes the "HSN DETAIL" table of gsthsn and, with pflag, is copied into dtMain.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Builds the HSN summary into a table named "HSN DETAIL" in gsthsn and, when pflag is set,
    ''' copies it into dtMain. When HSNVLD is set, it instead leaves in vldhsn a query for entries
    ''' whose HSN carries more than one rate, and returns.
    ''' </summary>
    Private Sub MR_HSNGSTREPORT(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDbConnection, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS", Optional ByVal hsnFromB2B As Boolean = False)
        ' A failing step, such as a failed query, ends the method with its message.
        On Error GoTo DataFailed

        ' Holds the parameter2 lookup for the unregistered-invoice threshold. Only its first row
        ' is read, so any further GSTUNREGINVOICEVALUE rows have no effect on asvldqty.
        Dim dtTemp As New DataTable
        ' Filled only when pflag is set, with the distinct HSNNO values of the final table. Its
        ' row count is the starting point for the code count that is written to dtMain row 1.
        Dim dtm As New DataTable
        ' Used in two phases. It first holds one row per tax-ledger account and rate, which drives
        ' the column-expression loop. It is then refilled with structure names and gsttypes, which
        ' drive the column aliases.
        Dim dtGstInAc As New DataTable
        ' Each row appended to dtMain goes through this variable. The first appended row stays
        ' blank, and one more row is appended for each row of the result table before that row's
        ' cells are written.
        Dim mr1 As DataRow
        ' Working table for each query result in turn. In HSNVLD mode it holds the duplicate-rate
        ' counts. Otherwise it holds the final summary, which is handed to gsthsn and read back
        ' from there for the dtMain copy.
        Dim tblas2 As New DataTable
        ' Gross amount that the linked sale of an out-of-state credit note to a party without a
        ' bstno must exceed for the note to count. Only the queries held in vldhsncrd2 use it.
        Dim asvldqty As Double
        Dim sqlStr As String
        Dim resultMain As String
        ' Collects the quoted list of flagged HSN codes for the listing filter. It starts empty,
        ' and that is what lets the first code go in without a leading comma.
        Dim asvld11 As String
        ' These hold the totals written to dtMain row 1: mshsn is total value, mshsn1 taxable
        ' value, mshsn4 integrated tax, mshsn2 central tax, mshsn3 state/UT tax and mshsn5 cess.
        ' They are filled only when pflag is set, and are 0 otherwise.
        Dim mshsn As Double = 0
        Dim mshsn1 As Double = 0
        Dim mshsn2 As Double = 0
        Dim mshsn3 As Double = 0
        Dim mshsn4 As Double = 0
        Dim mshsn5 As Double = 0
        ' These four hold SQL text and are rebuilt for the count, listing and summary stages. On
        ' the PMS path vldhsnin and vldhsnpr read sales, vldhsncrd reads credit notes to parties
        ' with a bstno, and vldhsncrd2 reads the other credit notes. On the Chalan path vldhsnin
        ' reads types B and P and vldhsnpr type T. vldhsnin always ends up holding the final
        ' query.
        Dim vldhsnin As String
        Dim vldhsnpr As String
        Dim vldhsncrd As String
        Dim vldhsncrd2 As String
        ' These are the outer-level total expressions, one per tax type. Each is either SUM over
        ' that type's column alias or the text "0" when no account of the type exists. They are
        ' declared as String, so assigning the number 0 stores the text "0", which is spliced into
        ' the SQL as a literal.
        Dim cgst1pr As String
        Dim sgst1pr As String
        Dim igst1pr As String
        Dim cessdis1pr As String
        Dim tblas5 As New DataTable
        Dim tblas6 As New DataTable
        Dim tblas3 As New DataTable
        Dim tblas4 As New DataTable
        ' Chooses which document tables supply the list of tax accounts. It is set to 1 below,
        ' before the account query is built.
        Dim I As Integer
        ' tflt2, tflt3 and spnc are spliced in right after "product.gstProdCategory=0", inside a
        ' parenthesised OR list. Any text placed in them must therefore begin with " or " for the
        ' condition to stay well formed. The outer-filter queries also strip "product." from them,
        ' so they must not depend on that prefix.
        Dim tflt2 As String
        Dim tflt3 As String
        Dim spnc As String
        Dim asvldtxstr2 As String
        ' Stays empty unless hsnFromB2B is set. An empty value adds no WHERE clause, so every
        ' joined sales row reaches the grouping.
        Dim tflt4 As String = String.Empty
        asvld11 = ""
        tblas5 = pmsFillTable("Select * from taxplan", asCon)
        ' ucase lets the parameter name match in any letter case.
        asvldtxstr2 = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtTemp = pmsFillTable(asvldtxstr2, asCon)
        If dtTemp.Rows.Count > 0 Then
            ' A zero, negative or non-numeric setting falls back to 250000.
            If Val(dtTemp.Rows(0)("ugross")) > 0 Then
                ' The stored setting becomes the threshold. For example, 500000 in parameter2
                ' means an out-of-state credit note to a party without a bstno needs a linked sale
                ' above 500000 instead of 250000.
                asvldqty = dtTemp.Rows(0)("ugross")
                dtTemp.Dispose()
            Else
                asvldqty = 250000
            End If
        Else
            asvldqty = 250000
        End If
        tblas6 = pmsFillTable("select * from taxplanstructure", asCon)
        tblas3 = pmsFillTable("select * from Party", asCon)
        ' The first Company row's STATECODE is the home state for every in-state and out-of-state
        ' test below.
        tblas4 = pmsFillTable("select * from Company", asCon)
        ' The queries use P_Dt1 and P_Dt2. The FromDate and ToDate arguments are overwritten here
        ' and never reach the SQL.
        FromDate = P_Dt1
        ToDate = P_Dt2

        ' With all three fragments left empty, the product filters pass only categories 0, 1 and
        ' null.
        tflt2 = ""
        tflt3 = ""
        spnc = ""

        ' Each flag assigns tflt2 outright, so when several are true only the last one in this
        ' order counts. For example, ExNilAll together with NonGstHsn adds only category 4.
        ' Categories 0, 1 and null are always included by the queries. NonOpt clears every extra
        ' category. tflt3 and spnc stay empty but are still spliced into the filters.
        If ExNilAll Then
            tflt2 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn Then
            tflt2 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExAll Then
            ' ExAll on its own widens the filter to categories 0, 1, 3 and null. A later flag in
            ' this sequence that is also true replaces that choice.
            tflt2 = " or product.gstProdCategory=3 "
        End If
        If ExHsn Then
            tflt2 = " or product.gstProdCategory=3 "
        End If
        If NilAll Then
            tflt2 = " or product.gstProdCategory=2 "
        End If
        If NilHsn Then
            tflt2 = " or product.gstProdCategory=2 "
        End If
        If NonGstAll Then
            ' NonGstAll on its own lets category 4 through in addition to 0, 1 and null. Only
            ' NonGstHsn, which comes after it, or NonOpt can replace it.
            tflt2 = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn Then
            tflt2 = " or product.gstProdCategory=4 "
        End If
        ' tflt4 goes into the two main sales queries only, after the joins and before grouping. It
        ' keeps rows whose party bstno is non-empty; a null bstno also fails the test. The credit
        ' and challan queries are not narrowed by it.
        If hsnFromB2B Then
            tflt4 = " where bstno <> '' "
        End If
        If NonOpt Then
            tflt2 = ""
            tflt3 = ""
            spnc = ""
        End If

        I = 1

        ' prjnm defaults to "PMS", so a caller that omits it takes the sales path. Any other value
        ' goes to the Chalan branch near the end of the method.
        If prjnm = "PMS" Then
            ' sqlStrTypeac gathers the tax accounts used by the period's documents, and sqlStrDCN
            ' is its optional credit-note part. The result of running it bounds the tax-ledger
            ' query, so accounts that no document in the period uses never become columns.
            Dim sqlStrTypeac As String = ""
            Dim sqlStrDCN As String = ""
            If I = 1 Then
                ' Date literals use the #MM/dd/yyyy# form, which Jet reads the same way on any
                ' machine locale. BETWEEN includes both end dates.
                sqlStrTypeac = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                ' The parts are joined with UNION, not UNION ALL, so an account used on both sales
                ' and credit notes appears once in the list.
                If lcr Or lcrall Then
                    sqlStrDCN = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    sqlStrTypeac = sqlStrTypeac & " UNION " & sqlStrDCN
                End If
            ElseIf I = 2 Then
                ' With I = 2 the accounts come from transfer-out lines, matched on taxper to
                ' taxplan.taxname, with the same optional credit-note part as the sale branch.
                sqlStrTypeac = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr Or lcrall Then
                    sqlStrDCN = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    sqlStrTypeac = sqlStrTypeac & " UNION " & sqlStrDCN
                End If
            ElseIf I = 3 Then
                ' With I = 3 the sale and transfer-out account lists are merged with UNION, and
                ' sqlStr holds the sale part.
                sqlStr = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                Dim sqlStrTX As String = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                sqlStrTypeac = sqlStr & " UNION " & sqlStrTX
                If lcr Or lcrall Then
                    sqlStrDCN = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    sqlStrTypeac = sqlStrTypeac & " UNION " & sqlStrDCN
                End If
            End If

            Dim typeAcdt As New DataTable

            ' Receives the comma list of account codes that becomes the party.pcode IN (...)
            ' filter of the tax-ledger query further down.
            Dim cdwhn As String = String.Empty
            typeAcdt = New DataTable
            ' OleDbDataAdapter.Fill opens a closed connection and closes it again afterwards.
            ' asCon itself is only used for its connection string here.
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(sqlStrTypeac, cn)
                ' The result has one acc_cd per distinct account. A document line whose tax name
                ' matches no taxplan row contributes nothing, because all the joins in this query
                ' are inner joins.
                da.Fill(typeAcdt)
            End Using
            cdwhn = "0"
            ' Account codes are joined unquoted, e.g. "101,205", for party.pcode IN (...), so they
            ' must be numeric. A period with no matching lines gives "", and the method exits
            ' below rather than run IN () with nothing in it.
            resultMain = String.Join(",", typeAcdt.Rows.Cast(Of DataRow)().Select(Function(row) row.Item("acc_cd")).ToArray())
            cdwhn = resultMain.ToString
            resultMain = ""
            typeAcdt.Dispose()
            ' Leaving here adds no table to gsthsn and writes nothing to dtMain.
            If cdwhn = "" Then
                Exit Sub
            End If

            ' asseg is fixed at 1, so product codes come from sales, plus credit notes when lcr or
            ' lcrall is set. A value of 2 reads transfer-outs and 3 reads both.
            Dim asseg As Integer = 1
            ' dtToPno1 receives the distinct product codes, and dtToPprodpack1 receives the
            ' distinct HSN values of those products. Both are disposed once their contents have
            ' been joined into strings.
            Dim dtToPno1 As New DataTable
            Dim dtToPprodpack1 As New DataTable
            ' Holds the query for the product codes used in the period. It is wrapped in an outer
            ' select that removes blank and duplicate codes.
            Dim assqlstr As String = ""
            ' Holds the HSN lookup query first and then the quoted HSN list. That list filters
            ' every part query through IN (...), so it must be built before any of them.
            Dim assqlstrpack As String = ""
            ' Holds the distinct-code query first, and later, inside the account loop, each
            ' account's numeric code as text, used as the column-name prefix.
            Dim assqlstrpno1 As String = ""
            ' Holds each account's name with dots turned into '@' and spaces removed. It forms the
            ' second half of the account's column names.
            Dim assqlstrpno As String
            ' asvldtxstr4 ends up as the SUM over the base alias. asvldtxstr5 holds the
            ' credit-note product query first and later the base alias itself. asvldtxstr6
            ' collects tax-column terms inside the loop.
            Dim asvldtxstr4 As String = ""
            Dim asvldtxstr5 As String = ""
            Dim asvldtxstr6 As String = ""
            ' cgstdis gathers the taxable-base expression, and cgsttx, sgsttx, igsttx and cesstx
            ' gather the tax expressions for each gsttype. Each starts empty, which is how the
            ' first term added is written without a leading plus.
            Dim cgstdis As String = ""
            Dim cgsttx As String = ""
            Dim sgsttx As String = ""
            Dim igsttx As String = ""
            Dim cesstx As String = ""

            ' These are the default aliases for the four tax columns. Each is replaced by a
            ' structure name when taxplanstructure has a row with the matching gsttype.
            Dim cgstdis1 As String = "[CGST]"
            Dim sgstdis1 As String = "[SGST]"
            Dim igstdis1 As String = "[IGST]"
            Dim cessdis1 As String = "[CESS]"


            assqlstr = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno  where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

            If asseg = 1 Then
                ' Product codes sold in the period, plus those on credit notes when lcr or lcrall
                ' is set. UNION removes duplicates between the two.
                assqlstr = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr Or lcrall Then
                    asvldtxstr5 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    assqlstr = assqlstr & " UNION " & asvldtxstr5
                End If
            ElseIf asseg = 2 Then
                assqlstr = "select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr Or lcrall Then
                    asvldtxstr5 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    assqlstr = assqlstr & " UNION " & asvldtxstr5
                End If
            ElseIf asseg = 3 Then
                assqlstr = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & " Union " & "select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr Or lcrall Then
                    asvldtxstr5 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    assqlstr = assqlstr & " UNION " & asvldtxstr5
                End If
            End If

            Dim resultMainpno1 As String = ""
            Dim assqlstrmainpno1 As String = ""

            ' len(pno1) > 0 drops the null codes that the left joins give for documents with no
            ' detail lines, and any empty codes.
            assqlstrpno1 = "Select distinct pno1 from (" & assqlstr & ") where len(pno1)>0"
            dtToPno1 = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(assqlstrpno1, cn)
                ' Fill gives one row per distinct, non-empty product code that appears on the
                ' period's documents.
                da.Fill(dtToPno1)
            End Using
            resultMainpno1 = "0"
            ' Product codes are joined unquoted for product.pno1 IN (...), so they must be
            ' numeric.
            resultMainpno1 = String.Join(",", dtToPno1.Rows.Cast(Of DataRow)().Select(Function(row) row.Item("pno1")).ToArray())
            assqlstrmainpno1 = resultMainpno1.ToString
            resultMainpno1 = ""
            dtToPno1.Dispose()
            ' Null and empty ProdPack both become '', so products without an HSN code stay in the
            ' list. Only categories 0, 1, null and those in tflt2 pass. The next statement closes
            ' the outer select opened by "from (".
            assqlstrpack = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & assqlstrmainpno1 & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tflt2 & " " & tflt3 & " " & spnc & "  or product.gstProdCategory is null ) order by ProdPack "
            assqlstrpack = assqlstrpack & " ) order by prodpack "
            dtToPprodpack1 = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(assqlstrpack, cn)
                ' Each row is one distinct HSN value among those products, with '' standing for
                ' products that have no HSN code.
                da.Fill(dtToPprodpack1)
            End Using
            assqlstrmainpno1 = "0"
            ' Builds a quoted list; codes "" and "X1" become "'','X1'". The empty code is kept so
            ' that blank-HSN lines still match the IN (...) filters.
            assqlstrmainpno1 = String.Join("','", dtToPprodpack1.Rows.Cast(Of DataRow)().Select(Function(row) row.Item("ProdPack")).ToArray())
            ' Join over no rows gives "", so the list becomes "''" and only blank-HSN lines can
            ' match. A single code X1 gives "'X1'".
            assqlstrpack = "'" & assqlstrmainpno1.ToString & "'"
            assqlstrmainpno1 = ""
            dtToPprodpack1.Dispose()


            ' Both counts stay 0 when no tax-ledger party is found. In that case no base rule
            ' below is evaluated.
            Dim vldinvano As Long = 0
            Dim vldcrdtno As Long = 0

            ' Tax-ledger parties (accounttype 20) among the accounts in use, with the rate from
            ' taxplan and gsttype from taxplanstructure. A party appears once per distinct
            ' combination of rate, structure name and gsttype, lowest rate first. The left joins
            ' allow a null rate or gsttype.
            dtGstInAc = pmsFillTable("select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" & cdwhn & ")) order by pcode,percent", asCon)


            ' The tax column expressions are built only when at least one tax-ledger party was
            ' found; otherwise they stay empty strings.
            If dtGstInAc.Rows.Count > 0 Then

                Dim dtrgst2 As DataRow()
                ' vldinvano counts gsttype-2 rows with a rate above 0 and vldcrdtno counts
                ' gsttype-0 rows with a rate above 0. Both are taken before dtGstInAc is reloaded
                ' and are used only in the base-column rule below.
                dtrgst2 = dtGstInAc.Select("gsttype=2 and percent>0")
                ' An account listed with two different positive rates is counted twice here,
                ' because dtGstInAc has one row per rate.
                vldinvano = dtrgst2.Length

                ' Counts gsttype-0 accounts with a positive rate. Together with vldinvano, this
                ' count decides below whether such accounts supply the taxable base.
                dtrgst2 = dtGstInAc.Select("gsttype=0 and percent>0")
                vldcrdtno = dtrgst2.Length

                ' Rows arrive ordered by pcode and then by rising percent. An account's rows
                ' therefore sit next to each other, with its lowest rate first.
                For J As Integer = 0 To dtGstInAc.Rows.Count - 1
                    ' Rows for which MR_SameLedgerAsRowBefore returns True add no tax term and no
                    ' base term, and the loop moves on to the next row.
                    If MR_SameLedgerAsRowBefore(dtGstInAc, J) Then Continue For
                    assqlstrpno = dtGstInAc.Rows(J)("pname").ToString()
                    ' The code and name together form SQL column names that must exist in the
                    ' joined sale or credit tables. The code is used as a whole number. The name
                    ' has dots turned into '@' and spaces removed. Example: pcode "101" and pname
                    ' "Out. GST 9" give [101_Out@GST9] for the tax amount and
                    ' [101_ON_AMT_Out@GST9] for its base. Renaming either side breaks every query
                    ' that uses them.
                    assqlstrpno = assqlstrpno.Replace(".", "@").Replace(" ", "")
                    ' Val reads the leading digits and CLng rounds the result, which is then
                    ' stored back as text in this String variable. A pcode of "0101" therefore
                    ' gives the column prefix 101.
                    assqlstrpno1 = CLng(Val(dtGstInAc.Rows(J)("pcode").ToString()))
                    ' A null gsttype skips every tax-type test, so that account adds to no tax
                    ' column. Its base column is still taken by the null-gsttype branch further
                    ' down.
                    If IsDBNull(dtGstInAc.Rows(J)("gsttype")) = False Then
                        ' gsttype 0 feeds the State/UT column, 2 the Central column, 1 the
                        ' Integrated column and 4 the Cess column. Any other gsttype adds to no
                        ' tax column. Each term wraps SUM in iif, so an account with no amounts
                        ' adds 0 instead of turning the whole sum null.
                        If dtGstInAc.Rows(J)("gsttype") = 0 Then
                            If sgsttx = "" Then
                                sgsttx = "iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                            Else
                                ' For example, two gsttype-0 accounts, 201 and 202, give the iif
                                ' term for 201, then "+", then the iif term for 202.
                                sgsttx = sgsttx & "+iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                            End If
                        End If

                        If dtGstInAc.Rows(J)("gsttype") = 2 Then
                            If cgsttx = "" Then
                                cgsttx = "iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                            Else
                                cgsttx = cgsttx & "+iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                            End If
                        End If
                        If dtGstInAc.Rows(J)("gsttype") = 1 Then
                            If igsttx = "" Then
                                igsttx = "iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                            Else
                                igsttx = igsttx & "+iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                            End If
                        End If
                        If dtGstInAc.Rows(J)("gsttype") = 4 Then
                            If cesstx = "" Then
                                cesstx = "iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                            Else
                                cesstx = cesstx & "+iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                            End If
                        End If
                    End If
                    ' This is the alias of the taxable-base column in the inner queries. The outer
                    ' queries sum the column under this same name, so both uses must stay in step.
                    asvldtxstr5 = "[ON AMT(T)]"
                    ' The test is on cgstdis, not on J. An account whose base is left out
                    ' therefore never leaves a dangling plus at the front of the expression.
                    If cgstdis = "" Then
                        ' asvldtxstr6 is restarted with this account's tax column whenever cgstdis
                        ' is still empty, and extended on later passes.
                        asvldtxstr6 = "iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "])is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                        If IsDBNull(dtGstInAc.Rows(J)("gsttype")) = False Then
                            ' An account's base column (its _ON_AMT_ column) joins the taxable
                            ' value when its gsttype is 2 or 1, or when it is gsttype 0 with a
                            ' zero rate, or gsttype 0 when there is no gsttype-2 account with a
                            ' rate but at least one gsttype-0 account with a rate. A gsttype-0
                            ' account with a rate is otherwise left out. An account with a null
                            ' gsttype is always included. Example: accounts A (type 2, 9%), B
                            ' (type 0, 9%) and C (type 1, 18%) give A's base plus C's base. With
                            ' only B (type 0, 9%) present, B's base is used.
                            If dtGstInAc.Rows(J)("gsttype") = 2 Or dtGstInAc.Rows(J)("gsttype") = 1 Or (dtGstInAc.Rows(J)("gsttype") = 0 And vldinvano = 0 And vldcrdtno >= 1) Then
                                cgstdis = "iif(SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]))"
                            Else
                                ' A null percent becomes "" through ToString, and Val("") is 0. A
                                ' gsttype-0 account with no rate therefore counts as zero-rated,
                                ' and its base is included.
                                If Val(dtGstInAc.Rows(J)("gsttype").ToString()) = 0 And Val(dtGstInAc.Rows(J)("percent").ToString()) = 0 Then
                                    cgstdis = "iif(SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]))"
                                End If
                            End If
                        Else
                            cgstdis = "iif(SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]))"
                        End If
                    Else
                        asvldtxstr6 = asvldtxstr6 & "+iif(SUM([" & assqlstrpno1 & "_" & assqlstrpno & "])is null,0,SUM([" & assqlstrpno1 & "_" & assqlstrpno & "]))"
                        If IsDBNull(dtGstInAc.Rows(J)("gsttype")) = False Then
                            ' Same inclusion rules as the first-term branch above. Only the
                            ' leading plus differs.
                            If dtGstInAc.Rows(J)("gsttype") = 2 Or dtGstInAc.Rows(J)("gsttype") = 1 Or (dtGstInAc.Rows(J)("gsttype") = 0 And vldinvano = 0 And vldcrdtno >= 1) Then
                                cgstdis = cgstdis & "+iif(SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]))"
                            Else
                                If Val(dtGstInAc.Rows(J)("gsttype").ToString()) = 0 And Val(dtGstInAc.Rows(J)("percent").ToString()) = 0 Then
                                    cgstdis = cgstdis & "+iif(SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]))"
                                End If
                            End If
                        Else
                            cgstdis = cgstdis & "+iif(SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]) is null,0,SUM([" & assqlstrpno1 & "_ON_AMT_" & assqlstrpno & "]))"
                        End If
                    End If
                Next
                ' Reloading replaces the account rows, so this must stay after the loop.
                ' StructureName, in brackets, becomes the SQL alias of each tax column. When
                ' several structures share a gsttype, the last row read wins. A gsttype with no
                ' structure keeps its bracketed default.
                dtGstInAc = pmsFillTable("select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure", asCon)
                ' When taxplanstructure is empty, all four default aliases stay in place.
                If dtGstInAc.Rows.Count > 0 Then
                    For J As Integer = 0 To dtGstInAc.Rows.Count - 1
                        If IsDBNull(dtGstInAc.Rows(J)("gsttype")) = False Then
                            If dtGstInAc.Rows(J)("gsttype") = 0 Then
                                ' For example, a gsttype-0 structure named Tax A makes the
                                ' State/UT column alias [Tax A].
                                sgstdis1 = "[" & dtGstInAc.Rows(J)("StructureName").ToString() & "]"
                            End If
                            If dtGstInAc.Rows(J)("gsttype") = 2 Then
                                cgstdis1 = "[" & dtGstInAc.Rows(J)("StructureName").ToString() & "]"
                            End If
                            If dtGstInAc.Rows(J)("gsttype") = 1 Then
                                igstdis1 = "[" & dtGstInAc.Rows(J)("StructureName").ToString() & "]"
                            End If
                            If dtGstInAc.Rows(J)("gsttype") = 4 Then
                                cessdis1 = "[" & dtGstInAc.Rows(J)("StructureName").ToString() & "]"
                            End If
                        End If
                    Next
                End If
                ' A tax type with no account becomes a literal 0 column with a "0" total, so the
                ' outer queries keep the same columns either way. Otherwise the total is SUM over
                ' the column alias.
                If cgsttx = "" Then
                    cgsttx = "0" & " AS " & cgstdis1
                    cgst1pr = 0
                Else
                    ' Two gsttype-2 accounts give (term1+term2) AS alias in the inner select, and
                    ' SUM(alias) outside it. The parentheses make the alias cover the whole sum.
                    cgsttx = "(" & cgsttx & ") AS " & cgstdis1
                    cgst1pr = "SUM(" & cgstdis1 & ")"
                End If
                If sgsttx = "" Then
                    sgsttx = "0" & " AS " & sgstdis1
                    sgst1pr = 0
                Else
                    sgsttx = "(" & sgsttx & ") AS " & sgstdis1
                    sgst1pr = "SUM(" & sgstdis1 & ")"
                End If
                If igsttx = "" Then
                    igsttx = "0" & " AS " & igstdis1
                    igst1pr = 0
                Else
                    igsttx = "(" & igsttx & ") AS " & igstdis1
                    igst1pr = "SUM(" & igstdis1 & ")"
                End If


                If cesstx = "" Then
                    cesstx = "0" & " AS " & cessdis1
                    cessdis1pr = 0
                Else
                    cesstx = "(" & cesstx & ") AS " & cessdis1
                    cessdis1pr = "SUM(" & cessdis1 & ")"
                End If
                ' The base expression is aliased [ON AMT(T)] in the inner query and summed outside
                ' as Taxable Value.
                cgstdis = "(" & cgstdis & ") AS " & asvldtxstr5
                ' asvldtxstr4 becomes SUM([ON AMT(T)]). It supplies the summary's Taxable Value
                ' and is also the first addend of Total Value.
                asvldtxstr4 = "SUM(" & asvldtxstr5 & ")"
            End If

            ' HSNVLD mode lists HSN codes that carry more than one rate instead of building the
            ' summary. Each part query returns one row per HSN code and rate and skips blank
            ' codes. The count below flags codes with more than one such row across the chosen
            ' parts. Example: code X sold at 5 and at 12 gives two rows and is flagged.
            If HSNVLD = True Then


                vldhsnin = ""
                ' Rate is the sum of taxplan percentages for the tax name over accounts whose
                ' gsttype is 0, 1 or 2; cess (4) adds 0. For example, CGST 9 and SGST 9 under one
                ' tax name give 18. Only taxplan rows with applicablefor = 1 count, and a tax name
                ' with no match gives a null rate. When Fast is set, tax rows pair with detail
                ' lines by RecPos. Otherwise they pair by invoice, product, batch and position,
                ' with a null position read as 0 on both sides.
                vldhsnin = "Select HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from(" & _
                  "  " & _
                  " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                  " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & _
                  " product.pname as ProductName,unit.unitname, " & _
                  " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " & _
                  " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
                  " sale.invtype as StateType, saledetail.quantity ,  " & _
                  " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet " & _
                  " from (((((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" & _
                  "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                  " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ") " & _
                  "  left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where " & _
                  " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tflt2 & " " & tflt3 & " " & spnc & "  or product.gstProdCategory is null ) " & _
                  "  AND saledetail.quantity > 0 " & _
                  " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
                  " StateMaster.StateName, sale.gross,product.pno1, " & _
                  " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
                  " sale.invtype, saledetail.quantity , " & _
                  " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) As mrsql3 left join " & _
                  "(Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
                  ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE<>'' group by HSNCODE,mrsql4.taxwprcnt ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

                vldhsnpr = ""
                ' Same rows as the query above, but the category and quantity filters act on the
                ' grouped rows instead of inside the grouping.
                vldhsnpr = "Select HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from( select * from (" & _
                  "  " & _
                  " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                  " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & _
                  " product.pname as ProductName,unit.unitname, " & _
                  " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description  as hsndesc, " & _
                  " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
                  " sale.invtype as StateType, saledetail.quantity ,  " & _
                  " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet " & _
                  " from (((((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" & _
                  "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                  " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ") " & _
                  "  left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where" & _
                  " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") " & _
                  "   " & _
                  " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
                  " StateMaster.StateName, sale.gross,product.pno1, " & _
                  " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
                  " sale.invtype, saledetail.quantity , " & _
                  " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) where (gstProdCategory=1 or gstProdCategory=0 " & tflt2.Replace("product.", "") & " " & tflt3.Replace("product.", "") & " " & spnc.Replace("product.", "") & "  or gstProdCategory is null ) " & _
                  " AND quantity > 0 " & _
                  "   ) As mrsql3 left join " & _
                  "(Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
                  ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE<>'' group by HSNCODE,mrsql4.taxwprcnt"

                ' Credit notes to parties with a non-empty bstno, using the line's taxtype as the
                ' tax name. Only lines with a positive quantity count.
                vldhsncrd = "Select HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from(" & _
                  "  " & _
                  " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                  " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & _
                  " product.pname as ProductName,unit.unitname, " & _
                  " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
                  " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & _
                  " '' as StateType, Creditdetail.quantity ,  " & _
                  " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet " & _
                  " from (((((( (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" & _
                  "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                  " left JOIN CreditDETAIL On " & If(Fast, "Credit_TaxAc.RecPos= creditdetail.AutoInc", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & ") " & _
                  "  left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where party.bstno <> '' AND" & _
                  " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tflt2 & " " & tflt3 & " " & spnc & "  or product.gstProdCategory is null ) and Creditdetail.quantity>0 " & _
                  " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " & _
                  " StateMaster.StateName, Credit.gross,product.pno1, " & _
                  " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount )" & _
                  " As mrsql3 left join " & _
                  "(Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
                  ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE<>'' group by HSNCODE,mrsql4.taxwprcnt"

                ' Same party test as the summary's unregistered credit query. When Fast is set,
                ' the linked sale is found by matching retinvno to 'SALE-' plus the invoice
                ' number. Otherwise it matches retinvno less a "SALE-" or "TOUT-" prefix, or retinvno
                ' as a whole, so "SALE-123" and "123" both reach invoice 123.
                vldhsncrd2 = "Select HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from(" & _
                  "  " & _
                  " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                  " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & _
                  " product.pname as ProductName,unit.unitname, " & _
                  " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
                  " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & _
                  " '' as StateType, Creditdetail.quantity ,  " & _
                  " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet " & _
                  " from (((((( (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" & _
                  "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                  " left JOIN CreditDETAIL On " & If(Fast, "Credit_TaxAc.RecPos= creditdetail.AutoInc ", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & ") " & _
                  "  left join product On Creditdetail.pno1=product.pno1) " & _
                  If(Fast, "  left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno)  ", " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))") & " left join [unit] on product.unit=[unit].unitno where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & tblas4.Rows(0)("STATECODE") & "',sale.gross >" & asvldqty & ",(party.bstno IS NULL OR  party.bstno = '')) AND" & _
                  " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tflt2 & " " & tflt3 & " " & spnc & "  or product.gstProdCategory is null ) AND Creditdetail.quantity>0 " & _
                  " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " & _
                  " StateMaster.StateName, Credit.gross,product.pno1, " & _
                  " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount )" & _
                  " As mrsql3 left join " & _
                  "(Select taxname, sum(txpercnt) As taxwprcnt " & _
                  " from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
                  ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE<>'' group by HSNCODE,mrsql4.taxwprcnt"

                ' Chooses which parts are counted together. When neither lcr nor lcrall is set,
                ' only the sales query is used.
                If lcr And lcrall Then
                    ' UNION ALL keeps every row from each part, so the count is taken over the
                    ' rows of all the chosen parts together.
                    vldhsn = "Select HSNNO,COUNT(HSNNO) AS HSNCOUNT  from( " & vldhsnpr & " union all " & vldhsncrd & " union all " & vldhsncrd2 & ") group by HSNNO HAVING COUNT(HSNNO)>1 order by HSNNO"
                ElseIf lcrall Then
                    vldhsn = "Select HSNNO,COUNT(HSNNO) AS HSNCOUNT  from( " & vldhsnpr & " union all " & vldhsncrd2 & ") group by HSNNO HAVING COUNT(HSNNO)>1 order by HSNNO"
                ElseIf lcr Then
                    vldhsn = "Select HSNNO,COUNT(HSNNO) AS HSNCOUNT  from( " & vldhsnpr & " union all " & vldhsncrd & ") group by HSNNO HAVING COUNT(HSNNO)>1 order by HSNNO"
                ElseIf lcr = False And lcrall = False Then
                    vldhsn = "Select HSNNO,COUNT(HSNNO) AS HSNCOUNT  from( " & vldhsnin & ") group by HSNNO HAVING COUNT(HSNNO)>1 order by HSNNO"
                End If
                ' The count query gives HSNNO and HSNCOUNT, with one row per flagged code, in code
                ' order. Only HSNNO is read from it.
                tblas2.Clear()
                tblas2.Columns.Clear()
                tblas2.Dispose()
                tblas2 = New DataTable
                tblas2 = pmsFillTable(vldhsn, asCon)

                ' Flagged codes are quoted into asvld11, e.g. 'X','Y', for the HSNNO IN (...)
                ' filter of the listing.
                If tblas2.Rows.Count > 0 Then
                    For Each rowhsn1 As DataRow In tblas2.Rows
                        If asvld11 = "" Then
                            asvld11 = "'" & rowhsn1("hsnno") & "'"
                        Else
                            asvld11 = asvld11 & "," & "'" & rowhsn1("hsnno") & "'"
                        End If
                    Next
                    vldhsnin = ""
                    ' The listing queries repeat the part queries but also group by invoice, date
                    ' and product, giving one row per entry.
                    vldhsnin = "Select INVNO,INVDATE,ProductName,HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from( select * from(" & _
                      "  " & _
                      " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                      " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & _
                      " product.pname as ProductName,unit.unitname, " & _
                      " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " & _
                      " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
                      " sale.invtype as StateType, saledetail.quantity ,  " & _
                      " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet " & _
                      " from (((((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" & _
                      "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                      " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ") " & _
                      "  left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where " & _
                      " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") " & _
                      " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
                      " StateMaster.StateName, sale.gross,product.pno1, " & _
                      " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
                      " sale.invtype, saledetail.quantity , " & _
                      " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet) " & _
                      "  where  (gstProdCategory=1 or gstProdCategory=0 " & tflt2.Replace("product.", "") & " " & tflt3.Replace("product.", "") & " " & spnc.Replace("product.", "") & "  or gstProdCategory is null ) " & _
                      "  AND quantity > 0  " & _
                      " ) As mrsql3 left join " & _
                      "(Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
                      ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE<>'' group by INVNO,INVDATE,ProductName,HSNCODE,mrsql4.taxwprcnt ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

                    vldhsnpr = ""
                    ' This repeats the sales listing above. The final choice uses vldhsnin when no
                    ' credit flag is set and vldhsnpr when one is.
                    vldhsnpr = "Select INVNO,INVDATE,ProductName,HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from( select * from (" & _
                      "  " & _
                      " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                      " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & _
                      " product.pname as ProductName,unit.unitname, " & _
                      " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description  as hsndesc, " & _
                      " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
                      " sale.invtype as StateType, saledetail.quantity ,  " & _
                      " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet " & _
                      " from (((((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" & _
                      "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                      " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ") " & _
                      "  left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where" & _
                      " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") " & _
                      " " & _
                      " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
                      " StateMaster.StateName, sale.gross,product.pno1, " & _
                      " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
                      " sale.invtype, saledetail.quantity , " & _
                      " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet)" & _
                      " where (gstProdCategory=1 or gstProdCategory=0 " & tflt2.Replace("product.", "") & " " & tflt3.Replace("product.", "") & " " & spnc.Replace("product.", "") & "  or gstProdCategory is null ) " & _
                      "  AND quantity > 0  " & _
                      ") As mrsql3 left join " & _
                      "(Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
                      ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE<>'' group by INVNO,INVDATE,ProductName,HSNCODE,mrsql4.taxwprcnt"


                    ' This lists credit notes to parties with a non-empty bstno. Unlike the
                    ' matching count query, its join to sale follows the Fast setting.
                    vldhsncrd = "Select INVNO,INVDATE,ProductName,HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from(" & _
                      "  " & _
                      " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                      " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & _
                      " product.pname as ProductName,unit.unitname, " & _
                      " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
                      " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & _
                      " '' as StateType, Creditdetail.quantity ,  " & _
                      " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet " & _
                      " from (((((( (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" & _
                      "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                      " left JOIN CreditDETAIL On " & If(Fast, "Credit_TaxAc.RecPos= creditdetail.AutoInc ", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & ") " & _
                      "  left join product On Creditdetail.pno1=product.pno1)" & _
                      If(Fast, "  left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno)  ", " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))") & " left join [unit] on product.unit=[unit].unitno where party.bstno <> '' AND" & _
                      " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tflt2 & " " & tflt3 & " " & spnc & "  or product.gstProdCategory is null ) " & _
                      " and Creditdetail.quantity>0 " & _
                      " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " & _
                      " StateMaster.StateName, Credit.gross,product.pno1, " & _
                      " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount )" & _
                      " As mrsql3 left join " & _
                      "(Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
                      ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE<>'' group by INVNO,INVDATE,ProductName,HSNCODE,mrsql4.taxwprcnt"

                    ' This lists the remaining credit notes, under the same bstno, state and gross
                    ' rule as the count query for unregistered parties.
                    vldhsncrd2 = "Select INVNO,INVDATE,ProductName,HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from(" & _
                      "  " & _
                      " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                      " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & _
                      " product.pname as ProductName,unit.unitname, " & _
                      " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
                      " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & _
                      " '' as StateType, Creditdetail.quantity ,  " & _
                      " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet " & _
                      " from (((((( (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" & _
                      "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                      " left JOIN CreditDETAIL On " & If(Fast, " Credit_TaxAc.RecPos= creditdetail.AutoInc ", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & ") " & _
                      "  left join product On Creditdetail.pno1=product.pno1) " & _
                      If(Fast, "  left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno)  ", " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))") & " left join [unit] on product.unit=[unit].unitno where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & tblas4.Rows(0)("STATECODE") & "',sale.gross >" & asvldqty & ",(party.bstno IS NULL OR  party.bstno = '')) AND" & _
                      " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tflt2 & " " & tflt3 & " " & spnc & "  or product.gstProdCategory is null )" & _
                      " AND Creditdetail.quantity>0 " & _
                      " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " & _
                      " StateMaster.StateName, Credit.gross,product.pno1, " & _
                      " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount )" & _
                      " As mrsql3 left join " & _
                      "(Select taxname, sum(txpercnt) As taxwprcnt " & _
                      " from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
                      ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE<>'' group by INVNO,INVDATE,ProductName,HSNCODE,mrsql4.taxwprcnt"


                    ' The listing SQL is left in vldhsn, and the method exits without adding a
                    ' table to gsthsn.
                    If lcr And lcrall Then
                        ' INV_DATE is text in day/month/two-digit-year form. Rows are ordered by
                        ' HSN code and then by rate, so the different rates of one code sit
                        ' together.
                        vldhsn = "Select INVNO,FORMAT(INVDATE,'dd/MM/yy') AS [INV_DATE],ProductName AS [PRODUCT],HSNNO,[Rate] " & _
                        " from( " & vldhsnpr & " union all " & vldhsncrd & " union all " & vldhsncrd2 & ")" & _
                        " where HSNNO in (" & asvld11 & ") order by HSNNO,[RATE]"
                    ElseIf lcrall Then
                        vldhsn = "Select INVNO,FORMAT(INVDATE,'dd/MM/yy') AS [INV_DATE],ProductName AS [PRODUCT],HSNNO,[Rate] " & _
                        " from( " & vldhsnpr & " union all " & vldhsncrd2 & ")" & _
                        " where HSNNO in (" & asvld11 & ") order by HSNNO,[RATE]"
                    ElseIf lcr Then
                        vldhsn = "Select INVNO,FORMAT(INVDATE,'dd/MM/yy') AS [INV_DATE],ProductName AS [PRODUCT],HSNNO,[Rate] " & _
                        " from( " & vldhsnpr & " union all " & vldhsncrd & ")" & _
                        " where HSNNO in (" & asvld11 & ") order by HSNNO,[RATE]"
                    ElseIf lcr = False And lcrall = False Then
                        vldhsn = "Select INVNO,FORMAT(INVDATE,'dd/MM/yy') AS [INV_DATE],ProductName AS [PRODUCT],HSNNO,[Rate] " & _
                        " from( " & vldhsnin & ")" & _
                        " where HSNNO in (" & asvld11 & ") order by HSNNO,[RATE]"
                    End If
                    ' tblas2 held only the counts, so after it is cleared the listing SQL in
                    ' vldhsn is the only output of this mode.
                    tblas2.Clear()
                    tblas2.Columns.Clear()
                    tblas2.Dispose()
                    Exit Sub
                Else
                    ' No code has more than one rate, so vldhsn is cleared and the method ends.
                    vldhsn = ""
                    tblas2.Clear()
                    tblas2.Columns.Clear()
                    tblas2.Dispose()
                    Exit Sub
                End If

            End If
            vldhsnin = ""
            ' Sales-only summary query, one row per HSN, description, rate and producttype. A
            ' blank HSN shows as 'BLANK' with the first product name as its description; other
            ' codes take the HSN master description. Service products ('S') add 0 quantity. Total
            ' Value is taxable plus integrated, central, state and cess, e.g. 1000 + 0 + 90 + 90 +
            ' 0 = 1180.
            vldhsnin = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC], IIF(product.producttype='S',0, sum(quantity))as [Total Quantity]," & asvldtxstr4 & " + " & igst1pr & " + " & cgst1pr & " + " & sgst1pr & " + " & cessdis1pr & " AS [Total Value],mrsql4.taxwprcnt as [Rate] , " & asvldtxstr4 & " as [Taxable Value], " & igst1pr & " as [Integrated Tax Amount], " & cgst1pr & " as [Central Tax Amount], " & sgst1pr & " as [State/UT Tax Amount], " & cessdis1pr & " as [Cess Amount]  from(" & _
              " select * from( " & _
              "Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
              " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & _
              " product.pname as ProductName,unit.unitname, " & _
              " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " & _
              " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
              " sale.invtype as StateType, saledetail.quantity ,  " & _
              " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet, " & cgstdis & "," & cgsttx & "," & sgsttx & "," & igsttx & "," & cesstx & _
              " from (((((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" & _
              "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
              " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ") " & _
              "  left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where " & _
              " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ")  " & _
              " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
              " StateMaster.StateName, sale.gross,product.pno1, " & _
              " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
              " sale.invtype, saledetail.quantity , " & _
              " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet )" & _
              " where  (gstProdCategory=1 or gstProdCategory=0 " & tflt2.Replace("product.", "") & " " & tflt3.Replace("product.", "") & " " & spnc.Replace("product.", "") & "  or gstProdCategory is null )" & _
              " AND quantity > 0 ) As mrsql3 left join " & _
              "(Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
              ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " & tflt4 & "  group by HSNCODE,hsndesc,mrsql4.taxwprcnt,product.producttype  ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

            vldhsnpr = ""
            ' The '2'-suffixed names let the wrapper query sum them into the report names. The
            ' credit queries reuse these names and this column order.
            vldhsnpr = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC_1], IIF(product.producttype='S',0, sum(quantity)) as [Total Quantity2],(" & asvldtxstr4 & " + " & igst1pr & " + " & cgst1pr & " + " & sgst1pr & " + " & cessdis1pr & ") AS [Total Value2],mrsql4.taxwprcnt as [Rate] , " & _
              asvldtxstr4 & " as [Taxable Value2], " & igst1pr & " as [Integrated Tax Amount2], " & cgst1pr & " as [Central Tax Amount2], " & sgst1pr & " as [State/UT Tax Amount2], " & cessdis1pr & " as [Cess Amount2]  from(" & _
              " select * from( " & _
              " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
              " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & _
              " product.pname as ProductName,unit.unitname, " & _
              " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description  as hsndesc, " & _
              " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
              " sale.invtype as StateType, saledetail.quantity ,  " & _
              " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet, " & cgstdis & "," & cgsttx & "," & sgsttx & "," & igsttx & "," & cesstx & _
              " from (((((( (Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as sale " & _
              " left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
              " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ") " & _
              "  left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where" & _
              " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") " & _
              " " & _
              " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
              " StateMaster.StateName, sale.gross,product.pno1, " & _
              " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
              " sale.invtype, saledetail.quantity , " & _
              " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet )" & _
              " where  (gstProdCategory=1 or gstProdCategory=0 " & tflt2.Replace("product.", "") & " " & tflt3.Replace("product.", "") & " " & spnc.Replace("product.", "") & "  or gstProdCategory is null )" & _
              " AND quantity > 0  " & _
              " ) As mrsql3 left join " & _
              "(Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
              ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " & tflt4 & "  group by HSNCODE,hsndesc,mrsql4.taxwprcnt,product.producttype "


            ' Credit-note quantities and amounts are multiplied by -1, so the outer sum nets them
            ' against sales. Example: sales taxable 1000 and a credit of 200 for the same HSN and
            ' rate give 800. Column names and order must match vldhsnpr, since UNION ALL takes
            ' names and positions from its first query. Only parties with a non-empty bstno are
            ' read here.
            vldhsncrd = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC_1], IIF(product.producttype='S',0, sum(quantity))*(-1) as [Total Quantity2],(" & asvldtxstr4 & " + " & igst1pr & " + " & cgst1pr & " + " & sgst1pr & " + " & cessdis1pr & ")*(-1) AS [Total Value2],mrsql4.taxwprcnt as [Rate] , " & _
              asvldtxstr4 & "*(-1) as [Taxable Value2], " & igst1pr & "*(-1) as [Integrated Tax Amount2], " & cgst1pr & "*(-1) as [Central Tax Amount2], " & sgst1pr & "*(-1) as [State/UT Tax Amount2], " & cessdis1pr & "*(-1) as [Cess Amount2]  from(" & _
              " " & _
              " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
              " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & _
              " product.pname as ProductName,unit.unitname, " & _
              " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " & _
              " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & _
              " '' as StateType, Creditdetail.quantity ,  " & _
              " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " & cgstdis & "," & cgsttx & "," & sgsttx & "," & igsttx & "," & cesstx & _
              " from ((((((( (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" & _
              "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
              " left JOIN CreditDETAIL On " & If(Fast, " Credit_TaxAc.RecPos= creditdetail.AutoInc ", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & " )" & _
              "   left join product On Creditdetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)" & If(Fast, "  left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno)  ", " left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))") & " left join [unit] on product.unit=[unit].unitno where party.bstno <> '' AND" & _
              " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tflt2 & " " & tflt3 & " " & spnc & "  or product.gstProdCategory is null )" & _
              " and Creditdetail.quantity>0 " & _
              " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " & _
              " StateMaster.StateName, Credit.gross,product.pno1, " & _
              " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,HSNMASTER.description )" & _
              " As mrsql3 left join " & _
              "(Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
              ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by HSNCODE,mrsql4.taxwprcnt,product.producttype,hsndesc "

            ' Credit notes to parties with no bstno. When the party's state differs from the
            ' company's, the note counts only if the linked sale's gross exceeds asvldqty.
            ' Otherwise it counts only when bstno is empty, so notes carrying a bstno are left to
            ' vldhsncrd. With asvldqty at 250000, an out-of-state note against a sale of 300000 is
            ' included and one against 200000 is not. A note with no matching sale has a null
            ' gross and fails the threshold test.
            vldhsncrd2 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC_1], IIF(product.producttype='S',0, sum(quantity))*(-1) as [Total Quantity2],(" & asvldtxstr4 & " + " & igst1pr & " + " & cgst1pr & " + " & sgst1pr & " + " & cessdis1pr & ")*(-1) AS [Total Value2],mrsql4.taxwprcnt as [Rate] , " & _
              asvldtxstr4 & "*(-1) as [Taxable Value2], " & igst1pr & "*(-1) as [Integrated Tax Amount2], " & cgst1pr & "*(-1) as [Central Tax Amount2], " & sgst1pr & "*(-1) as [State/UT Tax Amount2], " & cessdis1pr & "*(-1) as [Cess Amount2]  from(" & _
              " " & _
              " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
              " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & _
              " product.pname as ProductName,unit.unitname, " & _
              " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " & _
              " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & _
              " '' as StateType, Creditdetail.quantity ,  " & _
              " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " & cgstdis & "," & cgsttx & "," & sgsttx & "," & igsttx & "," & cesstx & _
              " from ((((((( (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" & _
              "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
              " left JOIN CreditDETAIL On " & If(Fast, " Credit_TaxAc.RecPos= creditdetail.AutoInc ", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & " )" & _
              "   left join product On Creditdetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)" & If(Fast, "  left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno)  ", " left join sale On (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno, 6,len(creditdetail.retinvno)) = sale.invno) Or creditdetail.retinvno = sale.invno))") & " left join [unit] On product.unit=[unit].unitno where iif((party.bstno Is NULL Or  party.bstno = '') and Party.STATECODE <> '" & tblas4.Rows(0)("STATECODE") & "',sale.gross >" & asvldqty & ",(party.bstno IS NULL OR  party.bstno = '')) AND" & _
              " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & assqlstrpack & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & tflt2 & " " & tflt3 & " " & spnc & "  or product.gstProdCategory is null )" & _
              " AND  Creditdetail.quantity>0 " & _
              " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " & _
              " StateMaster.StateName, Credit.gross,product.pno1, " & _
              " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,HSNMASTER.description  )" & _
              " As mrsql3 left join " & _
              "(Select taxname, sum(txpercnt) As taxwprcnt " & _
              " from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " & _
              ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by HSNCODE,mrsql4.taxwprcnt,product.producttype,hsndesc "


            ' Sums the suffixed columns of the chosen parts into the report names. The result has
            ' one row per HSN, description and rate, ordered by HSN then rate. lcr adds notes to
            ' parties with a bstno, lcrall adds the others, and both adds both.
            If lcr And lcrall Then
                ' Grouping by HSNNO, Description and Rate merges the goods and service rows that
                ' each part splits by producttype. It also nets the sales and credit-note rows,
                ' and UQC takes the first value in each group.
                vldhsnin = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value],[Rate] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount]  from( " & vldhsnpr & " union all " & vldhsncrd & " union all " & vldhsncrd2 & ") group by HSNNO,[Description],[Rate] order by HSNNO,[Rate]"
            ElseIf lcrall Then
                vldhsnin = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value],[Rate] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount]  from( " & vldhsnpr & " union all " & vldhsncrd2 & ") group by HSNNO,[Description],[Rate] order by HSNNO,[Rate]"
            ElseIf lcr Then
                vldhsnin = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value],[Rate] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount]  from( " & vldhsnpr & " union all " & vldhsncrd & ") group by HSNNO,[Description],[Rate] order by HSNNO,[Rate]"
            ElseIf lcr = False And lcrall = False Then
                ' Sales only: regroups so that goods and service rows of one HSN, split by
                ' producttype above, merge when description, rate and UQC agree.
                vldhsnin = "Select a.HSNNO,a.Description,a.UQC,sum(a.[Total Quantity]) as [Total Quantity],Sum(a.[Total Value]) as [Total Value],a.Rate,Sum(a.[Taxable Value]) as [Taxable Value],Sum(a.[Integrated Tax Amount]) as [Integrated Tax Amount],Sum(a.[Central Tax Amount]) as [Central Tax Amount],Sum(a.[State/UT Tax Amount]) as [State/UT Tax Amount],Sum(a.[Cess Amount]) as [Cess Amount] from ( " & vldhsnin & ") as a group by a.HSNNO,a.Description,a.Rate,a.UQC"
            End If

        Else

            ' Path for anything other than "PMS": delivery challans. HSNCODE is always '', so
            ' every challan falls in one blank-HSN row with a fixed UQC. A party in the company's
            ' state gets CGST and SGST of half the rate each; any other party gets IGST at the
            ' full rate. Example: 1000 at rate 18 gives 90 + 90 in-state, or 180 out of state. The
            ' rate is reversechargetax when rbreversecharge is above 0, else the challan's TAXPER.
            ' Types B and P are read here and T in the next query.
            vldhsnin = "" & _
            "Select IIF(HSNCODE='','',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description2],'PCS-Pieces' AS [UQC],invno, (quantity) as [Total Quantity2],([Taxable Value2]+[CGST]+[SGST]+[IGST]+[CESS]) AS [Total Value2] , ([Taxable Value2]) as [Taxable Value3], ([IGST]) as [IGST2], ([CGST]) as [CGST2], ([SGST]) as [SGST2], ([Cess]) as [Cess2]  from( " & _
            " Select doctype,invno,seriesname,csno , invdate, PartyCode, PartyName,bstno, STATECODE, " & _
            " StateName, gross, " & _
            " ProductName,unitname,HSNCODE,Ctaxper, StateType, quantity, [Taxable Value2], " & _
            " iif(STATECODE = '" & tblas4.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr/2)/100),0),0) as [CGST]," & _
            "iif(STATECODE = '" & tblas4.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr/2)/100),0),0) as [SGST]," & _
            "iif(STATECODE <> '" & tblas4.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr)/100),0),0) as [IGST], [CESS] from (" & _
            " Select doctype,invno,seriesname,csno , invdate, PartyCode, PartyName,bstno, STATECODE, " & _
            " StateName, gross, " & _
            " ProductName,unitname,HSNCODE,Ctaxper, StateType, quantity, [Taxable Value2], IIF(VAL(rbreversecharge)>0,reversechargetax,Ctaxper) AS taxpr,[CESS] from (" & _
            " Select distinct 'S' as doctype,Chalan.cno as invno,'' as seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
            " StateMaster.StateName, chalan.rtotal as gross, " & _
            " chalandetail.desc as ProductName,'' as unitname, " & _
            " '' as HSNCODE, " & _
            " Chalan.TAXPER as Ctaxper, '' as StateType, chalan.Pks as quantity, Chalan.GTotal as [Taxable Value2],Chalan.rbreversecharge,Chalan.reversechargetax,Chalan.rbtaxapplicable, Chalan.ETaxAmount as [CESS] " & _
            " from ((Chalan left join Chalandetail On Chalan.cno=Chalandetail.cno)left join party On Chalan.ccode=Party.pcode)left join statemaster On party.statecode=statemaster.statecode " & _
            " where chalan.ctype in('B','P') and Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  )))" & _
            "group by HSNCODE,invno,quantity,[Taxable Value2],[CGST],[SGST],[IGST],[CESS] "

            ' Grouping by invno together with the header amounts collapses the
            ' one-row-per-detail-line join into one row per challan. GTotal, Pks and ETaxAmount
            ' are therefore counted once per challan, not once per detail line.
            vldhsnpr = "" & _
            "Select IIF(HSNCODE='','',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description2],'PCS-Pieces' AS [UQC],invno, (quantity) as [Total Quantity2],([Taxable Value2]+[CGST]+[SGST]+[IGST]+[CESS]) AS [Total Value2] , ([Taxable Value2]) as [Taxable Value3], ([IGST]) as [IGST2], ([CGST]) as [CGST2], ([SGST]) as [SGST2], ([Cess]) as [Cess2]  from( " & _
            " Select doctype,invno,seriesname,csno , invdate, PartyCode, PartyName,bstno, STATECODE, " & _
            " StateName, gross, " & _
            " ProductName,unitname,HSNCODE,Ctaxper, StateType, quantity, [Taxable Value2], " & _
            " iif(STATECODE = '" & tblas4.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr/2)/100),0),0) as [CGST]," & _
            "iif(STATECODE = '" & tblas4.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr/2)/100),0),0) as [SGST]," & _
            "iif(STATECODE <> '" & tblas4.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr)/100),0),0) as [IGST], [CESS] from (" & _
            " Select doctype,invno,seriesname,csno , invdate, PartyCode, PartyName,bstno, STATECODE, " & _
            " StateName, gross, " & _
            " ProductName,unitname,HSNCODE,Ctaxper, StateType, quantity, [Taxable Value2], IIF(VAL(rbreversecharge)>0,reversechargetax,Ctaxper) AS taxpr,[CESS] from (" & _
            " Select distinct 'S' as doctype,Chalan.cno as invno,'' as seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
            " StateMaster.StateName, chalan.rtotal as gross, " & _
            " chalandetail.desc as ProductName,'' as unitname, " & _
            " '' as HSNCODE, " & _
            " Chalan.TAXPER as Ctaxper, '' as StateType, chalan.Pks as quantity, Chalan.GTotal as [Taxable Value2],Chalan.rbreversecharge,Chalan.reversechargetax,Chalan.rbtaxapplicable, Chalan.ETaxAmount as [CESS] " & _
            " from ((Chalan left join Chalandetail On Chalan.cno=Chalandetail.cno)left join party On Chalan.ccode=Party.pcode)left join statemaster On party.statecode=statemaster.statecode " & _
            " where chalan.ctype in('T') and Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  )))" & _
            "group by HSNCODE,invno,quantity,[Taxable Value2],[CGST],[SGST],[IGST],[CESS] "


            ' Sums both challan groups per HSNNO and UQC. This layout has no Rate column: HSNNO,
            ' Description, UQC, quantity, total value, taxable value, integrated, central,
            ' state/UT, cess.
            vldhsnin = "Select HSNNO,IIF(HSNNO='',FIRST([Description2]),'') AS [Description],[UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) as [Total Value] , sum([Taxable Value3]) as [Taxable Value], sum([IGST2]) AS [Integrated Tax Amount], SUM([CGST2]) AS [Central Tax Amount], SUM(SGST2) AS [State/UT Tax Amount],SUM([Cess2]) AS [Cess Amount]  from(" & vldhsnin & " union all " & vldhsnpr & ")group by HSNNO,[UQC] order by HSNNO"

        End If

        ' vldhsnin is the final query on both paths, so the table's column layout depends on the
        ' path. The sales path has Rate in column 5, and the Chalan path has no Rate column.
        tblas2.Clear()
        tblas2.Columns.Clear()
        tblas2.Dispose()
        tblas2 = New DataTable
        tblas2 = pmsFillTable(vldhsnin, asCon)
        ' DBNull becomes "" in String columns and 0 in Double columns. Columns of other types keep
        ' DBNull.
        For Each vldsssdr As DataRow In tblas2.Rows
            For Each column As DataColumn In tblas2.Columns
                If column.DataType Is GetType(String) AndAlso IsDBNull(vldsssdr(column)) Then
                    vldsssdr(column) = String.Empty
                ElseIf column.DataType Is GetType(Double) AndAlso IsDBNull(vldsssdr(column)) Then
                    vldsssdr(column) = 0
                End If
            Next
        Next
        ' The fixed name is how the table is found again. The pflag copy below looks it up in
        ' gsthsn by this name.
        tblas2.TableName = "HSN DETAIL"
        ' A table of this name from an earlier run is replaced, since DataSet table names are
        ' unique.
        If gsthsn.Tables.Contains("HSN DETAIL") Then gsthsn.Tables.Remove("HSN DETAIL")
        ' From here on the table belongs to gsthsn, and the pflag copy reads it back through the
        ' DataSet.
        gsthsn.Tables.Add(tblas2)

        ' Data row rp is copied to dtMain row rp + 3 and the totals to row 1, at the same column
        ' positions as in tblas2.
        If pflag Then
            ' dtMain must already have at least two rows, and at least as many columns as the
            ' result table, because each loop pass appends one row before writing row rp + 3. With
            ' exactly two rows, row 2 is this blank row, the data starts at row 3, and row 1 gets
            ' the totals. With more rows, the writes still start at row 3, and the appended rows
            ' stay blank at the end.
            mr1 = dtMain.NewRow

            dtMain.Rows.Add(mr1)
            tblas2.Dispose()
            tblas2 = New DataTable
            Dim msttl As String
            If (gsthsn.Tables.Contains("HSN DETAIL")) Then
                ' This reads back the same table object that was just added to gsthsn.
                tblas2 = gsthsn.Tables("HSN DETAIL")
                dtm.Dispose()
                dtm = New DataTable
                ' The distinct HSNNO count includes 'BLANK'. The loop takes that one off when it
                ' meets a 'BLANK' cell, so codes X, Y and BLANK give 2.
                dtm = tblas2.DefaultView.ToTable(True, "HSNNO")
                ' msttl1 starts as the distinct code count and is lowered by one only when a
                ' 'BLANK' cell is met.
                Dim msttl1 As Integer = dtm.Rows.Count
                ' Compute over an empty table gives DBNull, which ToString and Val turn into 0.
                mshsn = Val(tblas2.Compute("sum([Total Value])", "").ToString)
                mshsn1 = Val(tblas2.Compute("sum([Taxable Value])", "").ToString)
                mshsn4 = Val(tblas2.Compute("sum([Integrated Tax Amount])", "").ToString)
                mshsn2 = Val(tblas2.Compute("sum([Central Tax Amount])", "").ToString)
                mshsn3 = Val(tblas2.Compute("sum([State/UT Tax Amount])", "").ToString)
                mshsn5 = Val(tblas2.Compute("sum([Cess Amount])", "").ToString)
                For rp As Integer = 0 To tblas2.Rows.Count - 1
                    mr1 = dtMain.NewRow
                    dtMain.Rows.Add(mr1)
                    ' In the sales layout, columns 3 to 10 are quantity, total value, rate,
                    ' taxable value, integrated, central, state/UT and cess. So columns 4 and 6 to
                    ' 10 are formatted and quantity is not. In the Chalan layout, column 5 is
                    ' Taxable Value and there is no column 10, so columns 4 to 9 are formatted.
                    For cp As Integer = 0 To tblas2.Columns.Count - 1
                        ' Column 2 is UQC in both layouts. The text that findstr returns for it is
                        ' written in place of the raw value.
                        If cp = 2 Then
                            msttl = findstr(tblas2.Rows(rp).Item(cp).ToString)
                            dtMain.Rows(rp + 3).Item(cp) = msttl
                        Else
                            ' 'BLANK' is written as an empty cell.
                            If tblas2.Rows(rp).Item(cp).ToString = "BLANK" Then
                                dtMain.Rows(rp + 3).Item(cp) = ""
                                ' Every 'BLANK' cell sets the same value, the distinct count less
                                ' one, so a repeat changes nothing.
                                msttl1 = dtm.Rows.Count - 1
                            Else
                                ' dtMain's column must accept the value. If the assignment fails,
                                ' the method ends through DataFailed with the rows written so far
                                ' left in place.
                                dtMain.Rows(rp + 3).Item(cp) = tblas2.Rows(rp).Item(cp)
                            End If
                        End If
                        ' Columns 4 to 10, except Rate, are rewritten as text with two decimals, e.g. 1180 as
                        ' "1180.00". Text that is not a number becomes "0.00".
                        If (cp = 4 Or cp = 5 Or cp = 6 Or cp = 7 Or cp = 8 Or cp = 9 Or cp = 10) And tblas2.Columns(cp).ColumnName <> "Rate" Then
                            dtMain.Rows(rp + 3).Item(cp) = (Format(Val(dtMain.Rows(rp + 3).Item(cp).ToString), "########0.00"))
                        End If
                    Next
                Next


                ' Row 1 holds the count of non-blank HSN codes in column 0. The totals of value,
                ' taxable value, integrated, central, state/UT tax and cess go under the columns
                ' of those names.
                dtMain.Rows(1).Item(0) = msttl1
                ' The total columns are found by name, so the totals land under the right headings
                ' in both layouts even though their positions differ.
                dtMain.Rows(1).Item(tblas2.Columns("Total Value").Ordinal) = Format(mshsn, "#########0.00")
                dtMain.Rows(1).Item(tblas2.Columns("Taxable Value").Ordinal) = Format(mshsn1, "#########0.00")
                dtMain.Rows(1).Item(tblas2.Columns("Integrated Tax Amount").Ordinal) = Format(mshsn4, "#########0.00")
                dtMain.Rows(1).Item(tblas2.Columns("Central Tax Amount").Ordinal) = Format(mshsn2, "#########0.00")
                dtMain.Rows(1).Item(tblas2.Columns("State/UT Tax Amount").Ordinal) = Format(mshsn3, "#########0.00")
                dtMain.Rows(1).Item(tblas2.Columns("Cess Amount").Ordinal) = Format(mshsn5, "#########0.00")
            End If
        End If
        ' This keeps the normal path from running into the error handler below.
        Exit Sub
' Rows already added to dtMain before a failure stay there, and vldhsn keeps whatever it held
' before the failure.
DataFailed:
        ' The message box is the only report of a failure. The caller gets no error and no return
        ' value to test.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Module
