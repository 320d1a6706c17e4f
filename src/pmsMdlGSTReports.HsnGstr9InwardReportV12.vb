' Builds the inward-supply HSN summary by generating Access SQL at run time and running it over
' OleDb. A selection form decides whether purchases, transfers in or both are scanned. Those
' documents give, in turn, the tax ledgers used, the product codes and the HSN codes, and each
' list is fed to the next query as an IN list. The ledgers become per-ledger column expressions
' that are summed into taxable value and IGST, CGST, SGST and cess. These expressions are spliced
' into purchase and debit-note queries, which are unioned and grouped by HSN and rate according to
' the two debit flags, and the result replaces dtMain.
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports
#Region "GSTR9INREPORT"
    ''' <summary>
    ''' Fills dtMain with the inward-supply HSN summary for the date range: one row per HSN,
    ''' description and rate, with quantity, taxable value and each tax.
    ''' </summary>
    Friend Sub MR_HSNGSTR9INREPORTV1_2(ByRef dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal oninvdt As Boolean, ByVal asCon As OleDbConnection, Optional ByVal ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional ByVal useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional lcrall As Boolean = False)
        ' Any run-time error moves on to the next statement. A query the provider rejects
        ' therefore leaves its target variable or table as it was, and the method goes on building
        ' later SQL from whatever strings it already holds.
        On Error Resume Next
        Dim rsTemp As New DataTable
        Dim asPara As New DataTable
        Dim asNet As New DataTable
        Dim asNetOther As New DataTable
        Dim ascomp As New DataTable
        Dim rsOther As New DataTable
        Dim asStructure As New DataTable
        Dim dtTaxplan As New DataTable
        Dim asParty As New DataTable
        Dim ascompany As New DataTable
        Dim dtB2C As New DataTable
        Dim dtGstStruc As New DataTable
        Dim sSql As String
        ' Scratch string for each String.Join result below. Its value is copied into sTaxPer or
        ' sPnoList, and it is then reset to an empty string.
        Dim flAdd_asOtherName As String
        Dim dCRLimit As Double
        Dim NetTaxableVal As Double = 0
        Dim NetIgst As Double = 0
        Dim NetCgst As Double = 0
        Dim NetSgst As Double = 0
        Dim NetCess As Double = 0
        Dim gstdt As Double = 0
        Dim asTenant As DataTable = New DataTable
        Dim asParty1 As DataTable = New DataTable
        Dim sMrCode As String
        Dim sMrCodeName As String
        Dim asHsnDesc As String
        Dim asDescName As String
        Dim sTitle As String
        Dim asStr As String
        ' sgstDesc, asDescName, sTitle2 and sTitle start as Nothing, which the = "" tests in the
        ' ledger loop treat as empty. They end up holding the SGST, CGST, IGST and cess column
        ' expressions, each with its AS alias.
        Dim sgstDesc As String
        Dim sTitle2 As String
        ' sAsReportname and asMrcode hold SQL column references: the date column of purchase and
        ' of transfer in. They are concatenated directly before BETWEEN in the WHERE clauses.
        Dim sAsReportname As String
        Dim asMrcode As String
        ' nhstr and the three Sum strings each become either SUM(alias) or the literal 0. They are
        ' spliced unchanged into the select lists and the Total Value expression of every outer
        ' query; nhstr is the IGST one.
        Dim nhstr As String
        Dim sCgstSum As String
        Dim sSgstSum As String
        Dim sCessSum As String
        Dim asloop As Integer
        ' oninvdt switches the date filter for purchases and transfers in from the entry date
        ' (sdate) to the invoice date. Debit notes always filter on creditdate.
        If oninvdt = True Then
            ' Example: with oninvdt set, a purchase filter reads purchase.invdate between #..# and
            ' #..#, and a transfer filter uses Transferin.invdate.
            sAsReportname = "purchase.invdate"
            asMrcode = "Transferin.invdate"
        Else
            sAsReportname = "purchase.sdate"
            asMrcode = "Transferin.sdate"
        End If


        dtTaxplan = pmsFillTable("Select * from taxplan", asCon)

        sSql = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        rsTemp = pmsFillTable(sSql, asCon)
        If rsTemp.Rows.Count > 0 Then
            If Val(rsTemp.Rows(0)("ugross")) > 0 Then
                dCRLimit = rsTemp.Rows(0)("ugross")
                rsTemp.Dispose()
            Else
                dCRLimit = 250000
            End If
        Else
            dCRLimit = 250000
        End If

        dtGstStruc = pmsFillTable("select * from taxplanstructure", asCon)

        asParty = pmsFillTable("select * from Party", asCon)


        ascompany = pmsFillTable("select * from Company", asCon)

        Dim sTenant As String = ""
        Dim asGstcomp As Integer
        Dim iForI As Integer
        ' Every query below takes its range from P_Dt1 and P_Dt2. The FromDate and ToDate
        ' arguments are overwritten here, before any SQL is built.
        FromDate = P_Dt1
        ToDate = P_Dt2

        Dim dtMain1 As New DataTable
        Dim dtMain2 As New DataTable
        Dim dtMain3 As New DataTable
        Dim dtMain4 As New DataTable
        ' sMainSql1 to sMainSql4 end up holding the purchase query, the purchase query renamed for
        ' unions, and the registered and unregistered debit-note queries. sMainSql1 is finally
        ' replaced by the combination that runs, and sMainSql1 and sMainSql2 are also borrowed
        ' earlier as scratch strings.
        Dim sMainSql1 As String
        Dim sMainSql2 As String
        Dim sMainSql3 As String
        Dim sMainSql4 As String

        Dim hsncode As String
        ' nilallstr is the one category clause the flags set. It is placed inside the
        ' parenthesised OR list of each product filter, so ExAll gives (gstProdCategory=1 or
        ' gstProdCategory=0 or gstProdCategory=3 or gstProdCategory is null).
        Dim nilallstr As String
        Dim nilonly As String
        Dim exmptall As String
        Dim exmptonly As String
        Dim nongstallstr As String
        Dim nongstonly As String
        iForI = 0
        asGstcomp = 0
        nilallstr = ""
        nilonly = ""
        exmptall = ""
        exmptonly = ""
        nongstallstr = ""
        nongstonly = ""
        hsncode = ""
        ' Only one category clause is kept. Each later check overwrites the one before, so the
        ' NonGst flags take precedence over Nil, then Exempt, then ExNil. Categories 0, 1 and null
        ' are always included.
        If ExNilAll = True Then
            nilallstr = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        ' The Hsn variant of each flag adds exactly the same clause as its All variant, so within
        ' this method each pair is interchangeable.
        If ExNilHsn = True Then
            nilallstr = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If


        If ExAll = True Then

            nilallstr = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            nilallstr = " or product.gstProdCategory=3 "
        End If

        If NilAll = True Then

            nilallstr = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            nilallstr = " or product.gstProdCategory=2 "
        End If

        If NonGstAll = True Then
            nilallstr = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            nilallstr = " or product.gstProdCategory=4 "
        End If

        ' NonOpt clears every extra category clause, so only categories 0, 1 and null remain.
        If NonOpt = True Then
            nilallstr = ""
            nilonly = ""
            exmptall = ""
            exmptonly = ""
            nongstallstr = ""
            nongstonly = ""
            hsncode = ""
        End If

        ' iForI chooses the documents scanned for tax ledgers and products: 1 for purchases, 2 for
        ' transfers in, 3 for both. It starts at 1, and only the selection grid below can change
        ' it.
        iForI = 1
        If useCusParty Then
            ' These four strings are passed to JK_LoadCusparty as its setup values. sMainSql1 and
            ' sMrCode get new values further down, and sMrCodeName and asHsnDesc are read nowhere
            ' else, so only this call sees these values.
            sMainSql1 = "|SL|PURCHASE,TRANSFERIN"
            sMrCode = "Select All"
            sMrCodeName = "1000"
            asHsnDesc = "1"
            JK_LoadCusparty(sMainSql1, 1, sMrCode, sMrCodeName, asHsnDesc, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' If the selection form is closed without choosing, the method returns and dtMain is
            ' left unchanged.
            If JK_FrmCusparty.JK_Close Then Exit Sub
            ' Row 0 of the selection grid picks purchases and row 1 picks transfers in. Both rows
            ' give 3, and either one alone gives 1 or 2. If neither is ticked, the value stays 1.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                iForI = 3
            Else
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    iForI = 1
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        iForI = 2
                    End If
                End If
            End If
            ' The form is closed only after both grid rows have been read, since iForI depends on
            ' their ticks.
            JK_FrmCusparty.Close()
        Else
            ' Without the selection form, only purchases are scanned.
            iForI = 1
        End If

        ' qrstr holds the query being assembled and sqlrstr2 holds its debit-note part. Both are
        ' reset and reused for the product search further down.
        Dim qrstr As String
        Dim sqlrstr2 As String
        qrstr = ""
        sqlrstr2 = ""

        Dim rspur As DataTable = New DataTable
        ' Dates are written as Access literals #MM/dd/yyyy#. The backslash before each slash makes
        ' Format emit a literal slash whatever the culture's date separator, so the provider
        ' always reads the month first.
        If iForI = 1 Then
            ' Collects the tax accounts used by purchase lines in the range; debit notes are added
            ' when either debit flag is set. UNION keeps each account once.
            qrstr = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where " & sAsReportname & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ' Either debit flag is enough to bring debit-note ledgers into this list, whereas the
            ' final query choice treats lcr and lcrall separately.
            If lcr = True Or lcrall = True Then
                sqlrstr2 = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                qrstr = qrstr & " UNION " & sqlrstr2
            End If

        Else
            ' Purchase and transfer-in lines join taxplan through their taxper field, and debit
            ' lines join it through taxtype. In each case taxplan.account is the ledger code
            ' collected.
            If iForI = 2 Then
                qrstr = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where " & asMrcode & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr = True Or lcrall = True Then
                    sqlrstr2 = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    qrstr = qrstr & " UNION " & sqlrstr2
                End If
            Else
                If iForI = 3 Then
                    sMainSql1 = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where " & sAsReportname & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    sMainSql2 = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where " & asMrcode & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    qrstr = sMainSql1 & " UNION " & sMainSql2
                    If lcr = True Or lcrall = True Then
                        sqlrstr2 = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                        qrstr = qrstr & " UNION " & sqlrstr2
                    End If
                End If
            End If
        End If

        ' sTaxPer receives the comma list of tax ledger codes. It is used once, in the party.pcode
        ' IN clause of the ledger query.
        Dim sTaxPer As String
        Dim strline As String

        sTaxPer = ""
        rspur = New DataTable
        ' The adapter gets its own connection built from the same connection string. Fill opens
        ' and closes it, so asCon's state is not touched.
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(qrstr, cn)
            da.Fill(rspur)
        End Using

        sTaxPer = "0"
        ' strline is the separator for the next String.Join. The Cast(Of Object) there leaves row
        ' typed Object, so row.Item is bound at run time to each DataRow.
        strline = ","
        ' Tax account codes are joined into a comma list for the IN clause of the account query,
        ' such as 101,102,110. With no documents in the range the list is empty, and everything
        ' below is skipped, leaving dtMain as passed in.
        flAdd_asOtherName = String.Join(strline, rspur.Rows.Cast(Of Object)().Select(Function(row) row.Item("acc_cd")).ToArray())
        sTaxPer = flAdd_asOtherName.ToString()
        flAdd_asOtherName = ""
        ' rspur is released once its ledger codes are captured in sTaxPer; nothing later reads the
        ' table.
        rspur.Dispose()


        If sTaxPer = "" Then
        Else
            Dim asCountCgsts As Integer
            Dim dtcgst As New DataTable
            Dim dtigst As New DataTable
            Dim dtsgst As New DataTable
            Dim dtcess As New DataTable
            Dim pnodt31 As New DataTable
            Dim pnodt51 As New DataTable
            Dim pnodtpur As DataTable = New DataTable
            Dim rscgstfldstr As String
            Dim rsigstfldstr As String
            Dim taxpnamecgst As String
            Dim taxpnamesgst As String
            Dim taxpnameigst As String
            Dim taxpnamecess As String
            ' sPnoList holds first the product-code list and then the quoted HSN list. Only the
            ' HSN form reaches the main queries.
            Dim sPnoList As String
            ' sDescription collects the taxable-base expression: one iif(SUM(...)) term per chosen
            ' ledger, joined with +.
            Dim sDescription As String
            Dim sMrcode2 As String
            ' pnamesearch and pcodepcgst together form the [pcode_name] column name for the ledger
            ' being visited.
            Dim pnamesearch As String
            Dim pcodepcgst As Long
            ' iCGst and iSGst count positive-rate CGST and SGST rows, which feed the taxable-base
            ' rule inside the ledger loop.
            Dim iCGst As Long
            Dim iSGst As Long


            asCountCgsts = 1
            qrstr = ""
            sqlrstr2 = ""
            rscgstfldstr = ""
            rsigstfldstr = ""
            ' These defaults stand only when no taxplanstructure row carries the matching gsttype.
            taxpnamecgst = "[CGST]"
            taxpnamesgst = "[SGST]"
            taxpnameigst = "[IGST]"
            taxpnamecess = "[CESS]"

            qrstr = "select pno1 from purchase left join purchasedetail on purchase.sno=purchasedetail.sno  where " & sAsReportname & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "


            If iForI = 1 Then
                ' The left join returns a purchase without detail lines as a row with a null pno1.
                ' The len(pno1)>0 filter applied to the union drops it.
                qrstr = "select pno1 from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where " & sAsReportname & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                If lcr = True Or lcrall = True Then
                    ' Debit lines join the product search whenever either debit flag is set,
                    ' matching the ledger query, and they use the debit table's own date.
                    sqlrstr2 = "select pno1 from debit left join debitdetail on debit.creditno=debitdetail.creditno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    qrstr = qrstr & " UNION " & sqlrstr2
                End If

            Else
                If iForI = 2 Then
                    ' Transfers in are filtered on the date column that asMrcode selected at the
                    ' start.
                    qrstr = "select pno1 from transferin left join transferindetail on transferin.sno=transferindetail.sno where " & asMrcode & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                    If lcr = True Or lcrall = True Then
                        sqlrstr2 = "select pno1 from debit left join debitdetail on debit.creditno=debitdetail.creditno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                        qrstr = qrstr & " UNION " & sqlrstr2
                    End If
                Else
                    If iForI = 3 Then
                        ' Purchases and transfers are combined with Union inside one string, and
                        ' debit lines may be appended as a third part.
                        qrstr = "select pno1 from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where " & sAsReportname & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# Union select pno1 from transferin left join transferindetail on transferin.sno=transferindetail.sno where " & asMrcode & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                        If lcr = True Or lcrall = True Then
                            sqlrstr2 = "select pno1 from debit left join debitdetail on debit.creditno=debitdetail.creditno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                            qrstr = qrstr & " UNION " & sqlrstr2
                        End If
                    End If
                End If
            End If

            sPnoList = ""
            sSql = ""
            ' Only non-empty product codes are kept. UNION has already dropped duplicates across
            ' purchases, transfers and debit notes.
            sSql = "Select distinct pno1 from (" & qrstr & ") where len(pno1)>0"
            pnodtpur = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(sSql, cn)
                da.Fill(pnodtpur)
            End Using

            sPnoList = "0"
            strline = ","
            ' Product codes are joined unquoted for a numeric IN list, such as 5,17,23.
            flAdd_asOtherName = String.Join(strline, pnodtpur.Rows.Cast(Of Object)().Select(Function(row) row.Item("pno1")).ToArray())
            sPnoList = flAdd_asOtherName.ToString()
            flAdd_asOtherName = ""
            pnodtpur.Dispose()


            ' Lists the distinct HSN codes of the products found, filtered by the category clause.
            ' A null HSN is turned into an empty string, so products without an HSN form one
            ' group.
            sSql = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & sPnoList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & nilallstr & " " & nilonly & " " & exmptall & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "

            ' The HSN query reads only products in the code list and only those in the allowed
            ' categories. An HSN therefore enters the IN list only if at least one scanned product
            ' carries it.
            Dim rsPnoSet22 As DataTable = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(sSql, cn)
                da.Fill(rsPnoSet22)
            End Using

            sPnoList = "0"
            ' The separator ',' closes one quoted value and opens the next; the outer quotes are
            ' added after the join.
            strline = "','"
            ' Each HSN is quoted and its apostrophes doubled to build a string IN list. Example:
            ' 3004 and 0401 give '3004','0401'.
            flAdd_asOtherName = String.Join(strline, rsPnoSet22.Rows.Cast(Of Object)().Select(Function(row) Replace(row.Item("ProdPack").ToString(), "'", "''")).ToArray())
            ' With no HSN rows the join is empty and sPnoList becomes '', a list holding only the
            ' empty string, so only the blank-HSN group can still match.
            sPnoList = "'" & flAdd_asOtherName.ToString() & "'"
            flAdd_asOtherName = ""
            rsPnoSet22.Dispose()


            Dim dtParty22 As DataTable = New DataTable

            ' Both counts stay 0 when the ledger query returns no rows.
            iCGst = 0
            iSGst = 0

            ' Returns one row per tax ledger (accounttype 20) in the found list, per taxplan rate
            ' and structure. The left joins keep a ledger with no taxplan or no structure row,
            ' giving a null percent or gsttype. Sorting by pcode then percent keeps the rows of
            ' one ledger adjacent for the loop.
            sSql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" & sTaxPer & ")) order by pcode,percent"
            dtParty22 = pmsFillTable(sSql, asCon)
            If dtParty22.Rows.Count > 0 Then
                ' These counts decide, inside the loop below, whether SGST accounts carry the
                ' taxable base. A CGST or SGST account with a zero rate is not counted.
                Dim dtCgstrow As DataRow() = dtParty22.Select("gsttype=2 and percent>0")
                ' The counts are of rows, so a ledger listed under two positive rates counts
                ' twice. The loop only asks whether iCGst is zero and whether iSGst is at least
                ' one.
                iCGst = dtCgstrow.Length
                Dim dtSgstrow As DataRow() = dtParty22.Select("gsttype=0 and percent>0")
                iSGst = dtSgstrow.Length

                asloop = 0


                ' Each row not skipped adds at most one term to one of the four tax expressions
                ' and at most one term to the taxable base.
                For asloop = 0 To dtParty22.Rows.Count - 1
                    ' MR_SameLedgerAsRowBefore receives the table and the current index. A row it
                    ' reports is passed over before any expression is touched.
                    If MR_SameLedgerAsRowBefore(dtParty22, asloop) Then Continue For

                    pnamesearch = dtParty22.Rows(asloop)("pname").ToString()
                    ' Builds the per-account column name as pcode_pname, with dots turned into @
                    ' and spaces removed. Example: pcode 105 and name "C.G.S.T 9 %" give
                    ' [105_C@G@S@T9%] for the tax and [105_ON_AMT_C@G@S@T9%] for its base. The
                    ' name must match the columns the detail queries read from the joined tables,
                    ' or the query fails.
                    pnamesearch = pnamesearch.Replace(".", "@").Replace(" ", "")

                    ' Val reads the leading number of the code, so 105 gives 105 and a non-numeric
                    ' code gives 0.
                    pcodepcgst = Val(dtParty22.Rows(asloop)("pcode").ToString())


                    ' Accounts are sorted by gsttype: 0 builds the SGST sum, 2 the CGST sum, 1 the
                    ' IGST sum and 4 the cess sum. The queries below use the same mapping.
                    If Not IsDBNull(dtParty22.Rows(asloop)("gsttype")) Then
                        ' The cell is an Object, so each = comparison is resolved at run time. The
                        ' null check above keeps DBNull out of these comparisons.
                        If dtParty22.Rows(asloop)("gsttype") = 0 Then
                            If sgstDesc = "" Then
                                ' Each term is wrapped as iif(SUM(x) is null,0,SUM(x)). In Jet SQL
                                ' null plus a number is null, so a single account with no amount
                                ' in a group would otherwise blank the whole tax total.
                                sgstDesc = "iif(SUM([" & pcodepcgst & "_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"
                            Else
                                ' Later SGST ledgers are chained with +, so two of them produce
                                ' iif(...)+iif(...) inside one alias.
                                sgstDesc = sgstDesc & "+iif(SUM([" & pcodepcgst & "_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"
                            End If
                        End If
                        If dtParty22.Rows(asloop)("gsttype") = 2 Then
                            If asDescName = "" Then
                                asDescName = "iif(SUM([" & pcodepcgst & "_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"
                            Else
                                asDescName = asDescName & "+iif(SUM([" & pcodepcgst & "_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"
                            End If
                        End If
                        If dtParty22.Rows(asloop)("gsttype") = 1 Then
                            If sTitle2 = "" Then
                                ' IGST ledgers (type 1) collect in sTitle2 the same way.
                                sTitle2 = "iif(SUM([" & pcodepcgst & "_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"
                            Else
                                sTitle2 = sTitle2 & "+iif(SUM([" & pcodepcgst & "_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"
                            End If
                        End If

                        If dtParty22.Rows(asloop)("gsttype") = 4 Then
                            If sTitle = "" Then
                                ' Cess ledgers (type 4) collect in sTitle. Their percent is not
                                ' counted in the Rate column built by the main queries.
                                sTitle = "iif(SUM([" & pcodepcgst & "_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"
                            Else
                                sTitle = sTitle & "+iif(SUM([" & pcodepcgst & "_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"
                            End If
                        End If
                    End If

                    ' The taxable-value column is always aliased [ON AMT(T)]. The outer queries
                    ' sum it under this name.
                    sMrCode = "[ON AMT(T)]"
                    ' sDescription also starts as Nothing, so the first visited ledger takes this
                    ' branch and every later one appends in the Else branch.
                    If (sDescription = "") Then

                        asStr = "iif(SUM([" & pcodepcgst & "_" & pnamesearch & "])is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"

                        If Not IsDBNull(dtParty22.Rows(asloop)("gsttype")) Then
                            ' A tax account's ON_AMT base is added to taxable value only for CGST
                            ' (type 2) or IGST (type 1) accounts, or for SGST (type 0) accounts when
                            ' no positive-rate CGST account exists but an SGST one does. CGST and
                            ' SGST are charged on the same base, so this adds the base of an
                            ' intra-state pair once. Example: CGST 9% and SGST 9% on a 1000 base
                            ' give 1000 taxable, not 2000.
                            If ((dtParty22.Rows(asloop)("gsttype") = 2) Or (dtParty22.Rows(asloop)("gsttype") = 1)) Or (dtParty22.Rows(asloop)("gsttype") = 0 And iCGst = 0 And iSGst >= 1) Then

                                sDescription = "iif(SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]))"

                            Else
                                ' A zero-rate SGST account still has its base counted, so
                                ' nil-rated or zero-rated lines keep their taxable value.
                                If Val(dtParty22.Rows(asloop)("gsttype").ToString()) = 0 And Val(dtParty22.Rows(asloop)("percent").ToString()) = 0 Then
                                    sDescription = "iif(SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]))"
                                End If
                            End If
                        Else

                            ' An account with no structure row (null gsttype) always has its base
                            ' added, since it cannot be matched with another account.
                            sDescription = "iif(SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]))"

                        End If
                    Else

                        ' From the second ledger on, the same rules append with +, so the taxable
                        ' base is the sum of each chosen ledger's ON_AMT column.
                        asStr = asStr & "+iif(SUM([" & pcodepcgst & "_" & pnamesearch & "])is null,0,SUM([" & pcodepcgst & "_" & pnamesearch & "]))"

                        If Not IsDBNull(dtParty22.Rows(asloop)("gsttype")) Then
                            ' Example: with SGST 9% as the only split ledger, iCGst is 0 and iSGst
                            ' is 1, so the SGST base is added. Adding a CGST 9% ledger makes iCGst
                            ' 1; the SGST base is then skipped and only the CGST one counts.
                            If (dtParty22.Rows(asloop)("gsttype") = 2 Or dtParty22.Rows(asloop)("gsttype") = 1) Or (dtParty22.Rows(asloop)("gsttype") = 0 And iCGst = 0 And iSGst >= 1) Then

                                sDescription = sDescription & "+iif(SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]))"
                            Else
                                If Val(dtParty22.Rows(asloop)("gsttype").ToString()) = 0 And Val(dtParty22.Rows(asloop)("percent").ToString()) = 0 Then
                                    sDescription = sDescription & "+iif(SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]))"
                                End If
                            End If
                        Else

                            ' A ledger whose structure row is missing is added here too, matching
                            ' the first-ledger branch.
                            sDescription = sDescription & "+iif(SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]) is null,0,SUM([" & pcodepcgst & "_ON_AMT_" & pnamesearch & "]))"

                        End If
                    End If
                Next

                ' Structure names replace the default [CGST]/[SGST]/[IGST]/[CESS] aliases for each
                ' gsttype. If several structures share a gsttype, the last row read sets the
                ' alias.
                sSql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                ' dtParty22 is reused here, because the ledger rows are no longer needed once the
                ' expressions are built.
                dtParty22 = pmsFillTable(sSql, asCon)
                If dtParty22.Rows.Count > 0 Then
                    asloop = 0
                    For asloop = 0 To dtParty22.Rows.Count - 1
                        If Not IsDBNull(dtParty22.Rows(asloop)("gsttype")) Then
                            If dtParty22.Rows(asloop)("gsttype") = 0 Then
                                taxpnamesgst = "[" & dtParty22.Rows(asloop)("StructureName").ToString() & "]"
                            End If
                            If dtParty22.Rows(asloop)("gsttype") = 2 Then
                                taxpnamecgst = "[" & dtParty22.Rows(asloop)("StructureName").ToString() & "]"
                            End If
                            If dtParty22.Rows(asloop)("gsttype") = 1 Then
                                taxpnameigst = "[" & dtParty22.Rows(asloop)("StructureName").ToString() & "]"
                            End If
                            If dtParty22.Rows(asloop)("gsttype") = 4 Then
                                taxpnamecess = "[" & dtParty22.Rows(asloop)("StructureName").ToString() & "]"
                            End If
                        End If
                    Next
                End If

                ' With no account of a kind, the column becomes a constant 0 and its sum string
                ' becomes the literal 0. The Total Value expression then stays valid SQL.
                If asDescName = "" Then
                    asDescName = "0 AS " & taxpnamecgst

                    sCgstSum = 0
                Else
                    ' Parentheses keep the chained terms as one expression under the alias, for
                    ' example (iif(...)+iif(...)) AS [CGST].
                    asDescName = "(" & asDescName & ") AS " & taxpnamecgst

                    ' The outer queries sum the alias again, turning line-level tax into one
                    ' figure per HSN and rate.
                    sCgstSum = "SUM(" & taxpnamecgst & ")"
                End If

                If sgstDesc = "" Then
                    sgstDesc = "0 AS " & taxpnamesgst

                    sSgstSum = 0
                Else
                    sgstDesc = "(" & sgstDesc & ") AS " & taxpnamesgst

                    sSgstSum = "SUM(" & taxpnamesgst & ")"
                End If

                If sTitle2 = "" Then
                    sTitle2 = "0 AS " & taxpnameigst

                    nhstr = 0
                Else
                    sTitle2 = "(" & sTitle2 & ") AS " & taxpnameigst

                    nhstr = "SUM(" & taxpnameigst & ")"
                End If

                If sTitle = "" Then
                    sTitle = "0 AS " & taxpnamecess

                    sCessSum = 0
                Else
                    sTitle = "(" & sTitle & ") AS " & taxpnamecess

                    sCessSum = "SUM(" & taxpnamecess & ")"
                End If

                ' The combined base expression and its alias are built once, after all accounts
                ' have been visited.
                sDescription = "(" & sDescription & ") AS " & sMrCode

                ' sMrcode2 becomes SUM([ON AMT(T)]). This is the taxable value that every outer
                ' select reports and adds to the tax sums for Total Value.
                sMrcode2 = "SUM(" & sMrCode & ")"
            End If


            ' Each purchase line comes from Pur_TaxAc paired with its detail row by invoice,
            ' product, batch and position. A null position is read as 0 on both sides, so lines
            ' without one still pair. The filters keep only HSNs in the list, the date range, the
            ' allowed categories, and lines with a billed quantity above zero. Total Value adds
            ' taxable value to the four tax sums: a 1000 base with CGST 90 and SGST 90 gives 1180.
            sMainSql1 = ""
            ' Inner query: one row per purchase line with its per-account tax columns. Outer
            ' query: rolls those rows up by HSN and rate. A blank HSN shows as BLANK, and its
            ' description is the first product name in the group.
            sMainSql1 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC], sum(quantity) as [Total Quantity]," & sMrcode2 & " + " & nhstr & " + " & sCgstSum & " + " & sSgstSum & " + " & sCessSum & " AS [Total Value] , " & sMrcode2 & " as [Taxable Value], " & nhstr & " as [Integrated Tax Amount], " & sCgstSum & " as [Central Tax Amount], " & sSgstSum & " as [State/UT Tax Amount], " & sCessSum & " as [Cess Amount],mrsql4.taxwprcnt as [Rate]  from(  " &
                "Select distinct 'S' as doctype,purchase.sno,purchase.sdate,purchase.invno,'' as seriesname,purchase.AutoInc as csno , " &
                "purchase.invdate, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  " &
                "StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  " &
                "product.pname as ProductName,unit.unitname,  " &
                "IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc,  " &
                "purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, " &
                "purchasedetail.batchno, purchasedetail.qtybilled as quantity ,   " &
                "purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , purchasedetail.discountamount as discountrs, '0.00' as DisForNet, " & sDescription & "," & asDescName & "," & sgstDesc & "," & sTitle2 & "," & sTitle & " " &
                "from (((((( purchase left join Pur_TaxAc On purchase.sno=Pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  " &
                "left JOIN purchaseDETAIL On " &
                "(Pur_TAXaC.INVNO=purchaseDETAIL.sNO And Pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And Pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(Pur_taxac.prodpos Is null,0,Pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   " &
                "left join product On purchasedetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno " &
                "where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & sPnoList & ") " &
                "and " & sAsReportname & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & nilallstr & " " & nilonly & " " & exmptall & "  or product.gstProdCategory is null ) " &
                "AND purchasedetail.qtybilled > 0  " &
                "group by purchase.sno,purchase.sdate,purchase.invno,purchase.AutoInc , " &
                "purchase.invdate, purchase.pcode , party.pname , party.bstno, party.STATECODE,  " &
                "StateMaster.StateName, purchase.gross,product.pno1,  " &
                "Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, " &
                "purchasedetail.batchno, purchasedetail.qtybilled ,  " &
                "purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax , purchasedetail.discountamount " &
                ") As mrsql3 " &
                "left join (Select taxname, sum(txpercnt) As taxwprcnt  " &
                "from (  " &
                "Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " &
                ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan " &
                "inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo " &
                "where applicablefor=2 " &
                "order by orderby)  " &
                "group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  " &
                "group by HSNCODE,hsndesc,mrsql4.taxwprcnt " &
                "ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

            ' In all four queries, mrsql4 gives each tax name one rate. The rate is the sum of the
            ' percents of its taxplan rows with applicablefor 2 whose ledger structure is of type
            ' 0, 1 or 2; cess ledgers and ledgers with no structure add 0. Example: a plan with
            ' CGST 9, SGST 9 and cess 1 gives Rate 18. A line whose tax name matches no plan gets
            ' a null Rate and forms its own group.
            sMainSql2 = ""
            ' Same as the purchase query, but its columns carry the 2 suffix and UQC_1, matching
            ' the debit-note queries for UNION ALL. It has no ORDER BY because it runs inside a
            ' union.
            sMainSql2 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC_1], sum(quantity) as [Total Quantity2],(" & sMrcode2 & " + " & nhstr & " + " & sCgstSum & " + " & sSgstSum & " + " & sCessSum & ") AS [Total Value2] , " & sMrcode2 & " as [Taxable Value2], " & nhstr & " as [Integrated Tax Amount2], " & sCgstSum & " as [Central Tax Amount2], " & sSgstSum & " as [State/UT Tax Amount2], " & sCessSum & " as [Cess Amount2],mrsql4.taxwprcnt as [Rate]  from(  " &
                "Select distinct 'S' as doctype,purchase.sno,purchase.sdate,purchase.invno,'' as seriesname,purchase.AutoInc as csno , " &
                "purchase.invdate, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  " &
                "StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  " &
                "product.pname as ProductName,unit.unitname,  " &
                "IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc,  " &
                "purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, " &
                "purchasedetail.batchno, purchasedetail.qtybilled as quantity ,   " &
                "purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , purchasedetail.discountamount as discountrs, '0.00' as DisForNet, " & sDescription & "," & asDescName & "," & sgstDesc & "," & sTitle2 & "," & sTitle & " " &
                "from (((((( purchase left join Pur_TaxAc On purchase.sno=Pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  " &
                "left JOIN purchaseDETAIL On " &
                "(Pur_TAXaC.INVNO=purchaseDETAIL.sNO And Pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And Pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(Pur_taxac.prodpos Is null,0,Pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   " &
                "left join product On purchasedetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno " &
                "where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & sPnoList & ") " &
                "and " & sAsReportname & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & nilallstr & " " & nilonly & " " & exmptall & "  or product.gstProdCategory is null ) " &
                "AND purchasedetail.qtybilled > 0  " &
                "group by purchase.sno,purchase.sdate,purchase.invno,purchase.AutoInc , " &
                "purchase.invdate, purchase.pcode , party.pname , party.bstno, party.STATECODE,  " &
                "StateMaster.StateName, purchase.gross,product.pno1,  " &
                "Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, " &
                "purchasedetail.batchno, purchasedetail.qtybilled ,  " &
                "purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax , purchasedetail.discountamount " &
                ") As mrsql3 " &
                "left join (Select taxname, sum(txpercnt) As taxwprcnt  " &
                "from (  " &
                "Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " &
                ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan " &
                "inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo " &
                "where applicablefor=2 " &
                "order by orderby)  " &
                "group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  " &
                "group by HSNCODE,hsndesc,mrsql4.taxwprcnt"

            ' Debit notes from registered parties (non-empty bstno) are negated: quantity, totals
            ' and each tax column are multiplied by -1, so the union sums subtract them. Example:
            ' purchase 1000 and debit 200 on one HSN and rate net to 800.
            sMainSql3 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC_1], sum(quantity)*(-1) as [Total Quantity2],(" & sMrcode2 & " + " & nhstr & " + " & sCgstSum & " + " & sSgstSum & " + " & sCessSum & ")*(-1) AS [Total Value2] , " & sMrcode2 & "*(-1) as [Taxable Value2], " & nhstr & "*(-1) as [Integrated Tax Amount2], " & sCgstSum & "*(-1) as [Central Tax Amount2], " & sSgstSum & "*(-1) as [State/UT Tax Amount2], " & sCessSum & "*(-1) as [Cess Amount2],mrsql4.taxwprcnt as [Rate]  from(  " &
                "Select distinct 'S' as doctype,'' as sno,'' as sdate, Debit.creditno as invno,'' as seriesname,Debit.csno ,Debit.creditdate as invdate, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  " &
                "StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  " &
                "product.pname as ProductName,unit.unitname,  " &
                "IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  " &
                "DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, " &
                "Debitdetail.batchno,  '' as StateType, Debitdetail.quantity ,   " &
                "Debitdetail.quantityfree as freequantity , '0.00' as repqty, Debitdetail.taxamount as tax , Debitdetail.discount as discountrs, '0.00' as DisForNet, " & sDescription & "," & asDescName & "," & sgstDesc & "," & sTitle2 & "," & sTitle & " " &
                "from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  " &
                "left JOIN DebitDETAIL On " &
                "(Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   " &
                "left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno " &
                "where party.bstno<>'' AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & sPnoList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & nilallstr & " " & nilonly & " " & exmptall & "  or product.gstProdCategory is null ) AND Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and Debitdetail.quantity>0  " &
                "group by Debit.creditno,Debit.csno ,Debit.creditdate, Debit.pcode , party.pname , party.bstno, party.STATECODE,  " &
                "StateMaster.StateName, Debit.gross,product.pno1,  " &
                "Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, " &
                "Debitdetail.batchno, Debitdetail.quantity ,  " &
                "Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount " &
                ") As mrsql3 " &
                "left join (Select taxname, sum(txpercnt) As taxwprcnt  " &
                "from (  " &
                "Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " &
                ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan " &
                "inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo " &
                "where applicablefor=2 " &
                "order by orderby)  " &
                "group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by HSNCODE,mrsql4.taxwprcnt"



            ' Debit notes from unregistered parties (bstno null or empty) are negated the same
            ' way. Together with the query above, every debit note falls into exactly one of the
            ' two.
            sMainSql4 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC_1], sum(quantity)*(-1) as [Total Quantity2],(" & sMrcode2 & " + " & nhstr & " + " & sCgstSum & " + " & sSgstSum & " + " & sCessSum & ")*(-1) AS [Total Value2] , " & sMrcode2 & "*(-1) as [Taxable Value2], " & nhstr & "*(-1) as [Integrated Tax Amount2], " & sCgstSum & "*(-1) as [Central Tax Amount2], " & sSgstSum & "*(-1) as [State/UT Tax Amount2], " & sCessSum & "*(-1) as [Cess Amount2],mrsql4.taxwprcnt as [Rate]  from(  " &
                "Select distinct 'S' as doctype,'' as sno,'' as sdate, Debit.creditno as invno,'' as seriesname,Debit.csno ,Debit.creditdate as invdate, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  " &
                "StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  " &
                "product.pname as ProductName,unit.unitname,  " &
                "IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  " &
                "DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, " &
                "Debitdetail.batchno,  '' as StateType, Debitdetail.quantity ,   " &
                "Debitdetail.quantityfree as freequantity , '0.00' as repqty, Debitdetail.taxamount as tax , Debitdetail.discount as discountrs, '0.00' as DisForNet, " & sDescription & "," & asDescName & "," & sgstDesc & "," & sTitle2 & "," & sTitle & " " &
                "from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  " &
                "left JOIN DebitDETAIL On " &
                "(Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   " &
                "left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno " &
                "where (party.bstno IS NULL OR  party.bstno = '') AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & sPnoList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & nilallstr & " " & nilonly & " " & exmptall & "  or product.gstProdCategory is null ) AND Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND Debitdetail.quantity>0  " &
                "group by Debit.creditno,Debit.csno ,Debit.creditdate, Debit.pcode , party.pname , party.bstno, party.STATECODE,  " &
                "StateMaster.StateName, Debit.gross,product.pno1,  " &
                "Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, " &
                "Debitdetail.batchno, Debitdetail.quantity ,  " &
                "Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount " &
                ") As mrsql3 " &
                "left join (Select taxname, sum(txpercnt) As taxwprcnt  " &
                "from (  " &
                "Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  " &
                ",party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan " &
                "inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo " &
                "where applicablefor=2 " &
                "order by orderby)  " &
                "group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by HSNCODE,mrsql4.taxwprcnt"


            ' The debit queries pair Debit_TaxAc with DebitDetail on credit number, product, batch
            ' and position, as the purchase query does. They filter on creditdate and a quantity
            ' above zero, and they give a non-blank HSN an empty description. Their purchase join
            ' matches the returned invoice by concatenating number and date as text on both sides.
            ' bstno<>'' is not true for a null bstno, which is why the unregistered query tests IS
            ' NULL explicitly.
            If lcr = True And lcrall = True Then
                ' Both flags merge purchases with debit notes from registered and from
                ' unregistered parties. Debit rows are negated, so the sums give net inward
                ' supplies per HSN, description and rate.
                sMainSql1 = "Select HSNNO,[Description],[UQC], [Total Quantity] , [Taxable Value],[Is supply applicable for concessional rate of tax*],[Rate], [Integrated Tax Amount], [Central Tax Amount], [State/UT Tax Amount], [Cess Amount]  from (Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity] , sum([Taxable Value2]) as [Taxable Value],0 as [Is supply applicable for concessional rate of tax*],[Rate], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount]  from( " & sMainSql2 & " union all " & sMainSql3 & " union all " & sMainSql4 & ") group by HSNNO,[Description],[Rate] order by HSNNO) where val([Total Quantity])>=0 and val([Taxable Value])>=0"
            Else
                ' In every netted branch, the outer WHERE keeps a group only when its net quantity
                ' and net taxable value are both zero or more. Purchases of 100 units and debits
                ' of 150 net to -50, and the row is dropped. FIRST([UQC_1]) takes the unit from
                ' the first row of each group.
                If lcrall = True Then
                    ' lcrall alone nets out only debit notes from parties with no GST number.
                    sMainSql1 = "Select HSNNO,[Description],[UQC], [Total Quantity] ,[Taxable Value],[Is supply applicable for concessional rate of tax*],[Rate], [Integrated Tax Amount], [Central Tax Amount], [State/UT Tax Amount], [Cess Amount]  from (Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity] , sum([Taxable Value2]) as [Taxable Value],0 as [Is supply applicable for concessional rate of tax*],[Rate], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount]  from( " & sMainSql2 & " union all " & sMainSql4 & ") group by HSNNO,[Description],[Rate] order by HSNNO) where val([Total Quantity])>=0 and val([Taxable Value])>=0"
                Else
                    ' Every branch emits the constant 0 column [Is supply applicable for
                    ' concessional rate of tax*] in the same place, so the output columns keep one
                    ' layout whichever flags are set.
                    If lcr = True Then
                        ' lcr alone nets out only debit notes from parties with a GST number.
                        sMainSql1 = "Select HSNNO,[Description],[UQC], [Total Quantity] , [Taxable Value],[Is supply applicable for concessional rate of tax*],[Rate], [Integrated Tax Amount], [Central Tax Amount], [State/UT Tax Amount], [Cess Amount]  from (Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity] , sum([Taxable Value2]) as [Taxable Value],0 as [Is supply applicable for concessional rate of tax*],[Rate], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount]  from( " & sMainSql2 & " union all " & sMainSql3 & ") group by HSNNO,[Description],[Rate] order by HSNNO) where val([Total Quantity])>=0 and val([Taxable Value])>=0"
                    Else
                        ' With neither flag the purchase-only query built first is used without
                        ' netting, its columns in the order of the netted ones.
                        sMainSql1 = "Select HSNNO,[Description],[UQC], [Total Quantity] , [Taxable Value],0 as [Is supply applicable for concessional rate of tax*],[Rate], [Integrated Tax Amount], [Central Tax Amount], [State/UT Tax Amount], [Cess Amount]  from ( " & sMainSql1 & ") "
                    End If
                End If
            End If
            ' dtMain is ByRef, so the caller receives the new table filled from the final query.
            dtMain.Clear()
            ' The caller's original table is emptied of rows and columns before the reference is
            ' replaced, so any other variable still pointing at it sees an empty table.
            dtMain.Columns.Clear()
            dtMain.Dispose()
            dtMain = New DataTable
            ' If pmsFillTable raises an error, On Error Resume Next skips this assignment and
            ' dtMain stays the empty table created just above.
            dtMain = pmsFillTable(sMainSql1, asCon)

            ' DBNull in String columns becomes an empty string and in Double columns becomes 0.
            ' Columns of other types keep their nulls.
            For Each Row As DataRow In dtMain.Rows
                For Each Column As DataColumn In dtMain.Columns
                    If Column.DataType Is GetType(String) AndAlso IsDBNull(Row(Column)) Then
                        Row(Column) = String.Empty
                    ElseIf Column.DataType Is GetType(Double) AndAlso IsDBNull(Row(Column)) Then
                        Row(Column) = 0
                    End If
                Next
            Next

        End If

    End Sub
#End Region

End Module
