' Builds the HSN-wise summary of a GST return from sale, credit-note or chalan records, using
' Jet/Access SQL sent through OleDb. The routine first reads which tax ledgers and products the
' period used. It turns each ledger into a summed column expression and splices those expressions,
' plus the category and party filters, into large query strings. Sale rows and negated credit-note
' rows are combined with UNION ALL and regrouped by HSN code and rate. The result is added to the
' shared DataSet gsthsn as "HSN DETAIL" and, when asked, copied into dtMain with a totals row;
' with the module flag HSNVLD set, the routine instead fills vldhsnData and returns early.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Fills one HSN summary table for the period held in P_Dt1 and P_Dt2. The Ex*, Nil* and
    ''' NonGst* flags widen the set of product gstProdCategory values let in, and NonOpt cancels
    ''' them. lcr adds credit notes to parties whose bstno is not blank, and lcrall adds credit
    ''' notes to parties whose bstno is blank. hsnFromB2B keeps only sale rows whose party bstno is
    ''' not blank, and pflag copies the result into dtMain. prjnm "PMS" selects the sale and credit
    ''' path; any other value reports from Chalan records. asCon is passed to
    ''' mdlCommon.pmsFillTable, and its connection string also opens the connections used for the
    ''' list queries.
    ''' </summary>
    Private Sub MR_HSNGSTREPORT_B2B_B2C(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDbConnection, _
                               Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, _
                               Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, _
                               Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, _
                               Optional ByVal NonGstAll As Boolean = False, _
                               Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, _
                               Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, _
                               Optional ByVal pflag As Boolean = False, Optional prjnm As String = "PMS", Optional hsnFromB2B As Boolean = False)
        Dim dtHsnData As New DataTable
        Dim dtxndata As New DataTable
        Dim dthsnsalesaleret As New DataTable
        Dim dthsnOther As New DataTable
        Dim dtPrtvdt As New DataTable
        Dim dthsn_Cr_Dr As New DataTable
        Dim rowNew As DataRow
        Dim dthsn_Cr_BC As New DataTable
        Dim dthsn As New DataTable
        Dim dthsn_DR_BC As New DataTable
        Dim dtXData As New DataTable
        Dim dtXDetRes As New DataTable
        Dim dt_tmp As New DataTable
        ' acccd stays 0 in this routine and is passed to MR_GSTR1CreditHsnRateDetailSql in
        ' validation mode.
        Dim acccd As Double
        Dim cntRow As Integer, hsnCount As Integer
        Dim fullStr As String, joinedStr As String, validateHSNStr As String
        Dim dtlbstnval As Double = 0.0
        Dim dttotaxamt As Double = 0.0
        Dim dttocgstamt As Double = 0.0
        Dim dttosgstamt As Double = 0.0
        Dim dttoigstamt As Double = 0.0
        Dim dttocessamt As Double = 0.0
        Dim str1 As String, str2 As String, str3 As String, str4 As String, str5 As String, str6 As String
        Dim rsCgstT As String, rsSgstT As String, rsIgstT As String, rsCessT As String
        Dim dtmisc As New DataTable
        Dim dt_taxStru As New DataTable
        Dim dt_party As New DataTable
        Dim dt_com As New DataTable
        Dim dvall As Integer
        Dim itccrdr As Integer
        Dim ixcr As Integer
        Dim selectTab As Integer
        Dim sqlExcludeAll As String, sqlExcludeHsn As String, sqlNonGstAll As String, sqlNonGstHsn As String
        Dim sqlNilAll As String, sqlNilHsn As String, CessExempDated As String, CessExempDatednqty As String
        ' Stays empty unless hsnFromB2B is set. It is spliced in right after the tax-rate join of
        ' the two sale report queries, so while it is empty those queries get no extra party
        ' filter.
        Dim pakFltr As String = String.Empty

        validateHSNStr = ""
        dtmisc = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        acccd = 0
        dt_taxStru = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        dt_party = mdlCommon.pmsFillTable("select * from Party", asCon)
        ' Only row 0 of Company is read later. Its STATECODE separates same-state parties from
        ' other-state parties in the credit-note and chalan queries, so the Company table must
        ' hold at least one row, or indexing Rows(0) throws while the query text is built.
        dt_com = mdlCommon.pmsFillTable("select * from Company", asCon)

        Dim prtyname As String = ""
        ' The period used by every query below comes from the module values P_Dt1 and P_Dt2, which
        ' replace whatever dates the caller passed. Each query filters on these two dates
        ' inclusively through BETWEEN.
        FromDate = P_Dt1
        ToDate = P_Dt2

        Dim dtsaleB2B As New DataTable
        Dim dtCrNoteB2B As New DataTable
        Dim dtsaleB2C As New DataTable
        Dim dtCrNoteB2C As New DataTable

        ixcr = 0
        itccrdr = 0

        sqlExcludeAll = ""
        sqlExcludeHsn = ""
        sqlNonGstAll = ""
        sqlNonGstHsn = ""
        sqlNilAll = ""
        sqlNilHsn = ""
        CessExempDated = ""
        CessExempDatednqty = ""

        ' Each set flag overwrites sqlExcludeAll rather than adding to it, so when several are set
        ' the last one in this order decides. For example, ExNilAll together with NonGstHsn leaves
        ' only " or product.gstProdCategory=4 ". The text is OR-ed into "(gstProdCategory=1 or
        ' gstProdCategory=0 ... or gstProdCategory is null)", so it lets extra categories in
        ' rather than keeping any out. The *All and *Hsn variant of each flag produce the same
        ' text.
        If ExNilAll = True Then
            sqlExcludeAll = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn = True Then
            sqlExcludeAll = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExAll = True Then
            sqlExcludeAll = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            sqlExcludeAll = " or product.gstProdCategory=3 "
        End If
        If NilAll = True Then
            sqlExcludeAll = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            sqlExcludeAll = " or product.gstProdCategory=2 "
        End If
        If NonGstAll = True Then
            sqlExcludeAll = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            sqlExcludeAll = " or product.gstProdCategory=4 "
        End If
        If hsnFromB2B = True Then
            pakFltr = " where bstno <> '' "
        End If

        ' NonOpt overrides every flag above by blanking all the category strings, so only
        ' categories 0, 1 and null pass the product filters.
        If NonOpt = True Then
            sqlExcludeAll = "" : sqlExcludeHsn = "" : sqlNonGstAll = "" : sqlNonGstHsn = "" : sqlNilAll = "" : sqlNilHsn = "" : CessExempDated = "" : CessExempDatednqty = ""
        End If
        ' selectTab is fixed at 1, so only the first branch of each selectTab block below runs:
        ' sale lines, plus credit lines when lcr or lcrall is set.
        selectTab = 1
        selectTab = 1

        ' The "PMS" path reads the sale and credit tables; the Else path near the end builds the
        ' summary from Chalan records instead.
        If prjnm = "PMS" Then

            Dim qsale As String = ""
            Dim qCrNote As String = ""
            Dim dtacc_cd As New DataTable

            If selectTab = 1 Then
                ' Collects the distinct tax ledger accounts (taxplan.account) named by the tax
                ' plan of any sale line in the period, matching a line to its plan through
                ' saledetail.taxper = taxplan.taxname. The format string escapes the slash, so the
                ' # date literal is always written month, day, four-digit year with a literal "/",
                ' whatever the machine's date separator is.
                qsale = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) " &
                    "inner join taxplan on saledetail.taxper=taxplan.taxname " &
                    "where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                ' Credit lines match their plan through creditdetail.taxtype instead of taxper.
                ' UNION, unlike UNION ALL, removes duplicates, so an account used on both sales
                ' and credits appears once in the list.
                If lcr = True Or lcrall = True Then
                    qCrNote = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) " &
                                        "inner join taxplan on creditdetail.taxtype=taxplan.taxname " &
                                        "where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                    qsale = qsale & " UNION " & qCrNote
                End If
            ElseIf selectTab = 2 Then
                qsale = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) " &
                                    "inner join taxplan on transferoutdetail.taxper=taxplan.taxname " &
                                    "where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                If lcr = True Or lcrall = True Then
                    qCrNote = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) " &
                                        "inner join taxplan on creditdetail.taxtype=taxplan.taxname " &
                                        "where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                    qsale = qsale & " UNION " & qCrNote
                End If
            ElseIf selectTab = 3 Then

                fullStr = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) " &
                    "inner join taxplan on saledetail.taxper=taxplan.taxname " &
                    "where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                str1 = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) " &
                                    "inner join taxplan on transferoutdetail.taxper=taxplan.taxname " &
                                    "where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                qsale = fullStr & " UNION " & str1

                If lcr = True Or lcrall = True Then
                    qCrNote = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) " &
                                        "inner join taxplan on creditdetail.taxtype=taxplan.taxname " &
                                        "where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                    qsale = qsale & " UNION " & qCrNote
                End If
            End If

            Dim dvalacc_cd As String = ""
            dtacc_cd = New DataTable
            ' Each list query runs on a new OleDbConnection built from asCon's connection string,
            ' and Using disposes it. The adapter opens and closes that connection itself during
            ' Fill.
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adp As OleDbDataAdapter = New OleDbDataAdapter(qsale, cn)
                adp.Fill(dtacc_cd)
            End Using

            dvalacc_cd = "0"
            ' Turns the account column into a comma-separated number list for "party.pcode in
            ' (...)". For example, accounts 105, 106 and 110 give "105,106,110". The values are
            ' joined without quotes, so this works only while the accounts are numeric.
            joinedStr = String.Join(",", dtacc_cd.Rows.Cast(Of Object)().[Select](Function(row) row.Item("acc_cd")).ToArray)
            dvalacc_cd = joinedStr.ToString
            joinedStr = ""
            dtacc_cd.Dispose()

            ' If no tax ledger is named on any sale or credit line in the period, the routine
            ' returns at once. It then adds nothing to gsthsn and leaves dtMain unchanged.
            If dvalacc_cd = "" Then Exit Sub

            Dim jrecno As Integer = 1

            Dim dtacc_cd1 As New DataTable, dtacc_cd2 As New DataTable, dtacc_cd3 As New DataTable
            Dim dtacc_cd4 As New DataTable, dtacc_cd5 As New DataTable, dtacc_cd6 As New DataTable
            Dim dtacc_cdp As New DataTable

            Dim qsts As String = ""
            Dim qsts1 As String = ""
            Dim qPrd1 As String = ""
            Dim qPrd2 As String = ""

            ' Default aliases for the four tax-amount columns. Below, the StructureName of
            ' taxplanstructure rows of gsttype 2, 0, 1 and 4 replaces them, when such rows exist.
            Dim tcgtxt As String = "[CGST]"
            Dim tsgtxt As String = "[SGST]"
            Dim tigtxt As String = "[IGST]"
            Dim tcstxt As String = "[CESS]"

            qsts = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno " &
                                    " where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If selectTab = 1 Then
                ' Product numbers (pno1) on sale lines in the period, plus credit lines when
                ' either credit flag is set. The left join also returns a header that has no
                ' detail line, with a null pno1, which the len(pno1)>0 test on the next step
                ' drops.
                qsts = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno" &
                                    " where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr = True Or lcrall = True Then
                    qsts1 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno" &
                                        " where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    qsts = qsts & " UNION " & qsts1
                End If
            ElseIf selectTab = 2 Then
                qsts = "select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno" &
                                    " where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr = True Or lcrall = True Then
                    qsts1 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno" &
                                        " where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                    qsts = qsts & " UNION " & qsts1
                End If
            ElseIf selectTab = 3 Then
                qsts = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno" &
                                    " where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
                                    "Union select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno" &
                                    " where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                If lcr = True Or lcrall = True Then
                    qsts1 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno" &
                                        " where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                    qsts = qsts & " UNION " & qsts1
                End If

            End If

            Dim lstaccd As String = ""
            Dim prdAccd As String = ""

            ' Wraps the union as a derived table, so that DISTINCT and the non-empty test apply to
            ' the sale and credit rows together.
            prdAccd = "Select distinct pno1 from (" & qsts & ") where len(pno1)>0"

            dtacc_cd1 = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adp As OleDbDataAdapter = New OleDbDataAdapter(prdAccd, cn)
                adp.Fill(dtacc_cd1)
            End Using

            lstaccd = "0"
            ' Product numbers are joined unquoted, e.g. "12,57,903", for the "product.pno1 in
            ' (...)" filter.
            joinedStr = String.Join(",", dtacc_cd1.Rows.Cast(Of Object)().[Select](Function(row) row.Item("pno1")).ToArray)
            lstaccd = joinedStr.ToString
            joinedStr = ""
            dtacc_cd1.Dispose()

            ' Lists the distinct HSN codes (product.ProdPack, with null turned into an empty
            ' string) of the products found above. Only products whose gstProdCategory is 0, 1,
            ' null or a category let in by sqlExcludeAll count. Every report query below limits
            ' its rows to the codes in this list and repeats the same category test.
            fullStr = "select distinct prodpack from (" &
                        "SELECT  iif(isnull(product.ProdPack) or product.ProdPack =''," &
                        "'',product.ProdPack ) as ProdPack " &
                        " FROM product where product.pno1 in (" & lstaccd & ")" &
                        " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & sqlExcludeAll & " " & sqlExcludeHsn & " " & sqlNonGstAll & "  or product.gstProdCategory is null )" &
                        " order by ProdPack " &
                        " ) order by prodpack "

            dtacc_cd1 = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adp As OleDbDataAdapter = New OleDbDataAdapter(fullStr, cn)
                adp.Fill(dtacc_cd1)
            End Using

            lstaccd = "0"
            ' Builds a quoted SQL string list with embedded quotes doubled, so codes 3004 and O'X
            ' become 3004','O''X. The next line adds the outer quotes, giving '3004','O''X'.
            joinedStr = String.Join("','", dtacc_cd1.Rows.Cast(Of Object)().[Select](Function(row) row.Item("ProdPack").ToString.Replace("'", "''")).ToArray)
            lstaccd = "'" & joinedStr.ToString & "'"
            joinedStr = ""
            dtacc_cd1.Dispose()

            Dim cStrcount As Long = 0
            Dim cSgstCount As Long = 0
            Dim col() As DataRow
            Dim structName As String
            Dim P_Account As Long
            Dim rstr As String, rstc As String, rsti As String, rstu As String
            Dim structNamUp As String, TaxableValueSql As String, upAmt As String, structNam2 As String

            ' Reads every tax ledger in the account list as a party row with accounttype=20. Each
            ' row is joined to the tax plans that post to it, for percent, and to its
            ' taxplanstructure row, for gsttype. The rows are ordered by pcode and then percent,
            ' so the rows of one ledger sit next to each other for the loop below.
            fullStr = "select pname,pcode,percent,gsttype from(" &
                         "select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on " &
                         "party.pcode=taxplan.account) LEFT JOIN taxplanstructure " &
                         "ON party.pcode = taxplanstructure.AccountNo" &
                         " where accounttype=20 and party.pcode in (" & dvalacc_cd & ")) order by pcode,percent"
            dthsn_Cr_Dr = mdlCommon.pmsFillTable(fullStr, asCon)

            If dthsn_Cr_Dr.Rows.Count > 0 Then
                ' cStrcount counts gsttype 2 rows with a positive percent, and cSgstCount counts
                ' gsttype 0 rows with a positive percent. Both only steer which ledgers contribute
                ' their base amount to the taxable value below.
                col = dthsn_Cr_Dr.Select("gsttype=2 and percent>0")
                cStrcount = col.Length

                col = dthsn_Cr_Dr.Select("gsttype=0 and percent>0")
                cSgstCount = col.Length

                ' Walks the ledger rows once, appending to four tax-sum expressions and to the
                ' taxable-base expression. Rows for which MR_SameLedgerAsRowBefore returns True
                ' add nothing. Each term has the form iif(SUM([col]) is null,0,SUM([col])), so a
                ' ledger with no amount on a line counts as 0 instead of making the whole Jet sum
                ' null.
                For dvall = 0 To dthsn_Cr_Dr.Rows.Count - 1
                    If MR_SameLedgerAsRowBefore(dthsn_Cr_Dr, dvall) Then Continue For
                    structName = dthsn_Cr_Dr.Rows(dvall)("pname").ToString
                    ' The ledger name becomes part of a column name: dots turn into "@", spaces
                    ' are removed, and the pcode goes in front. For example, pcode 105 named "Out
                    ' Tax 2.5" gives [105_OutTax2@5]. The joined sale or credit tax tables must
                    ' carry a column of that name, and also [105_ON_AMT_OutTax2@5] for the base
                    ' amount, or the report query fails.
                    structName = structName.Replace(".", "@").Replace(" ", "")
                    P_Account = Val(dthsn_Cr_Dr.Rows(dvall)("pcode").ToString)
                    If Not IsDBNull(dthsn_Cr_Dr.Rows(dvall)("gsttype")) Then
                        ' gsttype picks the target expression: 0 goes to rstc, 2 to rstr, 1 to
                        ' rsti and 4 to rstu. Any other value, or a null gsttype, adds no tax
                        ' term. The strings start as Nothing, which VB compares equal to "", so
                        ' the first term is assigned and later terms are prefixed with "+".
                        If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 0 Then
                            If rstc = "" Then
                                rstc = "iif(SUM([" & P_Account & "_" & structName & "]) is null,0,SUM([" & P_Account & "_" & structName & "]))"
                            Else
                                rstc += "+iif(SUM([" & P_Account & "_" & structName & "]) is null,0,SUM([" & P_Account & "_" & structName & "]))"
                            End If
                        End If

                        If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 2 Then
                            If rstr = "" Then
                                rstr = "iif(SUM([" & P_Account & "_" & structName & "]) is null,0,SUM([" & P_Account & "_" & structName & "]))"
                            Else
                                rstr += "+iif(SUM([" & P_Account & "_" & structName & "]) is null,0,SUM([" & P_Account & "_" & structName & "]))"
                            End If
                        End If
                        If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 1 Then
                            If rsti = "" Then
                                rsti = "iif(SUM([" & P_Account & "_" & structName & "]) is null,0,SUM([" & P_Account & "_" & structName & "]))"
                            Else
                                rsti += "+iif(SUM([" & P_Account & "_" & structName & "]) is null,0,SUM([" & P_Account & "_" & structName & "]))"
                            End If
                        End If
                        If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 4 Then
                            If rstu = "" Then
                                rstu = "iif(SUM([" & P_Account & "_" & structName & "]) is null,0,SUM([" & P_Account & "_" & structName & "]))"
                            Else
                                rstu += "+iif(SUM([" & P_Account & "_" & structName & "]) is null,0,SUM([" & P_Account & "_" & structName & "]))"
                            End If
                        End If
                    End If
                    structNam2 = "[ON AMT(T)]"
                    ' structNamUp sums the base-amount (_ON_AMT_) columns that make up [ON
                    ' AMT(T)], the taxable value. A ledger adds its base when its gsttype is 2 or
                    ' 1, or null. A gsttype 0 ledger adds its base only when its percent is 0, or
                    ' when there is no positive gsttype 2 ledger but at least one positive gsttype
                    ' 0 ledger. Example: a type 2 ledger at 9% and a type 0 ledger at 9% give only
                    ' the type 2 ledger's base.
                    If structNamUp = "" Then
                        upAmt = "iif(SUM([" & P_Account & "_" & structName & "])is null,0,SUM([" & P_Account & "_" & structName & "]))"
                        If Not IsDBNull(dthsn_Cr_Dr.Rows(dvall)("gsttype")) Then
                            If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 2 Or dthsn_Cr_Dr.Rows(dvall)("gsttype") = 1 Or (dthsn_Cr_Dr.Rows(dvall)("gsttype") = 0 And cStrcount = 0 And cSgstCount >= 1) Then
                                structNamUp = "iif(SUM([" & P_Account & "_ON_AMT_" & structName & "]) is null,0,SUM([" & P_Account & "_ON_AMT_" & structName & "]))"
                            ElseIf Val(dthsn_Cr_Dr.Rows(dvall)("gsttype").ToString) = 0 And Val(dthsn_Cr_Dr.Rows(dvall)("percent").ToString) = 0 Then
                                structNamUp = "iif(SUM([" & P_Account & "_ON_AMT_" & structName & "]) is null,0,SUM([" & P_Account & "_ON_AMT_" & structName & "]))"
                            End If
                        Else
                            structNamUp = "iif(SUM([" & P_Account & "_ON_AMT_" & structName & "]) is null,0,SUM([" & P_Account & "_ON_AMT_" & structName & "]))"
                        End If
                    Else
                        ' Once structNamUp holds a first term, each further qualifying ledger is
                        ' appended with "+" under the same rule.
                        upAmt = upAmt & "+iif(SUM([" & P_Account & "_" & structName & "])is null,0,SUM([" & P_Account & "_" & structName & "]))"
                        If Not IsDBNull(dthsn_Cr_Dr.Rows(dvall)("gsttype")) Then
                            If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 2 Or dthsn_Cr_Dr.Rows(dvall)("gsttype") = 1 Or (dthsn_Cr_Dr.Rows(dvall)("gsttype") = 0 And cStrcount = 0 And cSgstCount >= 1) Then
                                structNamUp = structNamUp & "+iif(SUM([" & P_Account & "_ON_AMT_" & structName & "]) is null,0,SUM([" & P_Account & "_ON_AMT_" & structName & "]))"
                            ElseIf Val(dthsn_Cr_Dr.Rows(dvall)("gsttype").ToString) = 0 And Val(dthsn_Cr_Dr.Rows(dvall)("percent").ToString) = 0 Then
                                structNamUp = structNamUp & "+iif(SUM([" & P_Account & "_ON_AMT_" & structName & "]) is null,0,SUM([" & P_Account & "_ON_AMT_" & structName & "]))"
                            End If
                        Else
                            structNamUp = structNamUp & "+iif(SUM([" & P_Account & "_ON_AMT_" & structName & "]) is null,0,SUM([" & P_Account & "_ON_AMT_" & structName & "]))"
                        End If

                    End If

                Next

                ' Reloads dthsn_Cr_Dr with every structure name and gsttype in taxplanstructure,
                ' not only the ledgers in use, to name the output tax columns. When several
                ' structures share a gsttype, the last row read gives the alias.
                fullStr = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from " &
                            "taxplanstructure"
                dthsn_Cr_Dr = mdlCommon.pmsFillTable(fullStr, asCon)

                If dthsn_Cr_Dr.Rows.Count > 0 Then
                    For dvall = 0 To dthsn_Cr_Dr.Rows.Count - 1
                        If Not IsDBNull(dthsn_Cr_Dr.Rows(dvall)("gsttype")) Then
                            If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 0 Then
                                tsgtxt = "[" & dthsn_Cr_Dr.Rows(dvall)("StructureName").ToString & "]"
                            End If

                            If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 2 Then
                                tcgtxt = "[" & dthsn_Cr_Dr.Rows(dvall)("StructureName").ToString & "]"
                            End If

                            If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 1 Then
                                tigtxt = "[" & dthsn_Cr_Dr.Rows(dvall)("StructureName").ToString & "]"
                            End If

                            If dthsn_Cr_Dr.Rows(dvall)("gsttype") = 4 Then
                                tcstxt = "[" & dthsn_Cr_Dr.Rows(dvall)("StructureName").ToString & "]"
                            End If
                        End If
                    Next
                End If

                ' Each tax expression becomes a select item with its alias, and an outer total is
                ' prepared to match. If no ledger of that type was found, the item is "0 AS
                ' [CGST]" and the total is the text "0", the Integer 0 converted to String.
                ' Otherwise it is "(iif(...)+iif(...)) AS [CGST]" with total "SUM([CGST])". This
                ' way the outer queries always find all four columns.
                If rstr = "" Then
                    rstr = "0 AS " & tcgtxt
                    rsCgstT = 0
                Else
                    rstr = "(" & rstr & ") AS " & tcgtxt
                    rsCgstT = "SUM(" & tcgtxt & ")"
                End If

                If rstc = "" Then
                    rstc = "0 AS " & tsgtxt
                    rsSgstT = 0
                Else
                    rstc = "(" & rstc & ") AS " & tsgtxt
                    rsSgstT = "SUM(" & tsgtxt & ")"
                End If
                If rsti = "" Then
                    rsti = "0 AS " & tigtxt
                    rsIgstT = 0
                Else
                    rsti = "(" & rsti & ") AS " & tigtxt
                    rsIgstT = "SUM(" & tigtxt & ")"
                End If

                If rstu = "" Then
                    rstu = "0 AS " & tcstxt
                    rsCessT = 0
                Else
                    rstu = "(" & rstu & ") AS " & tcstxt
                    rsCessT = "SUM(" & tcstxt & ")"
                End If

                ' The base sum is wrapped as [ON AMT(T)], and its outer total SUM([ON AMT(T)])
                ' becomes the Taxable Value in every PMS report query. These expressions are set
                ' only when the ledger query returned rows.
                structNamUp = "(" & structNamUp & ") AS " & structNam2
                TaxableValueSql = "SUM(" & structNam2 & ")"

            End If

            ' Validation mode, switched on by the module flag HSNVLD. It looks for HSN codes that
            ' occur more than once in the unioned rate lists from the helper queries. It loads the
            ' lines behind those codes into vldhsnData, keeps the query text in vldhsn, and
            ' returns at the end of this block without building the report.
            If HSNVLD = True Then
                Dim xrw As DataRow
                vldhsnData = Nothing
                str1 = ""
                ' The same helper call fills str1 and str2. str1 feeds the case without credit
                ' notes, and str2 the cases that add credit rows. In the combinations below, the
                ' True call of MR_GSTR1CreditHsnRateSql goes with lcr and the False call with
                ' lcrall.
                str1 = MR_GSTR1SaleHsnRateSql(FromDate, ToDate, sqlExcludeAll, sqlExcludeHsn, sqlNonGstAll)
                str2 = ""
                str2 = MR_GSTR1SaleHsnRateSql(FromDate, ToDate, sqlExcludeAll, sqlExcludeHsn, sqlNonGstAll)

                str3 = MR_GSTR1CreditHsnRateSql(FromDate, ToDate, sqlExcludeAll, sqlExcludeHsn, sqlNonGstAll, dt_com, True)
                str5 = MR_GSTR1CreditHsnRateSql(FromDate, ToDate, sqlExcludeAll, sqlExcludeHsn, sqlNonGstAll, dt_com, False)
                ' lcr and lcrall together pick which lists are unioned. With both set, sale plus
                ' both credit lists are used; with lcrall alone, sale plus the False list; with
                ' lcr alone, sale plus the True list; with neither, the sale list alone. UNION ALL
                ' keeps duplicates, so a code that appears in one sale row and one credit row
                ' counts 2 and is flagged.
                If lcr = True And lcrall = True Then
                    vldhsn = "Select HSNNO,COUNT(HSNNO) AS HSNCOUNT  from( " & str2 & " union all " & str3 & " union all " & str5 & ") group by HSNNO HAVING COUNT(HSNNO)>1 order by HSNNO"
                ElseIf lcrall = True Then
                    vldhsn = "Select HSNNO,COUNT(HSNNO) AS HSNCOUNT  from( " & str2 & " union all " & str5 & ") group by HSNNO HAVING COUNT(HSNNO)>1 order by HSNNO"
                ElseIf lcr = True Then
                    vldhsn = "Select HSNNO,COUNT(HSNNO) AS HSNCOUNT  from( " & str2 & " union all " & str3 & ") group by HSNNO HAVING COUNT(HSNNO)>1 order by HSNNO"
                ElseIf lcr = False And lcrall = False Then
                    vldhsn = "Select HSNNO,COUNT(HSNNO) AS HSNCOUNT  from( " & str1 & ") group by HSNNO HAVING COUNT(HSNNO)>1 order by HSNNO"
                End If
                ' dthsn is emptied and replaced by the flagged HSN codes with their counts. An
                ' empty result sends control to the Else branch.
                dthsn.Clear()
                dthsn.Columns.Clear()
                dthsn.Dispose()
                dthsn = New DataTable
                dthsn = mdlCommon.pmsFillTable(vldhsn, asCon)

                If dthsn.Rows.Count > 0 Then
                    For Each xrw In dthsn.Rows
                        ' Builds a quoted list of the flagged codes with embedded quotes doubled,
                        ' e.g. "'3004','8471'", for the "HSNNO in (...)" filter of the detail
                        ' query.
                        If validateHSNStr = "" Then
                            validateHSNStr = "'" & xrw("hsnno").ToString.Replace("'", "''") & "'"
                        Else
                            validateHSNStr = validateHSNStr & ",'" & xrw("hsnno").ToString.Replace("'", "''") & "'"
                        End If
                    Next

                    'sale b2b section
                    str1 = ""
                    str1 = "Select INVNO,INVDATE,ProductName,HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from( " &
                            "select * from(  " &
                            " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                            " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " &
                            " product.pname as ProductName,unit.unitname, " &
                            " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " &
                            " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " &
                            " sale.invtype as StateType, saledetail.quantity ,  " &
                            " saledetail.freequantity , saledetail.repqty, saledetail.tax ," &
                            " saledetail.discountrs, saledetail.DisForNet " &
                            " from (((((( " &
                            "(Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" &
                            "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " &
                            " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ")  " &
                            " left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno" &
                            " where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & lstaccd & ")  group by SALE.invno,sale.seriesname,sale.csno , " &
                            "sale.invdate, sale.pcode , party.pname , party.bstno, " &
                            "party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1, " &
                            " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype," &
                            "product.gstProdCategory, saledetail.batchno, " &
                            " sale.invtype, saledetail.quantity , " &
                            " saledetail.freequantity , saledetail.repqty, saledetail.tax ," &
                            " saledetail.discountrs, saledetail.DisForNet)  " &
                            " where  (gstProdCategory=1 or gstProdCategory=0 " & sqlExcludeAll.Replace("product.", "") & " " & sqlExcludeHsn.Replace("product.", "") & " " & sqlNonGstAll.Replace("product.", "") & "  or gstProdCategory is null ) " &
                            "  AND quantity > 0   " &
                            ") As mrsql3 " &
                            "left join (Select taxname, sum(txpercnt) As taxwprcnt " &
                            " from ( " &
                            " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " &
                            " ,party.pname As tx,  taxplanstructure.GSTTYPE " &
                            "from (  " &
                            "taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" &
                            " where applicablefor=1 order by orderby)  group by taxname) " &
                            "As mrsql4 On mrsql3.taxper=mrsql4.taxname" &
                            " where HSNCODE<>'' group by INVNO,INVDATE,ProductName,HSNCODE,mrsql4.taxwprcnt ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

                    'sale b2c section
                    str2 = ""
                    str2 = "Select INVNO,INVDATE,ProductName,HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from( " &
                            "select * from (  " &
                            " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                            " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " &
                            " product.pname as ProductName,unit.unitname, " &
                            " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description  as hsndesc, " &
                            " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " &
                            " sale.invtype as StateType, saledetail.quantity ,  " &
                            " saledetail.freequantity , saledetail.repqty, saledetail.tax ," &
                            " saledetail.discountrs, saledetail.DisForNet " &
                            " from (((((( " &
                            "(Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" &
                            "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " &
                            " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ")  " &
                            " left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno" &
                            " where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & lstaccd & ")   group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, " &
                            "sale.pcode , party.pname , party.bstno, " &
                            "party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1, " &
                            " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype," &
                            "product.gstProdCategory, saledetail.batchno, " &
                            " sale.invtype, saledetail.quantity , " &
                            " saledetail.freequantity , saledetail.repqty, saledetail.tax ," &
                            " saledetail.discountrs, saledetail.DisForNet) where (gstProdCategory=1 or gstProdCategory=0 " & sqlExcludeAll.Replace("product.", "") & " " & sqlExcludeHsn.Replace("product.", "") & " " & sqlNonGstAll.Replace("product.", "") & "  or gstProdCategory is null ) " &
                            "  AND quantity > 0  " &
                            ") As mrsql3 " &
                            "left join (Select taxname, sum(txpercnt) As taxwprcnt " &
                            " from ( " &
                            " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " &
                            " ,party.pname As tx,  taxplanstructure.GSTTYPE " &
                            "from (  " &
                            "taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" &
                            " where applicablefor=1 order by orderby)  group by taxname) " &
                            "As mrsql4 On mrsql3.taxper=mrsql4.taxname" &
                            " where HSNCODE<>'' group by INVNO,INVDATE,ProductName,HSNCODE,mrsql4.taxwprcnt"

                    'Credit side for b2b
                    str3 = "Select INVNO,INVDATE,ProductName,HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from( " &
                            "  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                            " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " &
                            " product.pname as ProductName,unit.unitname, " &
                            " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " &
                            " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " &
                            " '' as StateType, Creditdetail.quantity ,  " &
                            " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax ," &
                            " Creditdetail.discount as discountrs, " &
                            "'0.00' as DisForNet " &
                            " from (((((( " &
                            "(Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" &
                            "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " &
                            " left JOIN CreditDETAIL On " & If(Fast, "Credit_TaxAc.RecPos= creditdetail.AutoInc ", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & ")  " &
                            " left join product On Creditdetail.pno1=product.pno1)" & If(Fast, "  left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno)  ", " left join sale on (IIF(Left(creditdetail.retinvno, 5) = 'SALE-', Mid(creditdetail.retinvno, 6), creditdetail.retinvno)=sale.invno or creditdetail.retinvno=sale.invno))") & " left join [unit] on product.unit=[unit].unitno" &
                            " where trim(party.bstno) <> '' " &
                            "AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & lstaccd & ")" &
                            " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & sqlExcludeAll & " " & sqlExcludeHsn & " " & sqlNonGstAll & "  or product.gstProdCategory is null ) " &
                            " and Creditdetail.quantity>0 " &
                            " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, " &
                            "party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  " &
                            "Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype," &
                            "product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  " &
                            "Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount ," &
                            " Creditdetail.discount ) As mrsql3 " &
                            "left join (Select taxname, sum(txpercnt) As taxwprcnt " &
                            " from ( " &
                            " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " &
                            " ,party.pname As tx,  taxplanstructure.GSTTYPE " &
                            "from (  " &
                            "taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" &
                            " where applicablefor=1 order by orderby)  group by taxname) " &
                            "As mrsql4 On mrsql3.taxper=mrsql4.taxname" &
                            " where HSNCODE<>'' group by INVNO,INVDATE,ProductName,HSNCODE,mrsql4.taxwprcnt"

                    'Credit side for b2c
                    str5 = "Select INVNO,INVDATE,ProductName,HSNCODE AS HSNNO,mrsql4.taxwprcnt as [Rate] from( " &
                            "  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                            " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " &
                            " product.pname as ProductName,unit.unitname, " &
                            " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " &
                            " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " &
                            " '' as StateType, Creditdetail.quantity ,  " &
                            " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax ," &
                            " Creditdetail.discount as discountrs, " &
                            "'0.00' as DisForNet " &
                            " from (((((( " &
                            "(Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" &
                            "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " &
                            " left JOIN CreditDETAIL On " & If(Fast, " Credit_TaxAc.RecPos= creditdetail.AutoInc ", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & ")  " &
                            " left join product On Creditdetail.pno1=product.pno1) " & If(Fast, "  left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno)  ", " left join sale on (IIF(Left(creditdetail.retinvno, 5) = 'SALE-', Mid(creditdetail.retinvno, 6), creditdetail.retinvno)=sale.invno or creditdetail.retinvno=sale.invno))") & " left join [unit] on product.unit=[unit].unitno" &
                            " where iif((party.bstno IS NULL OR  trim(party.bstno) = '') and Party.STATECODE <> '" & dt_com.Rows(0)("STATECODE") & "',sale.gross >" & acccd & ",(party.bstno IS NULL OR  trim(party.bstno) = '')) " &
                            "AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & lstaccd & ")" &
                            " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & sqlExcludeAll & " " & sqlExcludeHsn & " " & sqlNonGstAll & "  or product.gstProdCategory is null ) AND Creditdetail.quantity>0 " &
                            " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, " &
                            "party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  " &
                            "Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype," &
                            "product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  " &
                            "Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount ," &
                            " Creditdetail.discount ) As mrsql3 " &
                            "left join (Select taxname, sum(txpercnt) As taxwprcnt " &
                            " from ( " &
                            " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " &
                            " ,party.pname As tx,  taxplanstructure.GSTTYPE " &
                            "from (  " &
                            "taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" &
                            " where applicablefor=1 order by orderby)  group by taxname) " &
                            "As mrsql4 On mrsql3.taxper=mrsql4.taxname" &
                            " where HSNCODE<>'' group by INVNO,INVDATE,ProductName,HSNCODE,mrsql4.taxwprcnt"

                    ' str2, str3 and str5 now take the detail queries from the helpers, which give
                    ' rows of invoice number, date, product, HSN and rate. They are unioned with
                    ' the same lcr and lcrall choice as before and limited to the flagged codes.
                    ' The outer query formats dates as dd/MM/yy and sorts by HSN and rate, so the
                    ' rows of one code sit together.
                    str2 = MR_GSTR1SaleHsnRateDetailSql(FromDate, ToDate, sqlExcludeAll, sqlExcludeHsn, sqlNonGstAll)
                    str3 = MR_GSTR1CreditHsnRateDetailSql(FromDate, ToDate, sqlExcludeAll, sqlExcludeHsn, sqlNonGstAll, dt_com, acccd, True)
                    str5 = MR_GSTR1CreditHsnRateDetailSql(FromDate, ToDate, sqlExcludeAll, sqlExcludeHsn, sqlNonGstAll, dt_com, acccd, False)
                    If lcr = True And lcrall = True Then
                        vldhsn = "Select INVNO,FORMAT(INVDATE,'dd/MM/yy') AS [INV_DATE],ProductName AS [PRODUCT],HSNNO,[Rate]  from( " & str2 & " union all " & str3 & " union all " & str5 & ") where HSNNO in (" & validateHSNStr & ") order by HSNNO,[RATE]"
                    ElseIf lcrall = True Then
                        vldhsn = "Select INVNO,FORMAT(INVDATE,'dd/MM/yy') AS [INV_DATE],ProductName AS [PRODUCT],HSNNO,[Rate]  from( " & str2 & " union all " & str5 & ") where HSNNO in (" & validateHSNStr & ") order by HSNNO,[RATE]"
                    ElseIf lcr = True Then
                        vldhsn = "Select INVNO,FORMAT(INVDATE,'dd/MM/yy') AS [INV_DATE],ProductName AS [PRODUCT],HSNNO,[Rate]  from( " & str2 & " union all " & str3 & ") where HSNNO in (" & validateHSNStr & ") order by HSNNO,[RATE]"
                    ElseIf lcr = False And lcrall = False Then
                        vldhsn = "Select INVNO,FORMAT(INVDATE,'dd/MM/yy') AS [INV_DATE],ProductName AS [PRODUCT],HSNNO,[Rate]  from( " & str2 & ") where HSNNO in (" & validateHSNStr & ") order by HSNNO,[RATE]"
                    End If
                    ' Gstr1AutoPerfLog brackets the detail query with START and END entries, and
                    ' the END entry records the number of rows returned.
                    mdlCommon.Gstr1AutoPerfLog("START query=hsn-detail-cache")
                    vldhsnData = mdlCommon.pmsFillTable(vldhsn, asCon)
                    mdlCommon.Gstr1AutoPerfLog("END query=hsn-detail-cache rows=" & vldhsnData.Rows.Count)
                    dthsn.Clear()
                    dthsn.Columns.Clear()
                    dthsn.Dispose()
                Else
                    ' No code occurs more than once, so vldhsn and vldhsnData are cleared and a
                    ' caller finds no detail to show.
                    vldhsn = ""
                    vldhsnData = Nothing
                    dthsn.Clear()
                    dthsn.Columns.Clear()
                    dthsn.Dispose()
                End If
                ' Validation mode ends here on both branches, with gsthsn and dtMain left as they
                ' were.
                Exit Sub
            End If

            'sale b2b section
            str1 = ""
            ' Main sale query. The inner select joins sale headers in the period to Sale_TaxAc,
            ' party, state, and the detail lines. Details match by RecPos when the module flag
            ' Fast is set, otherwise by invno, pno1, batchno and productpos, with null taken as 0.
            ' It then joins product, HSNMASTER and unit, keeping listed HSN codes, allowed
            ' categories and quantity > 0. Each row carries its per-ledger tax sums, its base [ON
            ' AMT(T)], and Isbstn, which is 1 when the trimmed party bstno is non-empty. The outer
            ' query groups by HSN, description, rate, product type and Isbstn. Service products
            ' (producttype 'S') show quantity 0, and a blank HSN shows as 'BLANK'.
            str1 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO," &
                    "IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description]," &
                    "FIRST(unitname) as [UQC], " &
                    "IIF(product.producttype='S',0, sum(quantity))as [Total Quantity]," &
                    TaxableValueSql & " + " & rsIgstT & " + " & rsCgstT & " + " & rsSgstT & " + " & rsCessT & " AS [Total Value]," &
                    "mrsql4.taxwprcnt as [Rate] , " & TaxableValueSql & " as [Taxable Value], " & rsIgstT & " as [Integrated Tax Amount], " & rsCgstT & " as [Central Tax Amount], " & rsSgstT & " as [State/UT Tax Amount], " & rsCessT & " as [Cess Amount],Isbstn  " &
                    " from( " &
                    " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                    " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " &
                    " product.pname as ProductName,unit.unitname, " &
                    " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " &
                    " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " &
                    " sale.invtype as StateType, saledetail.quantity , " &
                    " saledetail.freequantity , saledetail.repqty, saledetail.tax ," &
                    " saledetail.discountrs, saledetail.DisForNet, " & structNamUp & "," & rstr & "," & rstc & "," & rsti & "," & rstu & ",iif(len(trim(party.bstno)) > 0,1,0) as Isbstn" &
                    " from (((((( " &
                    "(Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" &
                    "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " &
                    " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ")  " &
                    " left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno" &
                    " where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & lstaccd & ")" &
                    " AND (gstProdCategory=1 or gstProdCategory=0 " & sqlExcludeAll.Replace("product.", "") & " " & sqlExcludeHsn.Replace("product.", "") & " " & sqlNonGstAll.Replace("product.", "") & "  or gstProdCategory is null )" &
                    " AND quantity > 0 " &
                    " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , " &
                    "party.bstno, " &
                    "party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1, " &
                    " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype," &
                    "product.gstProdCategory, saledetail.batchno, " &
                    " sale.invtype, saledetail.quantity , " &
                    " saledetail.freequantity , saledetail.repqty, saledetail.tax ," &
                    " saledetail.discountrs, saledetail.DisForNet " &
                    ") As mrsql3 " &
                    "left join (Select taxname, sum(txpercnt) As taxwprcnt " &
                    " from ( " &
                    " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " &
                    " ,party.pname As tx,  taxplanstructure.GSTTYPE " &
                    "from (  " &
                    "taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" &
                    " where applicablefor=1 order by orderby)  group by taxname) " &
                    "As mrsql4 On mrsql3.taxper=mrsql4.taxname " & pakFltr & " " &
                    " group by HSNCODE,hsndesc,mrsql4.taxwprcnt,product.producttype,Isbstn  ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

            'sale b2c section
            str2 = ""
            ' Second sale query, with the same rows as str1 but its columns suffixed "2" and the
            ' unit named [UQC_1], so it can be unioned with the credit queries. Rate is taxwprcnt,
            ' the sum of the percents of a tax plan's ledgers of gsttype 0, 1 or 2, with cess type
            ' 4 counted as 0, over plans with applicablefor=1. For example, ledgers of 9% type 2,
            ' 9% type 0 and 1% type 4 give 18. When hsnFromB2B is set, pakFltr keeps only rows
            ' whose party bstno is non-empty.
            str2 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO," &
                    "IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description]," &
                    "FIRST(unitname) as [UQC_1], " &
                    "IIF(product.producttype='S',0, sum(quantity)) as [Total Quantity2],(" & TaxableValueSql & " + " & rsIgstT & " + " & rsCgstT & " + " & rsSgstT & " + " & rsCessT & ") AS [Total Value2]," &
                    "mrsql4.taxwprcnt as [Rate] , " & TaxableValueSql & " as [Taxable Value2], " & rsIgstT & " as [Integrated Tax Amount2], " & rsCgstT & " as [Central Tax Amount2], " & rsSgstT & " as [State/UT Tax Amount2], " & rsCessT & " as [Cess Amount2] , Isbstn " &
                    "from( " &
                    "Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName," &
                    " party.bstno, party.STATECODE, " &
                    " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " &
                    " product.pname as ProductName,unit.unitname, " &
                    " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description  as hsndesc, " &
                    " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " &
                    " sale.invtype as StateType, saledetail.quantity ,  " &
                    " saledetail.freequantity , saledetail.repqty, saledetail.tax ," &
                    " saledetail.discountrs, saledetail.DisForNet, " & structNamUp & "," & rstr & "," & rstc & "," & rsti & "," & rstu & ",iif(len(trim(party.bstno)) > 0,1,0) as Isbstn from (((((( " &
                    "(Select * from sale WHERE sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as sale  left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )" &
                    "left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " &
                    " left JOIN SALEDETAIL On " & If(Fast, "SALE_TAXaC.RecPos = saledetail.recpos", "(SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))") & ")  " &
                    " left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno" &
                    " where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & lstaccd & ") " &
                    " And (gstProdCategory=1 or gstProdCategory=0 " & sqlExcludeAll.Replace("product.", "") & " " & sqlExcludeHsn.Replace("product.", "") & " " & sqlNonGstAll.Replace("product.", "") & "  or gstProdCategory is null ) " &
                    "AND quantity > 0 " &
                    " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , " &
                    "party.bstno, " &
                    "party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1, " &
                    " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype," &
                    "product.gstProdCategory, saledetail.batchno, " &
                    " sale.invtype, saledetail.quantity , " &
                    " saledetail.freequantity , saledetail.repqty, saledetail.tax ," &
                    " saledetail.discountrs, saledetail.DisForNet) As mrsql3 " &
                    "left join (Select taxname, sum(txpercnt) As taxwprcnt " &
                    " from ( " &
                    " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " &
                    " ,party.pname As tx,  taxplanstructure.GSTTYPE " &
                    "from (  " &
                    "taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" &
                    " where applicablefor=1 order by orderby)  group by taxname) " &
                    "As mrsql4 On mrsql3.taxper=mrsql4.taxname " & pakFltr & " " &
                    " group by HSNCODE,hsndesc,mrsql4.taxwprcnt,product.producttype,Isbstn "

            'Credit side for b2b
            str3 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description]," &
                    "FIRST(unitname) as [UQC_1], " &
                    "IIF(product.producttype='S',0, sum(quantity))*(-1) as [Total Quantity2]," &
                    "(" & TaxableValueSql & " + " & rsIgstT & " + " & rsCgstT & " + " & rsSgstT & " + " & rsCessT & ")*(-1) AS [Total Value2]," &
                    "mrsql4.taxwprcnt as [Rate] , " & TaxableValueSql & "*(-1) as [Taxable Value2], " & rsIgstT & "*(-1) as [Integrated Tax Amount2], " & rsCgstT & "*(-1) as [Central Tax Amount2], " & rsSgstT & "*(-1) as [State/UT Tax Amount2], " & rsCessT & "*(-1) as [Cess Amount2],Isbstn " &
                    " from( " &
                    " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, " &
                    "party.pname as PartyName, party.bstno, party.STATECODE, " &
                    " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " &
                    " product.pname as ProductName,unit.unitname, " &
                    " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " &
                    " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " &
                    " '' as StateType, Creditdetail.quantity ,  " &
                    " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax ," &
                    " Creditdetail.discount as discountrs, " &
                    "'0.00' as DisForNet, " & structNamUp & "," & rstr & "," & rstc & "," & rsti & "," & rstu & ",iif(len(trim(party.bstno)) > 0,1,0) as Isbstn from ((((((( " &
                    "(Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" &
                    "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " &
                    " left JOIN CreditDETAIL On " & If(Fast, " Credit_TaxAc.RecPos= creditdetail.AutoInc ", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & " )  " &
                    " left join product On Creditdetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)" & If(Fast, "  left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno)  ", " left join sale on (IIF(Left(creditdetail.retinvno, 5) = 'SALE-', Mid(creditdetail.retinvno, 6), creditdetail.retinvno)=sale.invno or creditdetail.retinvno=sale.invno))") & " left join [unit] on product.unit=[unit].unitno" &
                    " where trim(party.bstno) <> '' and " &
                    " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & lstaccd & ")" &
                    " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & sqlExcludeAll & " " & sqlExcludeHsn & " " & sqlNonGstAll & "  or product.gstProdCategory is null ) " &
                    "and Creditdetail.quantity>0 " &
                    " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, " &
                    "party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  " &
                    "Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype," &
                    "product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  " &
                    "Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount ," &
                    " Creditdetail.discount,HSNMASTER.description ) As mrsql3 " &
                    "left join (Select taxname, sum(txpercnt) As taxwprcnt " &
                    " from ( " &
                    " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " &
                    " ,party.pname As tx,  taxplanstructure.GSTTYPE " &
                    "from (  " &
                    "taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" &
                    " where applicablefor=1 order by orderby)  group by taxname) " &
                    "As mrsql4 On mrsql3.taxper=mrsql4.taxname" &
                    " group by HSNCODE,mrsql4.taxwprcnt,product.producttype,hsndesc,Isbstn "

            'Credit side B2C
            str5 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description]," &
                    "FIRST(unitname) as [UQC_1], " &
                    "IIF(product.producttype='S',0, sum(quantity))*(-1) as [Total Quantity2]," &
                    "(" & TaxableValueSql & " + " & rsIgstT & " + " & rsCgstT & " + " & rsSgstT & " + " & rsCessT & ")*(-1) AS [Total Value2]," &
                    "mrsql4.taxwprcnt as [Rate] , " & TaxableValueSql & "*(-1) as [Taxable Value2], " & rsIgstT & "*(-1) as [Integrated Tax Amount2], " & rsCgstT & "*(-1) as [Central Tax Amount2], " & rsSgstT & "*(-1) as [State/UT Tax Amount2], " & rsCessT & "*(-1) as [Cess Amount2],Isbstn " &
                    " from( " &
                    " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, " &
                    "party.pname as PartyName, party.bstno, party.STATECODE, " &
                    " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " &
                    " product.pname as ProductName,unit.unitname, " &
                    " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " &
                    " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " &
                    " '' as StateType, Creditdetail.quantity ,  " &
                    " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax ," &
                    " Creditdetail.discount as discountrs, " &
                    "'0.00' as DisForNet, " & structNamUp & "," & rstr & "," & rstc & "," & rsti & "," & rstu & ",iif(len(trim(party.bstno)) > 0,1,0) as Isbstn from ((((((( " &
                    "(Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )" &
                    "left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " &
                    " left JOIN CreditDETAIL On " & If(Fast, " Credit_TaxAc.RecPos= creditdetail.AutoInc ", "(Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))") & " )  " &
                    " left join product On Creditdetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)" & If(Fast, "  left join (select 'SALE-'+sale.invno as invno,gross from  sale) as sale on creditdetail.retinvno=sale.invno)  ", " left join sale On (IIF(Left(creditdetail.retinvno, 5) = 'SALE-', Mid(creditdetail.retinvno, 6), creditdetail.retinvno) = sale.invno Or creditdetail.retinvno = sale.invno))") & " left join [unit] On product.unit=[unit].unitno" &
                    " where iif((party.bstno Is NULL Or  trim(party.bstno) = '') and Party.STATECODE <> '" & dt_com.Rows(0)("STATECODE") & "',Credit.gross >0,(party.bstno IS NULL OR  trim(party.bstno) = '')) " &
                    "AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & lstaccd & ")" &
                    " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & sqlExcludeAll & " " & sqlExcludeHsn & " " & sqlNonGstAll & "  or product.gstProdCategory is null ) AND  Creditdetail.quantity>0 " &
                    " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, " &
                    "party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  " &
                    "Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype," &
                    "product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  " &
                    "Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount ," &
                    " Creditdetail.discount,HSNMASTER.description  ) As mrsql3 " &
                    "left join (Select taxname, sum(txpercnt) As taxwprcnt " &
                    " from ( " &
                    " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " &
                    " ,party.pname As tx,  taxplanstructure.GSTTYPE " &
                    "from (  " &
                    "taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" &
                    " where applicablefor=1 order by orderby)  group by taxname) " &
                    "As mrsql4 On mrsql3.taxper=mrsql4.taxname" &
                    " group by HSNCODE,mrsql4.taxwprcnt,product.producttype,hsndesc,Isbstn "

            ' The credit queries str3 and str5 mirror the sale query, except that every quantity
            ' and amount is multiplied by -1. Unioned with str2 and summed per HSN, description,
            ' rate and Isbstn, they net returns off sales. For example, a taxable value of 1000 in
            ' sales and 200 in credit notes for HSN 3004 at 12 gives 800. FIRST picks one unit
            ' name per group, and rows are sorted by HSN and rate.
            If lcr = True And lcrall = True Then
                str1 = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value],[Rate] ," &
                        " sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount],Isbstn  from( " & str2 & " union all " & str3 & " union all " & str5 & ") group by HSNNO,[Description],[Rate],Isbstn order by HSNNO,[Rate]"
            ElseIf lcrall = True Then
                ' str5 keeps credit notes of parties whose bstno is null or blank after trimming.
                ' For such a party in another state than the company's, Credit.gross must also be
                ' above 0. Each credit line is joined to a sale through retinvno. With Fast, only
                ' the form "SALE-" followed by the invoice number matches. Without Fast, both that
                ' form, e.g. "SALE-125" for sale 125, and the plain number match.
                str1 = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value],[Rate] ," &
                        " sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount],Isbstn  from( " & str2 & " union all " & str5 & ") group by HSNNO,[Description],[Rate],Isbstn order by HSNNO,[Rate]"
            ElseIf lcr = True Then
                ' str3 keeps only credit notes of parties whose trimmed bstno is not empty. A null
                ' bstno makes that test null, so such parties fall out here and are covered only
                ' by str5.
                str1 = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value],[Rate] ," &
                        " sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount],Isbstn  from( " & str2 & " union all " & str3 & ") group by HSNNO,[Description],[Rate],Isbstn order by HSNNO,[Rate]"
            ElseIf lcr = False And lcrall = False Then
                ' Without credit notes, the first sale query is wrapped and regrouped by HSN,
                ' description, rate, UQC and Isbstn. This merges rows that str1 kept apart only by
                ' product type, e.g. goods rows and service rows of one HSN at one rate.
                str1 = "Select a.HSNNO,a.Description,a.UQC,sum(a.[Total Quantity]) as [Total Quantity],Sum(a.[Total Value]) as [Total Value],a.Rate,Sum(a.[Taxable Value]) as [Taxable Value],Sum(a.[Integrated Tax Amount]) as [Integrated Tax Amount]," &
                        "Sum(a.[Central Tax Amount]) as [Central Tax Amount],Sum(a.[State/UT Tax Amount]) as [State/UT Tax Amount],Sum(a.[Cess Amount]) as [Cess Amount],a.Isbstn from ( " & str1 & ") as a group by a.HSNNO,a.Description,a.Rate,a.UQC,a.Isbstn"
            End If

        Else

            ' Non-PMS path, built from Chalan records. Chalans of ctype B or P in the period are
            ' read with a constant empty HSN code and the fixed unit 'PCS-Pieces'. The tax percent
            ' is reversechargetax when rbreversecharge is above 0, otherwise the chalan TAXPER. A
            ' party in the company's state gets half of it each as CGST and SGST, any other party
            ' gets all of it as IGST. For example, taxable 1000 at 18 gives CGST 90 and SGST 90,
            ' or IGST 180; Total Value is then 1180 plus ETaxAmount as cess.
            str4 = "Select IIF(HSNCODE='','',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description2],'PCS-Pieces' AS [UQC],invno, (quantity) as [Total Quantity2]," &
                    "([Taxable Value2]+[CGST]+[SGST]+[IGST]+[CESS]) AS [Total Value2] , ([Taxable Value2]) as [Taxable Value3], ([IGST]) as [IGST2], ([CGST]) as [CGST2], ([SGST]) as [SGST2], ([Cess]) as [Cess2] " &
                    " from( " &
                    " Select doctype,invno,seriesname,csno , invdate, PartyCode, PartyName,bstno, STATECODE, " &
                    " StateName, gross, " &
                    " ProductName,unitname,HSNCODE,Ctaxper, StateType, quantity, [Taxable Value2], " &
                    " iif(STATECODE = '" & dt_com.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr/2)/100),0),0) as [CGST]," &
                    "iif(STATECODE = '" & dt_com.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr/2)/100),0),0) as [SGST]," &
                    "iif(STATECODE <> '" & dt_com.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr)/100),0),0) as [IGST]," &
                    " [CESS] from (" &
                    " Select doctype,invno,seriesname,csno , invdate, PartyCode, PartyName,bstno, STATECODE, " &
                    " StateName, gross, " &
                    " ProductName,unitname,HSNCODE,Ctaxper, StateType, quantity, [Taxable Value2], IIF(VAL(rbreversecharge)>0,reversechargetax,Ctaxper) AS taxpr,[CESS] from (" &
                    " Select distinct 'S' as doctype,Chalan.cno as invno,'' as seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                    " StateMaster.StateName, chalan.rtotal as gross, " &
                    " chalandetail.desc as ProductName,'' as unitname, " &
                    " '' as HSNCODE, " &
                    " Chalan.TAXPER as Ctaxper, '' as StateType, chalan.Pks as quantity, Chalan.GTotal as [Taxable Value2],Chalan.rbreversecharge,Chalan.reversechargetax,Chalan.rbtaxapplicable," &
                    " Chalan.ETaxAmount as [CESS] " &
                    " from ((Chalan left join Chalandetail On Chalan.cno=Chalandetail.cno)left join party On Chalan.ccode=Party.pcode)left join statemaster On party.statecode=statemaster.statecode " &
                    " where chalan.ctype in('B','P') and Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  )))" &
                    "group by HSNCODE,invno,quantity,[Taxable Value2],[CGST],[SGST],[IGST],[CESS] "

            'Job work Returns
            str6 = "Select IIF(HSNCODE='','',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description2],'PCS-Pieces' AS [UQC],invno, (quantity) as [Total Quantity2]," &
                    "([Taxable Value2]+[CGST]+[SGST]+[IGST]+[CESS]) AS [Total Value2] , ([Taxable Value2]) as [Taxable Value3], ([IGST]) as [IGST2], ([CGST]) as [CGST2], ([SGST]) as [SGST2], ([Cess]) as [Cess2] " &
                    " from( " &
                    " Select doctype,invno,seriesname,csno , invdate, PartyCode, PartyName,bstno, STATECODE, " &
                    " StateName, gross, " &
                    " ProductName,unitname,HSNCODE,Ctaxper, StateType, quantity, [Taxable Value2], " &
                    " iif(STATECODE = '" & dt_com.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr/2)/100),0),0) as [CGST]," &
                    "iif(STATECODE = '" & dt_com.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr/2)/100),0),0) as [SGST]," &
                    "iif(STATECODE <> '" & dt_com.Rows(0)("STATECODE") & "',iif(val(taxpr)> 0,([Taxable Value2])*val((taxpr)/100),0),0) as [IGST]," &
                    " [CESS] from (" &
                    " Select doctype,invno,seriesname,csno , invdate, PartyCode, PartyName,bstno, STATECODE, " &
                    " StateName, gross, " &
                    " ProductName,unitname,HSNCODE,Ctaxper, StateType, quantity, [Taxable Value2], IIF(VAL(rbreversecharge)>0,reversechargetax,Ctaxper) AS taxpr,[CESS] from (" &
                    " Select distinct 'S' as doctype,Chalan.cno as invno,'' as seriesname,0 as csno , Chalan.cdate as invdate, Party.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                    " StateMaster.StateName, chalan.rtotal as gross, " &
                    " chalandetail.desc as ProductName,'' as unitname, " &
                    " '' as HSNCODE, " &
                    " Chalan.TAXPER as Ctaxper, '' as StateType, chalan.Pks as quantity, Chalan.GTotal as [Taxable Value2],Chalan.rbreversecharge,Chalan.reversechargetax,Chalan.rbtaxapplicable," &
                    " Chalan.ETaxAmount as [CESS] " &
                    " from ((Chalan left join Chalandetail On Chalan.cno=Chalandetail.cno)left join party On Chalan.ccode=Party.pcode)left join statemaster On party.statecode=statemaster.statecode " &
                    " where chalan.ctype in('T') and Chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  )))" &
                    "group by HSNCODE,invno,quantity,[Taxable Value2],[CGST],[SGST],[IGST],[CESS] "

            ' Combines both chalan queries with UNION ALL, so the ctype T rows add to the totals
            ' and are not subtracted. It groups by HSNNO and UQC, and since both are constant
            ' here, it yields at most one row of period totals. A party with a null state code
            ' fails both state tests, so its chalans carry no CGST, SGST or IGST. The result has
            ' no Rate or Isbstn column, so Taxable Value and the tax columns sit one position
            ' earlier than in the PMS result.
            str1 = "Select HSNNO,IIF(HSNNO='',FIRST([Description2]),'') AS [Description],[UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) as [Total Value] ," &
                    " sum([Taxable Value3]) as [Taxable Value], sum([IGST2]) AS [Integrated Tax Amount], SUM([CGST2]) AS [Central Tax Amount], SUM(SGST2) AS [State/UT Tax Amount],SUM([Cess2]) AS [Cess Amount]  from(" & str4 & " union all " & str6 & ")" &
                    "group by HSNNO,[UQC] order by HSNNO"
        End If

        ' Whatever dthsn held from earlier steps is cleared, and it is then replaced by the result
        ' of str1. The DataTable added to gsthsn below is therefore a new object.
        dthsn.Clear()
        dthsn.Columns.Clear()
        dthsn.Dispose()

        dthsn = New DataTable
        ' pmsFillTable runs str1 on asCon. In the PMS path, str1 is the union query chosen by the
        ' lcr and lcrall combination; otherwise it is the chalan summary.
        dthsn = mdlCommon.pmsFillTable(str1, asCon)

        ' Replaces DBNull in String columns with "" and in Double columns with 0. Grouped rows
        ' with a missing description or a null sum then read as empty text or zero when they are
        ' copied and formatted below. Columns of other types keep their nulls.
        For Each xnRow As DataRow In dthsn.Rows
            For Each dc As DataColumn In dthsn.Columns
                If dc.DataType Is GetType(String) AndAlso IsDBNull(xnRow(dc)) Then
                    xnRow(dc) = String.Empty
                ElseIf dc.DataType Is GetType(Double) AndAlso IsDBNull(xnRow(dc)) Then
                    xnRow(dc) = 0
                End If
            Next
        Next

        ' The result is stored under the name "HSN DETAIL". gsthsn must not already hold a table
        ' of that name, because DataTableCollection.Add throws DuplicateNameException for a
        ' repeated name, so a second run needs that table removed first.
        dthsn.TableName = "HSN DETAIL"
        gsthsn.Tables.Add(dthsn)

        ' dtMain must already hold at least two rows on entry. One row is added here and one
        ' more for each data row below, while data row i is written to row i + 3, so a table with
        ' fewer starting rows fails on the first write to row 3. Rows 0 to 2 are left for the
        ' caller's heading, with the totals in row 1.
        If pflag = True Then
            rowNew = dtMain.NewRow()
            dtMain.Rows.Add(rowNew)
            'Getting the total
            dthsn.Dispose()
            dthsn = New DataTable
            ' Reads the table just added back out of gsthsn, so the copy below works on the rows
            ' whose nulls were replaced above.
            If gsthsn.Tables.Contains("HSN DETAIL") Then
                dthsn = gsthsn.Tables("HSN DETAIL")
                dtPrtvdt.Dispose()
                dtPrtvdt = New DataTable
                ' hsnCount starts as the number of distinct HSN codes and drops by one for
                ' a "BLANK" code, however many rows carry it. For example, codes 3004, 3004 at another
                ' rate, and BLANK give 2 distinct codes minus 1 = 1.
                dtPrtvdt = dthsn.DefaultView.ToTable(True, "HSNNO")

                hsnCount = dtPrtvdt.Rows.Count
                ' Grand totals over all result rows through DataTable.Compute. Taking Val of the
                ' text form turns the DBNull of an empty table into 0. Credit rows arrive
                ' negative, so these are net figures: a total value of 1180 in sales and -236 in
                ' returns sums to 944.
                dtlbstnval = Val(dthsn.Compute("sum([Total Value])", "").ToString)
                dttotaxamt = Val(dthsn.Compute("sum([Taxable Value])", "").ToString)
                dttoigstamt = Val(dthsn.Compute("sum([Integrated Tax Amount])", "").ToString)
                dttocgstamt = Val(dthsn.Compute("sum([Central Tax Amount])", "").ToString)
                dttosgstamt = Val(dthsn.Compute("sum([State/UT Tax Amount])", "").ToString)
                dttocessamt = Val(dthsn.Compute("sum([Cess Amount])", "").ToString)
                ' Copies the result column by column into dtMain row cntRow + 3, by ordinal
                ' position. dtMain therefore needs at least as many columns as the result, in the
                ' same order: HSN, description, UQC, quantity, total value, and so on.
                For cntRow = 0 To dthsn.Rows.Count - 1
                    rowNew = dtMain.NewRow()
                    dtMain.Rows.Add(rowNew)
                    For dthsnyr As Integer = 0 To dthsn.Columns.Count - 1
                        If dthsnyr = 2 Then
                            ' Column 2 holds the unit (UQC) in both paths, and its text passes
                            ' through mdlCommon.findstr before it is written.
                            fullStr = mdlCommon.findstr(dthsn.Rows(cntRow)(dthsnyr).ToString)
                            dtMain.Rows(cntRow + 3)(dthsnyr) = fullStr
                        Else
                            ' Every cell holding the text 'BLANK' is written as an empty cell, in
                            ' whatever column other than 2 it appears, not only in the HSN column.
                            If dthsn.Rows(cntRow)(dthsnyr).ToString = "BLANK" Then
                                dtMain.Rows(cntRow + 3)(dthsnyr) = ""
                                hsnCount = dtPrtvdt.Rows.Count - 1
                            Else
                                dtMain.Rows(cntRow + 3)(dthsnyr) = dthsn.Rows(cntRow)(dthsnyr)
                            End If
                        End If
                        ' Position 4 and the Taxable Value to Cess Amount columns are written
                        ' with two decimals. The pattern keeps at
                        ' least one integer digit: 1234.5 becomes "1234.50" and 0.456 becomes
                        ' "0.46".
                        If dthsnyr = 4 Or (dthsnyr >= dthsn.Columns("Taxable Value").Ordinal And dthsnyr <= dthsn.Columns("Cess Amount").Ordinal) Then
                            dtMain.Rows(cntRow + 3)(dthsnyr) = Format(Val(dtMain.Rows(cntRow + 3)(dthsnyr).ToString), "########0.00")
                        End If
                    Next
                Next
                ' Row 1 carries the summary: the HSN count in column 0, and the grand totals
                ' of value in column 4, and of taxable value, integrated, central, state and
                ' cess tax in the columns of those names.
                dtMain.Rows(1)(0) = hsnCount
                dtMain.Rows(1)(4) = Format(dtlbstnval, "#########0.00")
                dtMain.Rows(1)(dthsn.Columns("Taxable Value").Ordinal) = Format(dttotaxamt, "#########0.00")
                dtMain.Rows(1)(dthsn.Columns("Integrated Tax Amount").Ordinal) = Format(dttoigstamt, "#########0.00")
                dtMain.Rows(1)(dthsn.Columns("Central Tax Amount").Ordinal) = Format(dttocgstamt, "#########0.00")
                dtMain.Rows(1)(dthsn.Columns("State/UT Tax Amount").Ordinal) = Format(dttosgstamt, "#########0.00")
                dtMain.Rows(1)(dthsn.Columns("Cess Amount").Ordinal) = Format(dttocessamt, "#########0.00")
            End If

        End If

    End Sub
End Module
