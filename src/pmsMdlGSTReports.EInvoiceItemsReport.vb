' Builds the item-level table of an e-invoice export for the chosen sale invoices by composing one
' nested Access SQL query, running it through pmsFillTable and tidying the result. It first reads
' the tax ledgers in Party and turns them into SUM expressions over per-ledger columns named from
' each ledger's code and name. These are split by gsttype into CGST, SGST, IGST, cess,
' additional-cess and taxable-amount groups. The expressions feed the innermost query, and three
' outer query levels regroup rows until each invoice item carries one taxable value, one rate and
' one amount per tax kind. The table is stored as "eInvoiceItems Detail" in the gsthsn DataSet;
' when pflag is set it is also copied into dtMain from its fourth row, with totals on its second
' row.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.ControlChars
Imports CrystalDecisions.CrystalReports.Engine

Imports System.IO.Compression
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' A query is built only when prjnm equals "PMS" exactly, and FromDate and ToDate are
    ''' overwritten before use. bill_no is placed inside an SQL IN list, so it has to hold one or
    ''' more comma-separated invoice numbers written as SQL literals.
    ''' </summary>
    Private Sub MRV_EINVOICINGITEMSREPORT(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, ByVal bill_no As String, ByVal dtMn As DataTable, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")

        ' With On Error Resume Next any runtime error, such as a missing Company row, an absent
        ' column or a failed query, moves on to the next statement, so later steps can run on
        ' empty tables or on the defaults assigned here.
        On Error Resume Next

        Dim dtMainTemp As New DataTable
        Dim gsthsnTbl As New DataTable
        Dim hsntemp As New DataTable
        Dim Dr1 As DataRow

        Dim rcount As Integer
        Dim ty As Integer
        Dim taxtypesql As String
        Dim sqlstr As String

        Dim cgstcolumnname As String
        Dim sgstcolumnname As String
        Dim igstcolumnname As String
        Dim cessColumnName As String
        Dim adlcessColumnName As String
        Dim onAmtColumnsum As String
        Dim cgstcolumnsum As String
        Dim sgstcolumnsum As String
        Dim igstcolumnsum As String
        Dim cessColumnsum As String
        Dim adlcessColumnsum As String

        Dim cgstcolumncheck As String
        Dim sgstcolumncheck As String
        Dim igstcolumncheck As String
        Dim cessColumncheck As String
        Dim adlcessColumncheck As String

        Dim igstcheck As String
        Dim partyleg As String
        Dim cessOnColumnName As String
        Dim cessOnColumnSum As String
        Dim cessOnColumncheck As String

        Dim vl As Long
        Dim vl1 As Long
        Dim vl2 As Long
        Dim invItemSeql As String = ""
        Dim typestatus As String = ""
        Dim batchTblStr As String = ""
        Dim batchTblStr2a As String = ""
        Dim batchTblStr2b As String = ""

        Dim dtInv As New DataTable
        Dim invval As Double = 0
        Dim invoicevalue As Double = 0
        Dim taxablevalueTotal As Double = 0
        Dim itmvalue As Double = 0
        Dim sumvalue As Double = 0
        Dim je1 As Double = 0
        Dim cessamtTotal As Double = 0
        Dim rwop As DataRow()
        Dim dsstate As New DataTable

        Dim invival As String = ""
        Dim statestr As String = ""

        '********************************************FOR SALE*************************************   
        Dim TaxplnTable, TaxplnStructureTable, Partytbl, dsComp, catdt, taxtypedt As New DataTable
        Dim statecodeCompany As Object
        Dim Company As Object
        Dim buildingComp As Object

        Dim StrComp As Object
        Dim Cityname As Object
        Dim pincode As Object
        Dim StateName As Object
        TaxplnTable = pmsFillTable("Select * from taxplan", asCon)
        TaxplnStructureTable = pmsFillTable("select * from taxplanstructure", asCon)
        Partytbl = pmsFillTable("select * from Party", asCon)
        ' The left join to statemaster adds the state name for the company's state code and keeps
        ' the company row even when no state matches.
        dsComp = pmsFillTable("select Company.name,Company.address1,Company.address2,Company.city,Company.pincode,Company.statecode as STCODE,statemaster.statename from Company left join statemaster on company.statecode=statemaster.statecode", asCon)
        statecodeCompany = 0
        Company = ""
        buildingComp = ""

        StrComp = ""
        Cityname = ""
        pincode = ""
        StateName = ""
        ' Only the first Company row is read; each text field is wrapped in single quotes, the
        ' form of an Access SQL text literal, while the state code is kept as it is.
        statecodeCompany = dsComp.Rows(0).Item("STCODE")
        Company = "'" & dsComp.Rows(0).Item("name") & "'"
        buildingComp = "'" & dsComp.Rows(0).Item("address1") & "'"
        StrComp = "'" & dsComp.Rows(0).Item("address2") & "'"
        Cityname = "'" & dsComp.Rows(0).Item("city") & "'"
        pincode = "'" & dsComp.Rows(0).Item("pincode") & "'"
        StateName = "'" & dsComp.Rows(0).Item("StateName") & "'"
        Dim stcodepur As String = ""
        Dim fstr As String
        Dim tstr As String
        Dim newfstr As String
        Dim todatestr As String
        '******************************************************************************"
        Dim docstr, maindateStr As String
        Dim acc_name As String

        ' The date arguments are replaced by the module-level P_Dt1 and P_Dt2, so the range used
        ' in the WHERE clause is those values rather than what the caller passed.
        FromDate = P_Dt1
        ToDate = P_Dt2

        ''FOR PMS & HMS START'

        Dim pmmflag As Integer = 1
        docstr = ""
        maindateStr = ""
        rcount = 0
        Dim hmmflag As Integer = 0
        fstr = ""
        tstr = ""
        newfstr = ""
        todatestr = ""
        acc_name = ""


        ' pmmflag starts at 1 and hmmflag at 0; with useCusParty, prjnm "HMS" in any letter case
        ' sets hmmflag to 7, while "PMS" or "TMS" leave pmmflag at 1.
        If useCusParty = True Then
            If UCase(prjnm) = "PMS" Or UCase(prjnm) = "TMS" Then
                pmmflag = 1
            Else
                If UCase(prjnm) = "HMS" Then
                    hmmflag = 7
                End If
            End If
        End If

        ''FOR PMS & HMS END'

        Dim dtInvoice As New DataTable
        Dim dtInvoiceItem As New DataTable
        Dim dtFinal As New DataTable
        Dim dtCN As New DataTable
        Dim dtRN As New DataTable

        Dim condstr As String = ""
        Dim hsnstr1 As String = ""
        Dim hsnstr2 As String = ""
        Dim hsnstr3 As String = ""
        Dim hsnstr4 As String = ""
        Dim hsnstr5 As String = ""
        Dim hsnstr6 As String = ""
        Dim hsnstr7 As String = ""

        ' Each flag that is True replaces condstr outright, so when several are True the last one
        ' checked wins; NonOpt, checked last, clears condstr and every hsnstr variable. Example:
        ' ExNilAll and NilAll both True leave only the category-2 clause.
        If ExNilAll = True Then
            condstr = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn = True Then
            condstr = "" : hsnstr1 = "" : hsnstr2 = "" : hsnstr3 = "" : hsnstr4 = "" : hsnstr5 = "" : hsnstr6 = "" : hsnstr7 = ""
        End If
        If ExAll = True Then
            condstr = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            condstr = "" : hsnstr1 = "" : hsnstr2 = "" : hsnstr3 = "" : hsnstr4 = "" : hsnstr5 = "" : hsnstr6 = "" : hsnstr7 = ""
        End If
        If NilAll = True Then
            condstr = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            condstr = "" : hsnstr1 = "" : hsnstr2 = "" : hsnstr3 = "" : hsnstr4 = "" : hsnstr5 = "" : hsnstr6 = "" : hsnstr7 = ""
        End If
        If NonGstAll = True Then
            condstr = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            condstr = "" : hsnstr1 = "" : hsnstr2 = "" : hsnstr3 = "" : hsnstr4 = "" : hsnstr5 = "" : hsnstr6 = "" : hsnstr7 = ""
        End If
        If NonOpt = True Then
            condstr = "" : hsnstr1 = "" : hsnstr2 = "" : hsnstr3 = "" : hsnstr4 = "" : hsnstr5 = "" : hsnstr6 = "" : hsnstr7 = ""
        End If

        ' This comparison is exact, unlike the UCase tests above, so "pms" in lower case builds no
        ' query and sqlstr keeps no assigned value.
        If prjnm = "PMS" Then
            cgstcolumnname = "[CGST]"
            sgstcolumnname = "[SGST]"
            igstcolumnname = "[IGST]"
            cessColumnName = "[CESS]"
            adlcessColumnName = "[ADL CESS]"
            ' vl1 and vl2 count CGST-type (gsttype 2) and SGST-type (gsttype 0) ledgers with a
            ' positive percent; together they decide below whether SGST ledgers add to the
            ' taxable-amount sum.
            vl1 = 0 : vl2 = 0

            ' Lists tax ledgers (party accounttype 20) with their tax plan percents and structure
            ' gsttype, ordered by pcode and percent so that all rows of one ledger sit next to
            ' each other; a ledger with several percents yields several rows.
            taxtypesql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
            taxtypedt = pmsFillTable(taxtypesql, asCon)
            If taxtypedt.Rows.Count > 0 Then
                rwop = taxtypedt.Select("gsttype=2 and percent>0")
                vl1 = rwop.Length
                rwop = taxtypedt.Select("gsttype=0 and percent>0")
                vl2 = rwop.Length
                For ty = 0 To taxtypedt.Rows.Count - 1
                    ' Rows that MR_SameLedgerAsRowBefore reports as matching the preceding row are
                    ' skipped; the ordering makes repeated rows of one ledger adjacent, which is
                    ' what lets a previous-row check stop a ledger from adding its column twice.
                    If MR_SameLedgerAsRowBefore(taxtypedt, ty) Then Continue For
                    ' Column names are pcode, an underscore, then the ledger name with dots turned
                    ' into "@" and spaces removed; pcode 12 with name "Out. CGST 9" gives
                    ' [12_Out@CGST9] for the tax amount and [12_ON_AMT_Out@CGST9] for its base
                    ' amount.
                    partyleg = taxtypedt.Rows(ty).Item("pname").ToString : partyleg = partyleg.Replace(".", "@").Replace(" ", "")
                    ' Val reads the leading number of pcode, so a code with no leading digits
                    ' gives 0 and produces names starting with "0_".
                    vl = Val(taxtypedt.Rows(ty).Item("pcode").ToString)
                    If Not IsDBNull(taxtypedt.Rows(ty).Item("gsttype")) Then
                        ' gsttype 0 feeds SGST, 2 CGST, 1 IGST, 4 cess and 3 additional cess; a
                        ' ledger whose gsttype is null adds to none of these five sums.
                        If taxtypedt.Rows(ty).Item("gsttype") = 0 Then
                            ' These String variables start as Nothing, which VB compares equal to
                            ' "", so the first ledger of a kind starts the expression and later
                            ' ones are appended with "+". Each SUM is wrapped in iif(... is
                            ' null,0,...) because an Access SUM with no non-null values returns
                            ' Null, which would turn the whole addition Null.
                            If sgstcolumnsum = "" Then
                                sgstcolumnsum = "iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            Else
                                sgstcolumnsum = sgstcolumnsum & "+iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            End If
                        End If
                        If taxtypedt.Rows(ty).Item("gsttype") = 2 Then
                            If cgstcolumnsum = "" Then
                                cgstcolumnsum = "iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            Else
                                cgstcolumnsum = cgstcolumnsum & "+iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            End If
                        End If
                        If taxtypedt.Rows(ty).Item("gsttype") = 1 Then
                            If igstcolumnsum = "" Then
                                igstcolumnsum = "iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            Else
                                igstcolumnsum = igstcolumnsum & "+iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            End If
                            ' igstcheck grows into an OR of positive-IGST tests, one per IGST
                            ' ledger, e.g. two ledgers give "val(...)>0 or val(...)>0".
                            If igstcheck = "" Then
                                igstcheck = "val(iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "])))>0"
                            Else
                                igstcheck = igstcheck & " or val(iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "])))>0"
                            End If
                        End If
                        If taxtypedt.Rows(ty).Item("gsttype") = 4 Then
                            If cessColumnsum = "" Then
                                cessColumnsum = "iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            Else
                                cessColumnsum = cessColumnsum & "+iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            End If
                        End If
                        If taxtypedt.Rows(ty).Item("gsttype") = 3 Then
                            If adlcessColumnsum = "" Then
                                adlcessColumnsum = "iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            Else
                                adlcessColumnsum = adlcessColumnsum & "+iif(SUM([" & vl & "_" & partyleg & "]) is null,0,SUM([" & vl & "_" & partyleg & "]))"
                            End If
                        End If
                    End If

                    ' Decides which ledgers' ON_AMT columns count as taxable value. CGST and IGST
                    ' ledgers always count, and so do ledgers with no gsttype. An SGST ledger
                    ' counts only when no positive CGST ledger exists but a positive SGST one
                    ' does, or when its own percent is 0. When both CGST and SGST ledgers exist,
                    ' the base therefore comes from the CGST side alone.
                    cessOnColumnName = "[ON AMT(T)]"
                    ' While cessOnColumnSum is still empty, onAmtColumnsum is restarted with the
                    ' current ledger instead of appended; once a first ON_AMT term exists, both
                    ' strings grow by "+" terms.
                    If cessOnColumnSum = "" Then
                        onAmtColumnsum = "iif(SUM([" & vl & "_" & partyleg & "])is null,0,SUM([" & vl & "_" & partyleg & "]))"
                        If Not IsDBNull(taxtypedt.Rows(ty).Item("gsttype")) Then
                            If taxtypedt.Rows(ty).Item("gsttype") = 2 Or taxtypedt.Rows(ty).Item("gsttype") = 1 Or (taxtypedt.Rows(ty).Item("gsttype") = 0 And vl1 = 0 And vl2 >= 1) Then
                                cessOnColumnSum = "iif(SUM([" & vl & "_ON_AMT_" & partyleg & "]) is null,0,SUM([" & vl & "_ON_AMT_" & partyleg & "]))"
                            Else
                                ' Example: an SGST ledger with percent 0 still adds its ON_AMT
                                ' column when a positive CGST ledger exists, whereas a cess or
                                ' additional-cess ledger (gsttype 4 or 3) reaches this test and
                                ' adds nothing.
                                If Val(taxtypedt.Rows(ty).Item("gsttype").ToString) = 0 And Val(taxtypedt.Rows(ty).Item("percent").ToString) = 0 Then
                                    cessOnColumnSum = "iif(SUM([" & vl & "_ON_AMT_" & partyleg & "]) is null,0,SUM([" & vl & "_ON_AMT_" & partyleg & "]))"
                                End If
                            End If
                        Else
                            cessOnColumnSum = "iif(SUM([" & vl & "_ON_AMT_" & partyleg & "]) is null,0,SUM([" & vl & "_ON_AMT_" & partyleg & "]))"
                        End If
                    Else
                        onAmtColumnsum = onAmtColumnsum & "+iif(SUM([" & vl & "_" & partyleg & "])is null,0,SUM([" & vl & "_" & partyleg & "]))"
                        If Not IsDBNull(taxtypedt.Rows(ty).Item("gsttype")) Then
                            If taxtypedt.Rows(ty).Item("gsttype") = 2 Or taxtypedt.Rows(ty).Item("gsttype") = 1 Or (taxtypedt.Rows(ty).Item("gsttype") = 0 And vl1 = 0 And vl2 >= 1) Then
                                cessOnColumnSum = cessOnColumnSum & "+iif(SUM([" & vl & "_ON_AMT_" & partyleg & "]) is null,0,SUM([" & vl & "_ON_AMT_" & partyleg & "]))"
                            Else
                                If Val(taxtypedt.Rows(ty).Item("gsttype").ToString) = 0 And Val(taxtypedt.Rows(ty).Item("percent").ToString) = 0 Then
                                    cessOnColumnSum = cessOnColumnSum & "+iif(SUM([" & vl & "_ON_AMT_" & partyleg & "]) is null,0,SUM([" & vl & "_ON_AMT_" & partyleg & "]))"
                                End If
                            End If
                        Else
                            cessOnColumnSum = cessOnColumnSum & "+iif(SUM([" & vl & "_ON_AMT_" & partyleg & "]) is null,0,SUM([" & vl & "_ON_AMT_" & partyleg & "]))"
                        End If
                    End If
                Next

                ' Structure names replace the default aliases such as [CGST], so each summed
                ' column is named after its structure; when several structures share a gsttype,
                ' the last row read sets the name.
                taxtypesql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                taxtypedt = pmsFillTable(taxtypesql, asCon)
                If taxtypedt.Rows.Count > 0 Then
                    For ty = 0 To taxtypedt.Rows.Count - 1
                        If Not IsDBNull(taxtypedt.Rows(ty).Item("gsttype")) Then
                            If taxtypedt.Rows(ty).Item("gsttype") = 0 Then
                                sgstcolumnname = "[" & taxtypedt.Rows(ty).Item("StructureName").ToString() & "]"
                            End If
                            If taxtypedt.Rows(ty).Item("gsttype") = 2 Then
                                cgstcolumnname = "[" & taxtypedt.Rows(ty).Item("StructureName").ToString() & "]"
                            End If
                            If taxtypedt.Rows(ty).Item("gsttype") = 1 Then
                                igstcolumnname = "[" & taxtypedt.Rows(ty).Item("StructureName").ToString() & "]"
                            End If
                            If taxtypedt.Rows(ty).Item("gsttype") = 4 Then
                                cessColumnName = "[" & taxtypedt.Rows(ty).Item("StructureName").ToString() & "]"
                            End If
                            If taxtypedt.Rows(ty).Item("gsttype") = 3 Then
                                adlcessColumnName = "[" & taxtypedt.Rows(ty).Item("StructureName").ToString() & "]"
                            End If
                        End If
                    Next
                End If

                ' A kind with no ledger becomes a literal 0 column and a 0 check; otherwise the
                ' sum is parenthesised and aliased, and the check becomes SUM of that alias for
                ' the next query level. Example: one CGST ledger gives "(iif(SUM([12_...]) is
                ' null,0,SUM([12_...]))) AS [CGST]" and the check "SUM([CGST])".
                If cgstcolumnsum = "" Then
                    cgstcolumnsum = "0 AS " & cgstcolumnname
                    cgstcolumncheck = CStr(0)
                Else
                    cgstcolumnsum = "(" & cgstcolumnsum & ") AS " & cgstcolumnname
                    cgstcolumncheck = "SUM(" & cgstcolumnname & ")"
                End If
                If sgstcolumnsum = "" Then
                    sgstcolumnsum = "0 AS " & sgstcolumnname
                    sgstcolumncheck = CStr(0)
                Else
                    sgstcolumnsum = "(" & sgstcolumnsum & ") AS " & sgstcolumnname
                    sgstcolumncheck = "SUM(" & sgstcolumnname & ")"
                End If


                If igstcolumnsum = "" Then
                    igstcolumnsum = "0 AS " & igstcolumnname
                    igstcolumncheck = CStr(0)
                Else
                    igstcolumnsum = "(" & igstcolumnsum & ") AS " & igstcolumnname
                    igstcolumncheck = "SUM(" & igstcolumnname & ")"
                End If

                If cessColumnsum = "" Then
                    cessColumnsum = "0 AS " & cessColumnName
                    cessColumncheck = CStr(0)
                Else
                    cessColumnsum = "(" & cessColumnsum & ") AS " & cessColumnName
                    cessColumncheck = "SUM(" & cessColumnName & ")"
                End If

                If adlcessColumnsum = "" Then
                    adlcessColumnsum = "0 AS " & adlcessColumnName
                    adlcessColumncheck = CStr(0)
                Else
                    adlcessColumnsum = "(" & adlcessColumnsum & ") AS " & adlcessColumnName
                    adlcessColumncheck = "SUM(" & adlcessColumnName & ")"
                End If


                ' The base-amount sum is always aliased [ON AMT(T)], and its check SUM([ON
                ' AMT(T)]) becomes [Taxable Value5] at the next level.
                cessOnColumnSum = "(" & cessOnColumnSum & ") AS " & cessOnColumnName
                cessOnColumncheck = "SUM(" & cessOnColumnName & ")"
            End If

            ' When column 1 of dtMn row index 7 holds "Yes", batch number and expiry are carried
            ' through every query level; invItemSeql formats the expiry as dd/MM/yyyy and adds an
            ' empty warranty column.
            If dtMn.Rows(7).Item(1) = "Yes" Then
                batchTblStr = ",Stock.batchno,stock.expdate"
                batchTblStr2a = ",Stock.batchno,expdate"
                batchTblStr2b = ",batchno,expdate"
                invItemSeql = ",batchno as [Batch Name],Format(expdate,'dd/MM/yyyy')  as [Batch Expiry Dt],'' as [Warranty Dt] "
                typestatus = ",batchno,expdate "
            Else
                batchTblStr = ""
                batchTblStr2a = ""
                batchTblStr2b = ""
                invItemSeql = ""
                typestatus = ""
            End If
            ' The innermost query (mrsql3) keeps invoices listed in bill_no, dated in the range
            ' written as #MM/dd/yyyy# Access literals, with a non-empty party bstno and a
            ' sale-detail quantity above 0. It joins on taxper to mrsql4, which totals tax plan
            ' percents per tax name and gsttype and takes TAXINQTY for gsttype 3. There,
            ' cessperorqty is 1 for a gsttype 4 plan with a nonzero percent and 2 for a gsttype 3
            ' plan with zero percent and nonzero TAXINQTY, else 0; it routes cess amounts to the
            ' adval or non-adval columns.
            sqlstr = ""
            ' The join gives each sale-detail line one row per tax kind. The next level keeps only
            ' the amount of that row's kind, the level above merges rows by Ratetype and
            ' cessperorqty, and the outer level sums to one row per item. Example: a tax name with
            ' CGST 9 and SGST 9 gives two rows; Ratetype maps SGST's 0 to 2, so they merge with
            ' Rate 18. Only the SGST row carries the taxable value, so it is counted once.
            sqlstr = "Select [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *]," & _
                "[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code],[Quantity *]," & _
                "[Free Quantity],[Unit *],[Unit Price *]," & _
                "  [Gross Amount *],[Discount],[Pre Tax Value]," & _
                "SUM([Taxable value4 *]) AS [Taxable value *]," & _
                "sum([Rate4]) as [Rate]," & _
                "SUM([Sgst Amt(Rs)4]) AS [Sgst Amt(Rs)]," & _
                "SUM([Cgst Amt (Rs)4]) AS [Cgst Amt (Rs)]," & _
                "SUM([Igst Amt (Rs)4]) AS [Igst Amt (Rs)]," & _
                "sum([Cess Rate (%)4]) as [Cess Rate (%)]," & _
                "SUM([Cess Amt Adval (Rs)4]) AS [Cess Amt Adval (Rs)]," & _
                "sum([Cess Non Adval Amt (Rs)4]) as [Cess Non Adval Amt (Rs)]," & _
                "sum([State Cess Rate (%)4]) as [State Cess Rate (%)]," & _
                "sum([State Cess Adval Amt (Rs)4]) as [State Cess Adval Amt (Rs)]," & _
                " SUM([State Cess Non-Adval Amt (Rs)4]) AS [State Cess Non-Adval Amt (Rs)]," & _
                "[Other charges]," & _
                "[Item Total *] " & invItemSeql & " ,seriesname,csno , invdate from( " & _
                " Select [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *]," & _
                "[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code]," & _
                "([Quantity5 *]) as [Quantity *]," & _
                "([Free Quantity5]) as [Free Quantity]," & _
                "[Unit *],[Unit Price *]," & _
                "  [Gross Amount *],([Discount5]) as [Discount],0 AS [Pre Tax Value]," & _
                "SUM([Taxable Value5]) AS [Taxable value4 *]," & _
                "iif([Ratetype]=2 OR [Ratetype]=1,sum([Rate5]),0) as [Rate4]," & _
                "SUM([State/UT Tax5]) AS [Sgst Amt(Rs)4]," & _
                "SUM([Central Tax5]) AS [Cgst Amt (Rs)4]," & _
                "SUM([Integrated Tax5]) AS [Igst Amt (Rs)4]," & _
                "iif([Ratetype]=4,sum([Rate5]),0) as [Cess Rate (%)4],iif([Ratetype]=3,sum([Rate5]),0) as [Cess Non Adval Rate4]," & _
                "iif([cessperorqty]=1,SUM([Cess Amount5]),0) AS [Cess Amt Adval (Rs)4]," & _
                "iif([cessperorqty]=2,SUM([Cess Non Adval Amount5]),0) AS [Cess Non Adval Amt (Rs)4]," & _
                "0 as [State Cess Rate (%)4]," & _
                " iif([cessperorqty]=3,SUM([State Cess Amt5]),0) AS [State Cess Adval Amt (Rs)4]," & _
                " iif([cessperorqty]=4,SUM([State Cess Amt5]),0) AS [State Cess Non-Adval Amt (Rs)4]," & _
                "([Other charges5]) as [Other charges]," & _
                "([Item Total5 *]) as [Item Total *] " & batchTblStr2b & ",[Ratetype],[cessperorqty],seriesname,csno , invdate from(" & _
              " Select [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *]," & _
              "[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code]," & _
              "sum(saledetail.quantity) as [Quantity5 *]," & _
              "sum(saledetail.freequantity) as [Free Quantity5]," & _
              "[Unit *],[Unit Price *]," & _
              "  sum(saledetail.amount) as [Gross Amount *],sum(saledetail.discount) as [Discount5] ,0 as [Other charges5],sum(saledetail.netamount) as [Item Total5 *]," & _
              "iif(mrsql4.GSTTYPE=0,2,mrsql4.GSTTYPE) as [Ratetype],mrsql4.taxwprcnt as [Rate5], iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=1 or mrsql4.GSTTYPE is null ," & cessOnColumncheck & ",0) as [Taxable Value5]," & _
              "iif(mrsql4.GSTTYPE=1," & igstcolumncheck & ",0) as [Integrated Tax5], iif(mrsql4.GSTTYPE=2," & cgstcolumncheck & ",0) as [Central Tax5], iif(mrsql4.GSTTYPE=0," & sgstcolumncheck & ",0) as [State/UT Tax5], iif(mrsql4.GSTTYPE=4," & cessColumncheck & ",0) as [Cess Amount5],iif(mrsql4.GSTTYPE=3," & adlcessColumncheck & ",0) AS [Cess Non Adval Amount5], 0 as [State Cess Amt5] " & batchTblStr2a & ",[cessperorqty],seriesname,csno , invdate from(" & _
              "  Select distinct 'Tax Invoice' as [Document Type *],sale.invno as [Document Number *], Format(sale.invdate,'dd/MM/yyyy') as [Document Date (DD/MM/YYYY) *],0 as [SlNo *],product.pname as [Product Description],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN code *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Unit *],Format(saledetail.rate,'0.00') as [Unit Price *],  saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off]," & _
              "Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno," & cessOnColumnSum & "," & cgstcolumnsum & "," & sgstcolumnsum & "," & igstcolumnsum & "," & cessColumnsum & "," & adlcessColumnsum & " from (((((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno where party.bstno <>'' and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND saledetail.quantity > 0 and sale.invno in (" & bill_no & ") " & _
               " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE, " & _
               " StateMaster.StateName, sale.gross,product.pno1, " & _
               " Product.pname,Product.producttype,product.prodpack,product.pno ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno, " & _
               " saledetail.quantity,saledetail.freequantity,unit.unitname,saledetail.amount,saledetail.netamount,saledetail.discount,saledetail.rate , " & _
               " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY," & _
               "party.address1,party.address2,party.city,party.pincode,party.email,party.phone1,sale.otheradj,sale.roundedoff ,Stock.batchno,stock.expdate " & _
               ") as mrsql3 " & _
               " left join (" & _
                "select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from (" & _
                "  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx,  taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,GSTTYPE,afterbefore,[cessperorqty]" & _
                ") as mrsql4 on mrsql3.taxper=mrsql4.taxname" & _
            " group by [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *],[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code],[Unit *],[Unit Price *],mrsql4.taxwprcnt,mrsql4.GSTTYPE,[cessperorqty] , invdate,afterbefore " & batchTblStr2a & ",seriesname,csno" & _
                " order by invdate,seriesname,csno,mrsql4.taxwprcnt) " & _
                " GROUP BY [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *],[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code],[Unit *],[Unit Price *],[Quantity5 *],[Free Quantity5],[Discount5],[Other charges5],[Item Total5 *],[Gross Amount *],[Ratetype],seriesname,csno , invdate,[cessperorqty] " & batchTblStr2b & " order by invdate,seriesname,csno,sum([Rate5]))  GROUP BY  [Document Type *],[Document Number *], [Document Date (DD/MM/YYYY) *]," & _
                "[SlNo *],[Product Description], [Is_Service *],[HSN code *],[Bar code]," & _
                "[Quantity *], [Free Quantity]," & _
                "[Unit *],[Unit Price *]," & _
                "  [Gross Amount *],[Discount],[Pre Tax Value],[Other charges],[Item Total *],seriesname,csno , invdate " & typestatus & " order by invdate,seriesname,csno,sum([Rate4])"
        End If

        ' dtFinal is replaced by a fresh table filled from the query, after the earlier empty
        ' instance is cleared and disposed.
        dtFinal.Clear()
        dtFinal.Columns.Clear()
        dtFinal.Dispose()
        dtFinal = New DataTable
        dtFinal = pmsFillTable(sqlstr, asCon)
        ' The query ends with seriesname, csno and invdate, which serve grouping and ordering;
        ' removing the last three columns drops them and leaves the batch columns, when present,
        ' at the end.
        dtFinal.Columns.RemoveAt(dtFinal.Columns.Count - 1)
        dtFinal.Columns.RemoveAt(dtFinal.Columns.Count - 1)
        dtFinal.Columns.RemoveAt(dtFinal.Columns.Count - 1)
        ' Nulls in String and Double columns become "" and 0; columns of any other type, such as
        ' Decimal or Integer, keep their nulls.
        For Each drw As DataRow In dtFinal.Rows
            For Each dcol As DataColumn In dtFinal.Columns
                ' replace null of string type to [String.Empty]
                If dcol.DataType = GetType(String) AndAlso IsDBNull(drw(dcol)) Then
                    drw(dcol) = String.Empty

                    ' replace null of double type to [0]
                ElseIf dcol.DataType = GetType(Double) AndAlso IsDBNull(drw(dcol)) Then
                    drw(dcol) = 0
                End If
            Next
        Next
        ' The table is added to gsthsn under this name, which is also the key the pflag branch
        ' uses to fetch it again.
        dtFinal.TableName = "eInvoiceItems Detail"
        gsthsn.Tables.Add(dtFinal)
        If pflag = True Then

            ' One row is added to dtMain first, and the loop below pads dtMain so that item i
            ' always lands at row index i + 3, leaving indexes 0 to 2 above the items; index 1
            ' receives the totals.
            Dr1 = dtMain.NewRow
            dtMain.Rows.Add(Dr1)

            dtFinal.Dispose()
            dtFinal = New DataTable
            If gsthsn.Tables.Contains("eInvoiceItems Detail") Then
                dtFinal = gsthsn.Tables("eInvoiceItems Detail")

                For i As Integer = 0 To dtFinal.Rows.Count - 1
                    While dtMain.Rows.Count <= i + 3
                        Dr1 = dtMain.NewRow
                        dtMain.Rows.Add(Dr1)
                    End While
                    For k As Integer = 0 To dtFinal.Columns.Count - 1
                        ' Values are copied by position, so dtMain needs at least as many columns
                        ' as dtFinal, in the same order. Positions 11 and 12 are [Unit Price *]
                        ' and [Gross Amount *], rewritten as two-decimal text, e.g. 1234.5 becomes
                        ' "1234.50" and an empty value "0.00".
                        dtMain.Rows(i + 3).Item(k) = dtFinal.Rows(i).Item(k)
                        If k = 11 Or k = 12 Then
                            dtMain.Rows(i + 3).Item(k) = Format(Val(dtMain.Rows(i + 3).Item(k).ToString), "########0.00")
                        End If
                    Next

                Next
            End If

            ' DefaultView.ToTable with distinct set to True keeps one row per distinct combination
            ' of the listed columns, so each row count here is a count of distinct values.
            dtInv = dtFinal.DefaultView.ToTable(True, "GSTIN/UIN of Recipient")
            Dim invcount As Integer = dtInv.Rows.Count

            dtInv.Dispose()
            dtInv = New DataTable

            dtInv = dtFinal.DefaultView.ToTable(True, "Document Number *")
            Dim totinvoice As Integer = dtInv.Rows.Count

            dtInv.Dispose()
            dtInv = New DataTable
            dtInv = dtFinal.DefaultView.ToTable(True, "Invoice Number", "Invoice Value")
            ' Summing over distinct invoice number and value pairs adds each invoice's value once
            ' even when it has several item rows; two items of an invoice worth 1180 form one
            ' pair, so 1180 is added once.
            invoicevalue = Val(dtInv.Compute("sum([Invoice Value])", "").ToString)

            ' Taxable value and adval cess are summed over every item row; Val of the Compute
            ' result turns the Null sum of an empty table into 0.
            taxablevalueTotal = Val(dtFinal.Compute("sum([Taxable value *])", "").ToString)
            cessamtTotal = Val(dtFinal.Compute("sum([Cess Amt Adval (Rs)])", "").ToString)

            ' Row index 1 receives the summary: recipient count in column 0, invoice count in
            ' column 2, invoice value in column 4, and taxable value and cess totals in columns 11
            ' and 12, the last three as two-decimal text.
            dtMain.Rows(1).Item(0) = invcount
            dtMain.Rows(1).Item(2) = totinvoice
            dtMain.Rows(1).Item(4) = Format(invoicevalue, "########0.00")
            dtMain.Rows(1).Item(11) = Format(taxablevalueTotal, "########0.00")
            dtMain.Rows(1).Item(12) = Format(cessamtTotal, "########0.00")

        End If

        Return

    End Sub

End Module
