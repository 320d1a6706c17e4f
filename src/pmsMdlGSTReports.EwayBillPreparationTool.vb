' Builds the e-way bill detail sheet for outward sales. It reads the company's own details and
' turns the tax ledgers and tax plan structures into SQL column expressions. It then runs one
' nested Access-style query that yields rows of invoice product lines with sender and receiver,
' HSN, quantity, assessable value, tax rates and amounts, and transport details. The ledger loop
' must finish before the query text is assembled, because its expressions are spliced into the
' innermost select and summed again at each outer level. The result replaces the "EwayBill Detail"
' table in gsthsn; when pflag is set, it is also copied into dtMain from row 3 down, with counts
' and totals written to row 1.
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' bill_no is inserted as is into an IN clause, so it must already be a comma-separated list of
    ''' SQL literals. RegisterType picks parties by GSTIN: 'Register Wise' keeps parties with a
    ''' non-blank GSTIN and 'UnRegister Wise' those with a blank one. Any other value keeps parties
    ''' whose GSTIN is not null, since party.bstno = party.bstno fails only on null. The eight
    ''' category flags are applied in a fixed order further down.
    ''' </summary>
    Private Sub MRV_EWBPREPARATIONTOOL(ByVal dtMain As System.Data.DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, ByVal bill_no As String, ByVal dtMn As System.Data.DataTable, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS", Optional ByVal RegisterType As String = "Register Wise")
        ' Every runtime error is ignored and execution resumes at the next statement, so a failed
        ' query or a missing row does not stop the report. It leaves the affected variables at
        ' their prior values instead; for example, a Company table with no rows leaves every
        ' company field below at its initial value.
        On Error Resume Next
        Dim dt1 As New System.Data.DataTable
        Dim dt2 As New System.Data.DataTable
        Dim dt3 As New System.Data.DataTable
        Dim dr As System.Data.DataRow
        Dim PartyFlag As Integer
        Dim fieldindex As Integer
        Dim RecCount As Integer
        Dim InvdtCount As Integer
        Dim PardtCount As Integer
        Dim i As Integer
        Dim mrq1 As String
        Dim mydd As String
        Dim CriStr As String
        Dim CmpCriStr11 As String
        Dim H9 As String
        Dim KFMEX1 As String
        Dim PartyCode As String
        Dim struc_2 As String
        Dim NrmlPartyCode3 As String
        Dim CmpCriStr As String
        Dim CGSTAllPer As String
        Dim OnAmtAllPer As String
        Dim onamtex As String
        Dim pname1 As String
        Dim cgstext As String
        Dim sgstext As String
        Dim igstext As String
        Dim cessext As String
        Dim IgstPer As String
        Dim adlcessext As String
        Dim headcgst As String
        Dim headsgst As String
        Dim headigst As String
        Dim headcess As String
        Dim headadlcess As String
        Dim batchSelect As String = ""
        Dim batchGroup As String = ""
        Dim batchStock As String = ""
        Dim batchStock2 As String = ""
        Dim batchPlain As String = ""
        Dim tbl As New System.Data.DataTable
        Dim partycount As Double = 0
        Dim totval As Double = 0
        Dim TaxbleAmt As Double = 0
        Dim recordcount As Double = 0
        Dim totalper As Double = 0
        Dim totalamt As Double = 0
        Dim cessTotalAmt As Double = 0
        Dim drow() As System.Data.DataRow
        Dim vmq As New System.Data.DataTable
        Dim prodpercent As String = ""
        Dim prodamount As String = ""

        Dim taxPlanInfo As DataTable = New DataTable()
        Dim taxPlanStructInfo As DataTable = New DataTable()
        Dim partyInfo As DataTable = New DataTable()
        Dim companyInfo As DataTable = New DataTable()
        Dim mrc3 As DataTable = New DataTable()
        Dim mrc111 As DataTable = New DataTable()
        taxPlanInfo = pmsFillTable("Select * from taxplan", asCon)
        taxPlanStructInfo = pmsFillTable("select * from taxplanstructure", asCon)
        partyInfo = pmsFillTable("select * from Party", asCon)
        ' Only the first Company row is read. Its state code is joined to statemaster so that the
        ' state name can be printed as both From_State and Dispatch State.
        companyInfo = pmsFillTable("select Company.name,Company.bstno,Company.address1,Company.address2,Company.city,Company.pincode,Company.statecode as STCODE,statemaster.statename from Company left join statemaster on company.statecode=statemaster.statecode", asCon)

        Dim cmpStateCode As Object = 0
        Dim companyName As Object = ""
        Dim cmpAddress1 As Object = ""
        Dim cmpAddress2 As Object = ""
        Dim cmpCity As Object = ""
        Dim cmpPin As Object = ""
        Dim cmpStateName As Object = ""
        Dim cmpGstInNo As Object = ""
        ' Each company value is wrapped in single quotes with embedded quotes doubled, so it can
        ' be pasted into the query as a string literal; for example A'B Traders becomes 'A''B
        ' Traders'.
        cmpGstInNo = "'" & Replace(companyInfo.Rows(0).Item("bstno").ToString, "'", "''") & "'"
        ' The state code is kept as the raw field value and, unlike the text fields, is not
        ' quoted.
        cmpStateCode = companyInfo.Rows(0).Item("STCODE")
        companyName = "'" & Replace(companyInfo.Rows(0).Item("name").ToString, "'", "''") & "'"
        cmpAddress1 = "'" & Replace(companyInfo.Rows(0).Item("address1").ToString, "'", "''") & "'"
        cmpAddress2 = "'" & Replace(companyInfo.Rows(0).Item("address2").ToString, "'", "''") & "'"
        cmpCity = "'" & Replace(companyInfo.Rows(0).Item("city").ToString, "'", "''") & "'"
        cmpPin = "'" & Replace(companyInfo.Rows(0).Item("pincode").ToString, "'", "''") & "'"
        cmpStateName = "'" & Replace(companyInfo.Rows(0).Item("StateName").ToString, "'", "''") & "'"
        Dim zerostr As String = ""

        ' The caller's FromDate and ToDate are replaced here by P_Dt1 and P_Dt2, which the WHERE
        ' clause then uses as the inclusive invoice date range.
        FromDate = P_Dt1
        ToDate = P_Dt2

        PartyFlag = 1
        CmpCriStr11 = ""
        CriStr = ""
        RecCount = 0
        fieldindex = 0
        H9 = ""
        KFMEX1 = ""
        PartyCode = ""
        struc_2 = ""
        NrmlPartyCode3 = ""

        ' prjnm is compared after UCase here, so "pms" and "PMS" both match this Select, and
        ' nothing is set unless useCusParty is True.
        If useCusParty = True Then
            Select Case UCase(prjnm)
                Case "PMS", "TMS"
                    PartyFlag = 1
                Case "HMS"
                    fieldindex = 7
            End Select
        End If

        Dim mrsql2 As New System.Data.DataTable
        Dim mrsql3 As New System.Data.DataTable
        Dim tbl2 As New System.Data.DataTable
        Dim cpcode As New System.Data.DataTable
        Dim ncpcode As New System.Data.DataTable
        ' 08.02.2023 OPTIONS TO EXCLUDE NIL, HSN 
        Dim excludeGstCatNil As String = ""
        Dim excludeHsnNil As String = ""
        Dim excludeStr3 As String = ""
        Dim excludeStr4 As String = ""
        Dim excludeStr5 As String = ""
        Dim excludeStr6 As String = ""
        Dim excludeStr7 As String = ""
        Dim excludeStr8 As String = ""
        ' The flags are checked in this order, and a later True flag overrides an earlier one. An
        ' All flag sets excludeGstCatNil to an extra OR term, while an Hsn flag or NonOpt blanks
        ' every fragment. The fragment is ORed into the WHERE clause's category test, which
        ' otherwise admits gstProdCategory 0, 1 and null. So ExNilAll widens the result to
        ' categories 2 and 3 as well.
        If ExNilAll Then
            excludeGstCatNil = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        ' ExNilHsn clears whatever ExNilAll set, so the two together leave the category test at 0,
        ' 1 and null.
        If ExNilHsn Then
            excludeGstCatNil = ""
            excludeHsnNil = ""
            excludeStr3 = ""
            excludeStr4 = ""
            excludeStr5 = ""
            excludeStr6 = ""
            excludeStr7 = ""
            excludeStr8 = ""
        End If
        ' ExAll replaces any earlier fragment rather than adding to it; with ExNilAll and ExAll
        ' both True, only category 3 is added.
        If ExAll Then
            excludeGstCatNil = " or product.gstProdCategory=3 "
        End If
        If ExHsn Then
            excludeGstCatNil = ""
            excludeHsnNil = ""
            excludeStr3 = ""
            excludeStr4 = ""
            excludeStr5 = ""
            excludeStr6 = ""
            excludeStr7 = ""
            excludeStr8 = ""
        End If

        ' NilAll also replaces the fragment; with ExAll and NilAll both True, only category 2 ends
        ' up added.
        If NilAll Then
            excludeGstCatNil = " or product.gstProdCategory=2 "
        End If
        If NilHsn Then
            excludeGstCatNil = ""
            excludeHsnNil = ""
            excludeStr3 = ""
            excludeStr4 = ""
            excludeStr5 = ""
            excludeStr6 = ""
            excludeStr7 = ""
            excludeStr8 = ""
        End If
        ' NonGstAll is the last All flag, so when True it sets category 4 as the only added
        ' category unless NonGstHsn or NonOpt clears it.
        If NonGstAll Then
            excludeGstCatNil = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn Then
            excludeGstCatNil = ""
            excludeHsnNil = ""
            excludeStr3 = ""
            excludeStr4 = ""
            excludeStr5 = ""
            excludeStr6 = ""
            excludeStr7 = ""
            excludeStr8 = ""
        End If
        ' NonOpt is checked last, so when True it blanks every fragment regardless of the flags
        ' above.
        If NonOpt Then
            excludeGstCatNil = ""
            excludeHsnNil = ""
            excludeStr3 = ""
            excludeStr4 = ""
            excludeStr5 = ""
            excludeStr6 = ""
            excludeStr7 = ""
            excludeStr8 = ""
        End If
        ' The query is built only when prjnm is exactly "PMS"; this test is case-sensitive, unlike
        ' the Select above. For any other value, mydd is never assigned before it reaches
        ' pmsFillTable.
        If prjnm = "PMS" Then
            ' These are the default aliases for each tax kind, kept when taxplanstructure has no
            ' structure of that gsttype. The brackets let names with spaces serve as column
            ' aliases.
            Dim cgstacc As String = "[CGST]"
            Dim sgstacc As String = "[SGST]"
            Dim igstacc As String = "[IGST]"
            Dim cessacc As String = "[CESS]"
            Dim advcessacc As String = "[ADL CESS]"
            Dim pvalcount As Long = 0
            Dim pvalcountnon As Long = 0
            Dim pcashname As Long
            ' Lists each account of accounttype 20 with every percent from its taxplan rows and
            ' the gsttype of its structure. Ordering by pcode then percent keeps all rows of one
            ' pcode next to each other for the loop below.
            mrq1 = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"

            mrc111 = pmsFillTable(mrq1, asCon)
            If mrc111.Rows.Count > 0 Then
                ' pvalcount counts rows with gsttype 2 and a positive percent, and pvalcountnon
                ' counts rows with gsttype 0 and a positive percent. Both feed the rule below that
                ' decides whether a gsttype 0 ledger's ON_AMT column joins the taxable base.
                drow = mrc111.Select("gsttype=2 and percent>0")
                pvalcount = drow.Length

                drow = mrc111.Select("gsttype=0 and percent>0")
                pvalcountnon = drow.Length
                i = 0
                While i <= mrc111.Rows.Count - 1
                    ' Rows for which MR_SameLedgerAsRowBefore returns True are skipped and add no
                    ' term to any expression built in this loop.
                    If MR_SameLedgerAsRowBefore(mrc111, i) Then
                        i = i + 1
                        Continue While
                    End If
                    pname1 = mrc111.Rows(i).Item("pname").ToString
                    ' The ledger name becomes part of a column name: dots are replaced with @ and
                    ' spaces are removed. With pcode 12 and name "Out. CGST 9", the columns
                    ' referenced are [12_Out@CGST9] for the tax amount and [12_ON_AMT_Out@CGST9]
                    ' for the amount the tax was charged on.
                    pname1 = pname1.Replace(".", "@").Replace(" ", "")
                    ' Val reads the leading number of pcode, so a code with no leading digits
                    ' gives 0 and the column prefix becomes 0_.
                    pcashname = Val(mrc111.Rows(i).Item("pcode").ToString)

                    ' gsttype picks the expression a ledger's amount column is added to: 0 to
                    ' sgstext, 2 to cgstext, 1 to igstext, 4 to cessext and 3 to adlcessext. A
                    ' null gsttype adds the ledger to none of these, though it still reaches the
                    ' on-amount expressions below.
                    If Not IsDBNull(mrc111.Rows(i).Item("gsttype")) Then
                        If mrc111.Rows(i).Item("gsttype") = 0 Then
                            If sgstext = "" Then
                                ' Each term is wrapped as iif(SUM(col) is null,0,SUM(col)), so an
                                ' invoice with nothing in that ledger's column adds 0 instead of
                                ' making the whole total null. Further ledgers of the same kind
                                ' are appended with a plus sign.
                                sgstext = "iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"

                            Else
                                sgstext = sgstext & "+iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"

                            End If

                        End If
                        If mrc111.Rows(i).Item("gsttype") = 2 Then
                            If cgstext = "" Then
                                cgstext = "iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"

                            Else
                                cgstext = cgstext & "+iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"

                            End If
                        End If

                        If mrc111.Rows(i).Item("gsttype") = 1 Then
                            If igstext = "" Then
                                igstext = "iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"

                            Else
                                igstext = igstext & "+iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"

                            End If
                            ' IgstPer collects a condition that is true when any IGST ledger's sum
                            ' is positive, joined with or across ledgers.
                            If IgstPer = "" Then
                                IgstPer = "val(iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "])))>0"

                            Else
                                IgstPer = IgstPer & " or val(iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "])))>0"

                            End If
                        End If

                        If mrc111.Rows(i).Item("gsttype") = 4 Then
                            If cessext = "" Then
                                cessext = "iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"
                            Else
                                cessext = cessext & "+iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"

                            End If
                        End If
                        If mrc111.Rows(i).Item("gsttype") = 3 Then
                            If adlcessext = "" Then

                                adlcessext = "iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"
                            Else
                                adlcessext = adlcessext & "+iif(SUM([" & pcashname & "_" & pname1 & "]) is null,0,SUM([" & pcashname & "_" & pname1 & "]))"
                            End If


                        End If

                    End If
                    ' onamtex is the alias of the taxable-base column in the innermost select;
                    ' CGSTAllPer later sums that column by this name.
                    onamtex = "[ON AMT(T)]"
                    ' This branch tests CmpCriStr, not OnAmtAllPer. So while no ledger has yet
                    ' qualified for CmpCriStr, OnAmtAllPer is restarted from the current ledger
                    ' instead of being appended to.
                    If CmpCriStr = "" Then
                        OnAmtAllPer = "iif(SUM([" & pcashname & "_" & pname1 & "])is null,0,SUM([" & pcashname & "_" & pname1 & "]))"
                        If Not IsDBNull(mrc111.Rows(i).Item("gsttype")) Then
                            ' A ledger's ON_AMT column joins the taxable base when its gsttype is
                            ' 2 or 1, or when it is 0 and there is no positive type 2 ledger but
                            ' at least one positive type 0 ledger. Example: ledgers of type 2 at
                            ' 9%, type 0 at 9% and type 1 at 18% give pvalcount 1. The type 0
                            ' ledger fails this test and, with a non-zero percent, is left out, so
                            ' the base sums only the other two ON_AMT columns.
                            If mrc111.Rows(i).Item("gsttype") = 2 Or mrc111.Rows(i).Item("gsttype") = 1 Or (mrc111.Rows(i).Item("gsttype") = 0 And pvalcount = 0 And pvalcountnon >= 1) Then
                                CmpCriStr = "iif(SUM([" & pcashname & "_ON_AMT_" & pname1 & "]) is null,0,SUM([" & pcashname & "_ON_AMT_" & pname1 & "]))"
                            Else
                                ' A gsttype 0 ledger whose percent is 0 still joins the base,
                                ' whatever the two counts are.
                                If Val(mrc111.Rows(i).Item("gsttype").ToString) = 0 And Val(mrc111.Rows(i).Item("percent").ToString) = 0 Then
                                    CmpCriStr = "iif(SUM([" & pcashname & "_ON_AMT_" & pname1 & "]) is null,0,SUM([" & pcashname & "_ON_AMT_" & pname1 & "]))"
                                End If
                            End If
                        Else
                            ' A ledger with a null gsttype always joins the base.
                            CmpCriStr = "iif(SUM([" & pcashname & "_ON_AMT_" & pname1 & "]) is null,0,SUM([" & pcashname & "_ON_AMT_" & pname1 & "]))"

                        End If

                    Else

                        ' This applies the same rules as the first-ledger branch above, now
                        ' appending with a plus sign to the expressions already started.
                        OnAmtAllPer = OnAmtAllPer & "+iif(SUM([" & pcashname & "_" & pname1 & "])is null,0,SUM([" & pcashname & "_" & pname1 & "]))"
                        If Not IsDBNull(mrc111.Rows(i).Item("gsttype")) Then
                            If mrc111.Rows(i).Item("gsttype") = 2 Or mrc111.Rows(i).Item("gsttype") = 1 Or (mrc111.Rows(i).Item("gsttype") = 0 And pvalcount = 0 And pvalcountnon >= 1) Then
                                CmpCriStr = CmpCriStr & "+iif(SUM([" & pcashname & "_ON_AMT_" & pname1 & "]) is null,0,SUM([" & pcashname & "_ON_AMT_" & pname1 & "]))"
                            Else
                                If Val(mrc111.Rows(i).Item("gsttype").ToString) = 0 And Val(mrc111.Rows(i).Item("percent").ToString) = 0 Then
                                    CmpCriStr = CmpCriStr & "+iif(SUM([" & pcashname & "_ON_AMT_" & pname1 & "]) is null,0,SUM([" & pcashname & "_ON_AMT_" & pname1 & "]))"
                                End If
                            End If
                        Else
                            CmpCriStr = CmpCriStr & "+iif(SUM([" & pcashname & "_ON_AMT_" & pname1 & "]) is null,0,SUM([" & pcashname & "_ON_AMT_" & pname1 & "]))"

                        End If


                    End If
                    i = i + 1
                End While
                ' Reads the structure names for each gsttype to use as column aliases in place of
                ' the defaults. When several structures share a gsttype, the last row read sets
                ' the alias.
                mrq1 = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                mrc111 = pmsFillTable(mrq1, asCon)
                If mrc111.Rows.Count > 0 Then
                    i = 0
                    While i <= mrc111.Rows.Count - 1
                        If Not IsDBNull(mrc111.Rows(i).Item("gsttype")) Then
                            If mrc111.Rows(i).Item("gsttype") = 0 Then
                                sgstacc = "[" & mrc111.Rows(i).Item("StructureName").ToString & "]"
                            End If
                            If mrc111.Rows(i).Item("gsttype") = 2 Then
                                cgstacc = "[" & mrc111.Rows(i).Item("StructureName").ToString & "]"
                            End If
                            If mrc111.Rows(i).Item("gsttype") = 1 Then
                                igstacc = "[" & mrc111.Rows(i).Item("StructureName").ToString & "]"
                            End If
                            If mrc111.Rows(i).Item("gsttype") = 4 Then
                                cessacc = "[" & mrc111.Rows(i).Item("StructureName").ToString & "]"
                            End If
                            If mrc111.Rows(i).Item("gsttype") = 3 Then
                                advcessacc = "[" & mrc111.Rows(i).Item("StructureName").ToString & "]"
                            End If
                        End If
                        i = i + 1
                    End While
                End If
                ' A tax kind with no ledger becomes a literal 0 under its alias, and its outer
                ' total is 0. Otherwise the joined terms are parenthesised under the alias and the
                ' outer level sums that alias. Example: two type 2 ledgers A and B give
                ' (termA+termB) AS [CGST] and SUM([CGST]).
                If cgstext = "" Then
                    cgstext = "0" & " AS " & cgstacc
                    ' headcgst is a String, so the 0 is stored as the text "0" and lands in the
                    ' query as a literal zero; the same holds for the other head values below.
                    headcgst = 0
                Else
                    cgstext = "(" & cgstext & ")" & " AS " & cgstacc
                    headcgst = "SUM(" & cgstacc & ")"
                End If
                If sgstext = "" Then
                    sgstext = "0" & " AS " & sgstacc
                    headsgst = 0
                Else
                    sgstext = "(" & sgstext & ")" & " AS " & sgstacc
                    headsgst = "SUM(" & sgstacc & ")"
                End If
                If igstext = "" Then
                    igstext = "0" & " AS " & igstacc
                    headigst = 0
                Else
                    igstext = "(" & igstext & ")" & " AS " & igstacc
                    headigst = "SUM(" & igstacc & ")"
                End If
                If cessext = "" Then
                    cessext = "0" & " AS " & cessacc
                    headcess = 0
                Else
                    cessext = "(" & cessext & ")" & " AS " & cessacc
                    headcess = "SUM(" & cessacc & ")"
                End If

                If adlcessext = "" Then
                    adlcessext = "0" & " AS " & advcessacc
                    headadlcess = 0
                Else
                    adlcessext = "(" & adlcessext & ")" & " AS " & advcessacc
                    headadlcess = "SUM(" & advcessacc & ")"
                End If
                ' The qualifying on-amount terms become one column named [ON AMT(T)]. CGSTAllPer
                ' sums that column one level up to give each tax row's taxable value.
                CmpCriStr = "(" & CmpCriStr & ")" & " AS " & onamtex
                CGSTAllPer = "SUM(" & onamtex & ")"

            End If
            ' Row 7, column 1 of dtMn holds the "Yes" that fills the batch-number and expiry
            ' fragments; any other value leaves them all blank.
            If dtMn.Rows(7)(1) = "Yes" Then
                batchStock = ",Stock.batchno,stock.expdate"
                batchStock2 = ",Stock.batchno,expdate"
                batchPlain = ",batchno,expdate"
                batchSelect = ",batchno as [Batch Name],Format(expdate,'dd/MM/yyyy')  as [Batch Expiry Dt],'' as [Warranty Dt] "
                batchGroup = ",batchno,expdate "
            Else
                batchStock = ""
                batchStock2 = ""
                batchPlain = ""
                batchSelect = ""
                batchGroup = ""
            End If
            ' Both branches build the same four-level query and differ only in how invoices are
            ' chosen. When MRVJHN_GV exceeds 8000, the innermost select starts from table Temp4
            ' and joins sale on Temp4.string1 = sale.invno, with no invoice filter in the WHERE
            ' clause. Otherwise it starts from sale and keeps only the invno values in bill_no.
            If MRVJHN_GV > 8000 Then
                mydd = ""
                ' Innermost level (mrsql3): invoice product lines grouped per invoice, product and
                ' batch, with the company as sender, the receiver fields, and the ledger
                ' expressions built above. mrsql4 sums each tax plan's percents per taxname and
                ' gsttype and is joined on taxper, giving one row per line and tax kind. The next
                ' level routes each rate and amount into the column for its kind. The outer two
                ' levels fold the kinds back into one row per line, ordered by invdate, seriesname
                ' and csno.
                mydd = "Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],'Regular' as [Transaction Type *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],[Unit],[Qty],  SUM([Taxable value4 *]) AS [Assessable Value *],(sum([Rate4]) & '+' & sum([Rate4]) & '+' & SUM([IGST Rate (%)4]) & '+' & SUM([Cess Rate (%)4]) & '+' & SUM([CESS Non Advol Rate4]))as [Tax Rate (S+C+I+Cess+Cess Non Advol)],SUM([Cgst Amt (Rs)4]) AS [CGST Amount],SUM([Sgst Amt(Rs)4]) AS [SGST Amount],SUM([Igst Amt (Rs)4]) AS [IGST Amount],SUM([Cess Amt Adval (Rs)4]) AS [CESS Amount],sum([Cess Non Adval Amt (Rs)4]) as [CESS Non Advol Amount],[Others],[Total Invoice Value *] ,[Trans Mode],[Distance (Km) *],[Trans Name],[Trans ID],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type] ,seriesname,csno , invdate from(  Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],([Quantity5 *]) as [Qty],([Free Quantity5]) as [Free Quantity],[Unit],  [Gross Amount *],([Discount5]) as [Discount],SUM([Taxable Value5]) AS [Taxable value4 *],iif([Ratetype]=2 OR [Ratetype]=0 ,sum([Rate5]),0) as [Rate4],SUM([State/UT Tax5]) AS [Sgst Amt(Rs)4],SUM([Central Tax5]) AS [Cgst Amt (Rs)4],SUM([Integrated Tax5]) AS [Igst Amt (Rs)4],iif([Ratetype]=4,sum([Rate555]),0) as [Cess Rate (%)4],iif([cessperorqty]=1,SUM([Cess Amount5]),0) AS [Cess Amt Adval (Rs)4],  iif([cessperorqty]=2,SUM([Cess Non Adval Amount5]),0) AS [Cess Non Adval Amt (Rs)4],iif([Ratetype]=3,sum([Rate55]),0) as [CESS Non Advol Rate4], iif([cessperorqty]=3,SUM([State Cess Amt5]),0) AS [State Cess Adval Amt (Rs)4], iif([cessperorqty]=4,SUM([State Cess Amt5]),0) AS [State Cess Non-Adval Amt (Rs)4],([Other charges5]) as [Others],[Gross Amount *] as [Total Invoice Value *],[Ratetype],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],iif([Ratetype]=1,sum([Rate5555]),0) as [IGST Rate (%)4],seriesname,csno , invdate from(  Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],sum(saledetail.quantity) as [Quantity5 *],sum(saledetail.freequantity) as [Free Quantity5],[Unit],  sale.gross as [Gross Amount *],iif(afterbefore=2,sum(saledetail.discount),0) as [Discount5] ,0 as [Other charges5],sale.gross,sum(saledetail.netamount) as [Item Total5 *],mrsql4.GSTTYPE as [Ratetype],IIF(mrsql4.GSTTYPE=0 OR mrsql4.GSTTYPE=2,IIF(mrsql4.GSTTYPE=0,0,mrsql4.taxwprcnt)) as [Rate5],IIF(mrsql4.GSTTYPE=1,mrsql4.taxwprcnt,0) as [Rate5555],IIF(mrsql4.GSTTYPE=3,mrsql4.taxwprcnt,0) as [Rate55],IIF(mrsql4.GSTTYPE=4,mrsql4.taxwprcnt,0) as [Rate555], iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=1," & CGSTAllPer & ",0) as [Taxable Value5],iif(mrsql4.GSTTYPE=1," & headigst & ",0) as [Integrated Tax5],  iif(mrsql4.GSTTYPE=2," & headcgst & ",0) as [Central Tax5], iif(mrsql4.GSTTYPE=0," & headsgst & ",0) as [State/UT Tax5], iif(mrsql4.GSTTYPE=4," & headcess & ",0) as [Cess Amount5],iif(mrsql4.GSTTYPE=3," & headadlcess & ",0) AS [Cess Non Adval Amount5], 0 as [State Cess Amt5],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate from(  Select distinct 'Outward' AS [Supply Type *],'Supply' AS [Sub Type *],'Tax Invoice' as [Doc Type *],sale.invno as [Doc No *], Format(sale.invdate,'dd/MM/yyyy') as [Doc Date *]," & _
                    companyName & " as [From_OtherPartyName]," & _
                    cmpGstInNo & " AS [From_GSTIN *]," & _
                    cmpAddress1 & " as [From_Address1]," & _
                    cmpAddress2 & " as [From_Address2]," & _
                    cmpCity & " as [From_Place]," & _
                    cmpPin & " as [From_Pin Code *]," & _
                    cmpStateName & " as [From_State *]," & _
                    cmpStateName & " as [Dispatch State *], " & _
                    " party.pname as [To_OtherPartyName], party.bstno as [To_GSTIN *],IIf(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address1,sale.ADDRESSOFDELIVERY) as [To_Address1], " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address2,'') as [To_Address2], " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.City,sale.PLACEOFDELIVERY) as [To_Place], " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.pincode,SALE.Deliverypincode) as [To_Pin Code *],  " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [To_State *], " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [Ship To State *], " & _
                    " 0 as [SlNo *],product.pname as [Product],'' as [Description],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Unit],saledetail.rate as [Unit Price *], " & _
                    " saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, " & _
                    " product.gstProdCategory, saledetail.batchno," & CmpCriStr & "," & cgstext & "," & sgstext & "," & igstext & "," & cessext & "," & adlcessext & ",TransportMaster.transId AS [Trans ID],sale.transport as [Trans Name],IIF(sale.TransModeNo=1,'Road',IIF(sale.TransModeNo=2,'Rail',IIF(sale.TransModeNo=3,'Air',IIF(sale.TransModeNo=4,'Ship','')))) AS [Trans Mode],sale.PartyDistanceInKM as [Distance (Km) *],sale.lrno as [Trans DocNo],sale.lrdate as [Trans Date],sale.VehicleNo as [Vehicle No],iif(sale.lrno is null or sale.lrno='','','Regular') as [Vehicle Type] from ((((((((((" & _
                    " Temp4 left join sale on Temp4.string1=sale.invno) left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                    " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " & _
                    " left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on sale.DELIVERYSTATE=state1.statecode)LEFT JOIN statemaster as state2 on sale.STATECODESUPPLY=state2.statecode " & _
                    " where iif('" & Replace(RegisterType, "'", "''") & "' = 'Register Wise', party.bstno <>'',iif('" & Replace(RegisterType, "'", "''") & "' = 'UnRegister Wise',party.bstno ='',party.bstno = party.bstno)) and sale.invdate between #" & Format$(FromDate, "MM\/dd\/yyyy") & "# and #" & Format$(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & excludeGstCatNil & " " & excludeHsnNil & " " & excludeStr3 & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 " & _
                    " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName,state1.StateName,sale.gross,product.pno1, " & _
                    " Product.pname,Product.producttype,product.prodpack,product.pno ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & _
                    " saledetail.quantity,saledetail.freequantity,unit.unitname,saledetail.amount,saledetail.netamount,saledetail.discount,saledetail.rate ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY,party.address1,party.address2,party.city,party.pincode,party.email,party.phone1, " & _
                    " sale.otheradj,sale.roundedoff ,Stock.batchno,stock.expdate,sale.SUPDELIVERYISSAME,sale.ADDRESSOFDELIVERY,sale.PLACEOFDELIVERY,sale.DELIVERYSTATE,SALE.Deliverypincode,TransportMaster.transId,sale.transport,sale.TransModeNo,sale.PartyDistanceInKM,sale.lrno,sale.lrdate,sale.VehicleNo ) as mrsql3 left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from ( " & _
                    " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx, " & _
                    " taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                    " group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *], " & _
                    " [Product], [Description],[HSN *],[Unit],sale.gross,mrsql4.taxwprcnt,mrsql4.GSTTYPE,[cessperorqty] , invdate,afterbefore,[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt) " & _
                    " GROUP BY [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],[Unit],[Quantity5 *],[Free Quantity5],[Discount5], " & _
                    " [Other charges5],[Item Total5 *],[Gross Amount *],[Ratetype],seriesname,csno , invdate,[cessperorqty],[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type] order by invdate,seriesname,csno,sum([Rate5])) " & _
                    " GROUP BY  [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],[Qty],[Unit], " & _
                    " [Others],[Total Invoice Value *],seriesname,csno , invdate,[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type] order by invdate,seriesname,csno,sum([Rate4])"
            Else
                ' The Tax Rate column is sum(Rate4) twice, followed by the IGST, cess and
                ' non-advalorem cess rates, joined with plus signs. Rate4 carries only the type 2
                ' percent, because a type 0 row's Rate5 is 0. So a line at 9% type 2 and 9% type 0
                ' shows 9+9+0+0+0, and an 18% type 1 line shows 0+0+18+0+0. Taxable Value5 is
                ' filled only on type 0 and type 1 rows, so a line with both type 2 and type 0
                ' rows counts its base once.
                mydd = ""
                ' Receiver fields come from the party master when SUPDELIVERYISSAME is 1, or when
                ' it is null or 0 and the delivery address, place, state and pincode are all
                ' blank. Otherwise they come from the sale's delivery fields, with To_Address2
                ' left blank. Ship To State repeats To_State, dates are written as #MM/dd/yyyy#
                ' literals, and TransModeNo values 1 to 4 map to Road, Rail, Air and Ship, with
                ' any other value giving blank.
                mydd = "Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],'Regular' as [Transaction Type *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],[Unit],[Qty],  SUM([Taxable value4 *]) AS [Assessable Value *],(sum([Rate4]) & '+' & sum([Rate4]) & '+' & SUM([IGST Rate (%)4]) & '+' & SUM([Cess Rate (%)4]) & '+' & SUM([CESS Non Advol Rate4]))as [Tax Rate (S+C+I+Cess+Cess Non Advol)],SUM([Cgst Amt (Rs)4]) AS [CGST Amount],SUM([Sgst Amt(Rs)4]) AS [SGST Amount],SUM([Igst Amt (Rs)4]) AS [IGST Amount],SUM([Cess Amt Adval (Rs)4]) AS [CESS Amount],sum([Cess Non Adval Amt (Rs)4]) as [CESS Non Advol Amount],[Others],[Total Invoice Value *] ,[Trans Mode],[Distance (Km) *],[Trans Name],[Trans ID],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type] ,seriesname,csno , invdate from(  Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],([Quantity5 *]) as [Qty],([Free Quantity5]) as [Free Quantity],[Unit],  [Gross Amount *],([Discount5]) as [Discount],SUM([Taxable Value5]) AS [Taxable value4 *],iif([Ratetype]=2 OR [Ratetype]=0 ,sum([Rate5]),0) as [Rate4],SUM([State/UT Tax5]) AS [Sgst Amt(Rs)4],SUM([Central Tax5]) AS [Cgst Amt (Rs)4],SUM([Integrated Tax5]) AS [Igst Amt (Rs)4],iif([Ratetype]=4,sum([Rate555]),0) as [Cess Rate (%)4],iif([cessperorqty]=1,SUM([Cess Amount5]),0) AS [Cess Amt Adval (Rs)4],  iif([cessperorqty]=2,SUM([Cess Non Adval Amount5]),0) AS [Cess Non Adval Amt (Rs)4],iif([Ratetype]=3,sum([Rate55]),0) as [CESS Non Advol Rate4], iif([cessperorqty]=3,SUM([State Cess Amt5]),0) AS [State Cess Adval Amt (Rs)4], iif([cessperorqty]=4,SUM([State Cess Amt5]),0) AS [State Cess Non-Adval Amt (Rs)4],([Other charges5]) as [Others],[Gross Amount *] as [Total Invoice Value *],[Ratetype],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],iif([Ratetype]=1,sum([Rate5555]),0) as [IGST Rate (%)4],seriesname,csno , invdate from(  Select [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],sum(saledetail.quantity) as [Quantity5 *],sum(saledetail.freequantity) as [Free Quantity5],[Unit],  sale.gross as [Gross Amount *],iif(afterbefore=2,sum(saledetail.discount),0) as [Discount5] ,0 as [Other charges5],sale.gross,sum(saledetail.netamount) as [Item Total5 *],mrsql4.GSTTYPE as [Ratetype],IIF(mrsql4.GSTTYPE=0 OR mrsql4.GSTTYPE=2,IIF(mrsql4.GSTTYPE=0,0,mrsql4.taxwprcnt)) as [Rate5],IIF(mrsql4.GSTTYPE=1,mrsql4.taxwprcnt,0) as [Rate5555],IIF(mrsql4.GSTTYPE=3,mrsql4.taxwprcnt,0) as [Rate55],IIF(mrsql4.GSTTYPE=4,mrsql4.taxwprcnt,0) as [Rate555], iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=1," & CGSTAllPer & ",0) as [Taxable Value5],iif(mrsql4.GSTTYPE=1," & headigst & ",0) as [Integrated Tax5],  iif(mrsql4.GSTTYPE=2," & headcgst & ",0) as [Central Tax5], iif(mrsql4.GSTTYPE=0," & headsgst & ",0) as [State/UT Tax5], iif(mrsql4.GSTTYPE=4," & headcess & ",0) as [Cess Amount5],iif(mrsql4.GSTTYPE=3," & headadlcess & ",0) AS [Cess Non Adval Amount5], 0 as [State Cess Amt5],[cessperorqty],[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno , invdate from(  Select distinct 'Outward' AS [Supply Type *],'Supply' AS [Sub Type *],'Tax Invoice' as [Doc Type *],sale.invno as [Doc No *], Format(sale.invdate,'dd/MM/yyyy') as [Doc Date *]," & _
                    companyName & " as [From_OtherPartyName]," & _
                    cmpGstInNo & " AS [From_GSTIN *]," & _
                    cmpAddress1 & " as [From_Address1]," & _
                    cmpAddress2 & " as [From_Address2]," & _
                    cmpCity & " as [From_Place]," & _
                    cmpPin & " as [From_Pin Code *]," & _
                    cmpStateName & " as [From_State *]," & _
                    cmpStateName & " as [Dispatch State *], " & _
                    " party.pname as [To_OtherPartyName], party.bstno as [To_GSTIN *],IIf(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address1,sale.ADDRESSOFDELIVERY) as [To_Address1], " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.address2,'') as [To_Address2], " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.City,sale.PLACEOFDELIVERY) as [To_Place], " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 Or ((sale.SUPDELIVERYISSAME Is NULL Or sale.SUPDELIVERYISSAME=0) And ((sale.ADDRESSOFDELIVERY Is NULL Or sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),party.pincode,SALE.Deliverypincode) as [To_Pin Code *],  " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [To_State *], " & _
                    " iif(sale.SUPDELIVERYISSAME = 1 OR ((sale.SUPDELIVERYISSAME IS NULL or sale.SUPDELIVERYISSAME=0) AND ((sale.ADDRESSOFDELIVERY IS NULL OR sale.ADDRESSOFDELIVERY='') AND (sale.PLACEOFDELIVERY IS NULL OR sale.PLACEOFDELIVERY='') AND (sale.DELIVERYSTATE IS NULL OR sale.DELIVERYSTATE='') AND (SALE.Deliverypincode is null or SALE.Deliverypincode=''))),StateMaster.StateName,state1.StateName) as [Ship To State *], " & _
                    " 0 as [SlNo *],product.pname as [Product],'' as [Description],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Unit],saledetail.rate as [Unit Price *], " & _
                    " saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, " & _
                    " product.gstProdCategory, saledetail.batchno," & CmpCriStr & "," & cgstext & "," & sgstext & "," & igstext & "," & cessext & "," & adlcessext & ",TransportMaster.transId AS [Trans ID],sale.transport as [Trans Name],IIF(sale.TransModeNo=1,'Road',IIF(sale.TransModeNo=2,'Rail',IIF(sale.TransModeNo=3,'Air',IIF(sale.TransModeNo=4,'Ship','')))) AS [Trans Mode],sale.PartyDistanceInKM as [Distance (Km) *],sale.lrno as [Trans DocNo],sale.lrdate as [Trans Date],sale.VehicleNo as [Vehicle No],iif(sale.lrno is null or sale.lrno='','','Regular') as [Vehicle Type] from (((((((((" & _
                    " sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                    " left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos))) " & _
                    " left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno)LEFT JOIN TransportMaster on ltrim(rtrim(sale.Transport))=ltrim(rtrim(TransportMaster.Transportname)))LEFT JOIN statemaster as state1 on sale.DELIVERYSTATE=state1.statecode)LEFT JOIN statemaster as state2 on sale.STATECODESUPPLY=state2.statecode " & _
                    " where iif('" & Replace(RegisterType, "'", "''") & "' = 'Register Wise', party.bstno <>'',iif('" & Replace(RegisterType, "'", "''") & "' = 'UnRegister Wise',party.bstno ='',party.bstno = party.bstno)) and sale.invdate between #" & Format$(FromDate, "MM\/dd\/yyyy") & "# and #" & Format$(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & excludeGstCatNil & " " & excludeHsnNil & " " & excludeStr3 & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 and sale.invno in (" & bill_no & ") " & _
                    " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName,state1.StateName,sale.gross,product.pno1, " & _
                    " Product.pname,Product.producttype,product.prodpack,product.pno ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & _
                    " saledetail.quantity,saledetail.freequantity,unit.unitname,saledetail.amount,saledetail.netamount,saledetail.discount,saledetail.rate ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY,party.address1,party.address2,party.city,party.pincode,party.email,party.phone1, " & _
                    " sale.otheradj,sale.roundedoff ,Stock.batchno,stock.expdate,sale.SUPDELIVERYISSAME,sale.ADDRESSOFDELIVERY,sale.PLACEOFDELIVERY,sale.DELIVERYSTATE,SALE.Deliverypincode,TransportMaster.transId,sale.transport,sale.TransModeNo,sale.PartyDistanceInKM,sale.lrno,sale.lrdate,sale.VehicleNo ) as mrsql3 left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from ( " & _
                    " select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx, " & _
                    " taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                    " group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.taxper=mrsql4.taxname group by [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *], " & _
                    " [Product], [Description],[HSN *],[Unit],sale.gross,mrsql4.taxwprcnt,mrsql4.GSTTYPE,[cessperorqty] , invdate,afterbefore,[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type],seriesname,csno order by invdate,seriesname,csno,mrsql4.taxwprcnt) " & _
                    " GROUP BY [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],[Unit],[Quantity5 *],[Free Quantity5],[Discount5], " & _
                    " [Other charges5],[Item Total5 *],[Gross Amount *],[Ratetype],seriesname,csno , invdate,[cessperorqty],[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type] order by invdate,seriesname,csno,sum([Rate5])) " & _
                    " GROUP BY  [Supply Type *],[Sub Type *],[Doc Type *],[Doc No *],[Doc Date *],[From_OtherPartyName],[From_GSTIN *],[From_Address1],[From_Address2],[From_Place],[From_Pin Code *],[From_State *],[Dispatch State *],[To_OtherPartyName],[To_GSTIN *],[To_Address1],[To_Address2],[To_Place],[To_Pin Code *],[To_State *],[Ship To State *],[Product], [Description],[HSN *],[Qty],[Unit], " & _
                    " [Others],[Total Invoice Value *],seriesname,csno , invdate,[Trans ID],[Trans Name],[Trans Mode],[Distance (Km) *],[Trans DocNo],[Trans Date],[Vehicle No],[Vehicle Type] order by invdate,seriesname,csno,sum([Rate4])"
            End If
        End If

        tbl2.Clear()
        tbl2.Columns.Clear()
        tbl2.Dispose()
        tbl2 = New System.Data.DataTable
        ' Runs the assembled query. The column order of its outer select fixes the positions used
        ' when copying into dtMain below.
        tbl2 = pmsFillTable(mydd, asCon)
        ' The last three columns are seriesname, csno and invdate, which the outer select carries
        ' for grouping and ordering. Removing them leaves the e-way bill columns, ending with
        ' Vehicle Type.
        tbl2.Columns.RemoveAt(tbl2.Columns.Count - 1)
        tbl2.Columns.RemoveAt(tbl2.Columns.Count - 1)
        tbl2.Columns.RemoveAt(tbl2.Columns.Count - 1)
        ' Nulls are replaced by column type so that later copies and sums see values: String
        ' becomes empty, Double becomes 0, and Date becomes the fixed literal below. Columns of
        ' any other type keep DBNull.
        For Each row As DataRow In tbl2.Rows
            For Each column As DataColumn In tbl2.Columns
                If column.DataType Is GetType(System.String) AndAlso IsDBNull(row(column)) Then
                    row(column) = String.Empty
                ElseIf column.DataType Is GetType(System.Double) AndAlso IsDBNull(row(column)) Then
                    row(column) = 0
                ElseIf column.DataType Is GetType(Date) AndAlso IsDBNull(row(column)) Then
                    row(column) = #1/1/2001#
                End If

            Next
        Next

        ' Any earlier "EwayBill Detail" table is removed first, because a DataSet cannot hold two
        ' tables with the same name in the same namespace.
        If gsthsn.Tables.Contains("EwayBill Detail") Then
            gsthsn.Tables.Remove("EwayBill Detail")
        End If
        tbl2.TableName = "EwayBill Detail"
        gsthsn.Tables.Add(tbl2)
        ' With pflag set, the result is also laid out in dtMain. Detail rows start at row 3, row 1
        ' receives the summary figures, and rows 0 to 2 are otherwise not written here.
        If pflag = True Then
            ' One blank row is added before the loop. The While below then adds rows only until
            ' row r+3 exists, so nothing is added if dtMain is already long enough.
            dr = dtMain.NewRow()
            dtMain.Rows.Add(dr)
            tbl2.Dispose()
            tbl2 = New System.Data.DataTable
            If gsthsn.Tables.Contains("EwayBill Detail") Then
                tbl2 = gsthsn.Tables("EwayBill Detail")
                ' Each tbl2 row r lands in dtMain row r+3; a result of 5 rows leaves dtMain with
                ' at least 8 rows.
                For r As Integer = 0 To tbl2.Rows.Count - 1
                    While dtMain.Rows.Count <= r + 3
                        dr = dtMain.NewRow()
                        dtMain.Rows.Add(dr)
                    End While
                    ' Columns are matched by position, not by name, so dtMain's leading columns
                    ' must follow tbl2's order. Under Resume Next, an index beyond dtMain's width
                    ' fails without stopping the loop.
                    For cI As Integer = 0 To tbl2.Columns.Count - 1
                        dtMain.Rows(r + 3)(cI) = tbl2.Rows(r)(cI)
                        If tbl2.Columns(cI).ColumnName = "Total Invoice Value *" Or tbl2.Columns(cI).ColumnName = "Assessable Value *" Or tbl2.Columns(cI).ColumnName = "CESS Amount" Then
                            ' Val reads the copied text, and the pattern gives two decimals with
                            ' no thousands separators; for example 1180.5 becomes 1180.50 and
                            ' 0.456 becomes 0.46.
                            dtMain.Rows(r + 3)(cI) = Format(Val(dtMain.Rows(r + 3)(cI).ToString), "########0.00")
                        End If

                    Next
                Next
            End If
            ' Counts distinct receivers by To_GSTIN. Since nulls were turned into empty strings
            ' above, all rows with a blank GSTIN count as one receiver.
            tbl = tbl2.DefaultView.ToTable(True, "To_GSTIN *")
            PardtCount = tbl.Rows.Count
            tbl.Dispose()
            tbl = New System.Data.DataTable
            ' Counts distinct document numbers to give the invoice count.
            tbl = tbl2.DefaultView.ToTable(True, "Doc No *")
            InvdtCount = tbl.Rows.Count
            tbl.Dispose()
            tbl = New System.Data.DataTable
            ' The invoice total repeats on every line of an invoice, so it is summed over distinct
            ' pairs of Doc No and value. An invoice with three lines and a gross of 1180 therefore
            ' adds 1180 once, not 3540.
            tbl = tbl2.DefaultView.ToTable(True, "Doc No *", "Total Invoice Value *")

            totval = Val(tbl.Compute("sum([Total Invoice Value *])", "").ToString)
            ' Assessable value and cess are per-line amounts, so they are summed over every row of
            ' tbl2. Val turns the null sum of an empty table into 0.
            TaxbleAmt = Val(tbl2.Compute("sum([Assessable Value *])", "").ToString)
            cessTotalAmt = Val(tbl2.Compute("sum([CESS Amount])", "").ToString)

            ' Writes the summary cells in row 1: column 0 holds receivers, column 2 invoices,
            ' column 4 the invoice total, column 11 the assessable value and column 12 the cess,
            ' with the money columns formatted to two decimals.
            dtMain.Rows(1)(0) = PardtCount
            dtMain.Rows(1)(2) = InvdtCount
            dtMain.Rows(1)(4) = Format(totval, "########0.00")
            dtMain.Rows(1)(11) = Format(TaxbleAmt, "########0.00")
            dtMain.Rows(1)(12) = Format(cessTotalAmt, "########0.00")

        End If
    End Sub



End Module
