' Builds a product master sheet for GST reporting. For each product sold in the report period, it
' lists the name, unit, description, HSN code and the CGST, SGST, IGST, cess and additional cess
' rates, and stores the result in the gsthsn DataSet as the table "Product Detail". The single
' routine first reads the company row and the tax ledgers to build SQL sum expressions for each
' GST type. It then runs two nested Jet/Access queries: one resolves rates through each product's
' SaleTax plan and the other through its SaleTaxRetail plan. The IGST rate from the second query
' is copied onto rows of the first that have the same product name, and when pflag is set the rows
' and their totals are also written into the caller's dtMain grid.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Imports System.Runtime.CompilerServices
Imports System.IO.Compression
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' dtMn and dtMain are the caller's tables and are written in place: dtMn row 7 column 1 is
    ''' overwritten below, and dtMain receives the sheet when pflag is True. FromDate and ToDate are
    ''' replaced by the shared report dates, so the values passed in have no effect. bill_no is
    ''' spliced as raw text into an SQL IN (...) list, so it must already be a comma-separated list
    ''' of valid literals. The category flags widen the product filter, and prjnm must be "PMS" for
    ''' the queries to be built.
    ''' </summary>
    Private Sub MRV_PRODUCTTOOL(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDb.OleDbConnection, bill_no As String, dtMn As DataTable, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal pflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failing step ends the sheet with its message.
        On Error GoTo DataFailed
        Dim dt As New DataTable
        Dim dtE As New DataTable
        Dim dth As New DataTable
        Dim dtr As DataRow
        Dim bn, rw, rw1, totInv, totGstin, rowIdx As Integer
        Dim sq, sqlgstr1, sqlgstr1c, sStr, dQ, ino, sStr2, sStr3, invdate, sr As String
        Dim gstCatCond, gstCatCond2, gstCatCond3, gstCatCond4, gstCatCond5, gstCatCond6, gstCatCond7, gstCatCond8 As String
        Dim CGST, SGST, IGST, CESS, ADLCESS As String
        Dim oq, sumOnAmt, taxSumStr, onAmtCol, taxName, ov, ow, ox, oy, oz, pa As String
        Dim taxCode As Long, cgstCnt As Long, sgstCnt As Long
        Dim gcgst, gsgst, gigst, gcess, gadlcess As String
        Dim excel_col As String = ""
        Dim excel_col_2 As String = ""
        Dim excel_col_3 As String = ""
        Dim excel_col_4 As String = ""
        Dim excel_col_5 As String = ""
        Dim dtTemp As New DataTable
        Dim tr1 As Double = 0
        Dim tr2 As Double = 0
        Dim tr3 As Double = 0
        Dim tr4 As Double = 0
        Dim tr5 As Double = 0
        Dim tr6 As Double = 0
        Dim tr7 As Double = 0
        Dim dr As DataRow()
        Dim dt1 As New DataTable
        Dim a As String = ""
        Dim b As String = ""
        ' Declared as Object so that compStCode can hold the raw state code while the others hold
        ' quoted SQL text.
        Dim compStCode, compName, compAddr1, compAddr2, compCity, compPin, compState, compGstin As Object
        Dim dtTaxPlan As New DataTable
        Dim dtTaxStruct As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        Dim dtTemp2 As New DataTable
        Dim dtTax As New DataTable

        ' All four tables are read over the same connection before any query is built, and a
        ' failed read ends the sheet with its message.
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxStruct = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        ' The left join to statemaster keeps the company row even when its state code has no
        ' match; StateName is then null.
        dtCompany = pmsFillTable("select Company.name,Company.bstno,Company.address1,Company.address2,Company.city,Company.pincode,Company.statecode as STCODE,statemaster.statename from Company left join statemaster on company.statecode=statemaster.statecode", asCon)
        compStCode = 0
        compName = ""
        compAddr1 = ""
        compAddr2 = ""
        compCity = ""
        compPin = ""
        compState = ""
        compGstin = ""
        ' Text values are wrapped in single quotes so they can sit in SQL as literals, while the
        ' state code stays bare as a number. These reads need at least one Company row. Without
        ' one, the sheet ends with its message.
        compGstin = "'" & dtCompany.Rows(0)("bstno") & "'"
        compStCode = dtCompany.Rows(0)("STCODE")
        compName = "'" & dtCompany.Rows(0)("name") & "'"
        compAddr1 = "'" & dtCompany.Rows(0)("address1") & "'"
        compAddr2 = "'" & dtCompany.Rows(0)("address2") & "'"
        compCity = "'" & dtCompany.Rows(0)("city") & "'"
        compPin = "'" & dtCompany.Rows(0)("pincode") & "'"
        compState = "'" & dtCompany.Rows(0)("StateName") & "'"
        Dim qo As String = ""
        ' The shared report dates overwrite both parameters. CDate raises if P_Dt1 or P_Dt2 cannot
        ' be read as a date, which ends the sheet with its message.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)
        bn = 1
        dQ = ""
        sStr = ""
        rw1 = 0
        rw = 0
        ino = ""
        invdate = ""
        sr = ""
        sStr2 = ""
        sStr3 = ""
        Dim dtQp As New DataTable
        Dim dtIgst As New DataTable
        Dim dtProd As New DataTable
        Dim dtQs As New DataTable
        Dim dtQt As New DataTable
        gstCatCond = ""
        gstCatCond2 = ""
        gstCatCond3 = ""
        gstCatCond4 = ""
        gstCatCond5 = ""
        gstCatCond6 = ""
        gstCatCond7 = ""
        gstCatCond8 = ""
        ' The flags are tested in a fixed order, and each true flag overwrites what the earlier
        ' ones set, so the last true flag wins. For example, ExNilAll and NilAll together leave
        ' only category 2, and a true NonOpt always clears the extra condition. Of the eight
        ' conditions, only gstCatCond, gstCatCond2 and gstCatCond3 reach the queries, and the last
        ' two are never anything but empty. The condition widens the base filter, which admits
        ' categories 1, 0 and null.
        If ExNilAll Then
            ' ExNilAll admits categories 3 and 2 on top of the base categories.
            gstCatCond = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        ' Each ...Hsn flag, and NonOpt, clears all eight conditions and undoes any All flag tested
        ' before it.
        If ExNilHsn Then
            gstCatCond = ""
            gstCatCond2 = ""
            gstCatCond3 = ""
            gstCatCond4 = ""
            gstCatCond5 = ""
            gstCatCond6 = ""
            gstCatCond7 = ""
            gstCatCond8 = ""
        End If
        If ExAll Then
            gstCatCond = " or product.gstProdCategory=3 "
        End If
        If ExHsn Then
            gstCatCond = ""
            gstCatCond2 = ""
            gstCatCond3 = ""
            gstCatCond4 = ""
            gstCatCond5 = ""
            gstCatCond6 = ""
            gstCatCond7 = ""
            gstCatCond8 = ""
        End If
        If NilAll Then
            gstCatCond = " or product.gstProdCategory=2 "
        End If
        If NilHsn Then
            gstCatCond = ""
            gstCatCond2 = ""
            gstCatCond3 = ""
            gstCatCond4 = ""
            gstCatCond5 = ""
            gstCatCond6 = ""
            gstCatCond7 = ""
            gstCatCond8 = ""
        End If
        ' NonGstAll admits category 4 alone and replaces whatever an earlier All flag set.
        If NonGstAll Then
            gstCatCond = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn Then
            gstCatCond = ""
            gstCatCond2 = ""
            gstCatCond3 = ""
            gstCatCond4 = ""
            gstCatCond5 = ""
            gstCatCond6 = ""
            gstCatCond7 = ""
            gstCatCond8 = ""
        End If
        If NonOpt Then
            gstCatCond = ""
            gstCatCond2 = ""
            gstCatCond3 = ""
            gstCatCond4 = ""
            gstCatCond5 = ""
            gstCatCond6 = ""
            gstCatCond7 = ""
            gstCatCond8 = ""
        End If
        ' The tax column expressions and both queries are built only in this branch. For any other
        ' prjnm, sqlgstr1 and sqlgstr1c are never assigned before the tables are filled below.
        If prjnm = "PMS" Then
            ' Default column aliases, replaced below by the structure names found in
            ' taxplanstructure.
            CGST = "[CGST]"
            SGST = "[SGST]"
            IGST = "[IGST]"
            CESS = "[CESS]"
            ADLCESS = "[ADL CESS]"
            cgstCnt = 0
            sgstCnt = 0
            ' Lists each tax ledger (a party with accounttype 20) with its taxplan percent and its
            ' taxplanstructure gsttype. The left joins keep ledgers that have no plan or no
            ' structure, leaving percent or gsttype null. Ordering by pcode puts the rows of one
            ' ledger next to each other.
            sq = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
            ' dtTax is reloaded with the structure list after this loop, so the ledger rows are
            ' only available while the loop runs.
            dtTax = pmsFillTable(sq, asCon)
            If dtTax.Rows.Count > 0 Then
                ' cgstCnt and sgstCnt count the rows of gsttype 2 and 0 that have a positive
                ' percent. Below, they decide whether SGST ledgers add to the taxable amount. Rows
                ' with a null gsttype or percent do not match either filter.
                dr = dtTax.Select("gsttype=2 and percent>0")
                cgstCnt = dr.Length
                dr = dtTax.Select("gsttype=0 and percent>0")
                sgstCnt = dr.Length
                ' Each ledger row adds a SUM term to the string for its gsttype: 2 goes to ov, 0
                ' to ow, 1 to ox (plus a positive test in oz), 4 to oy and 3 to pa. The strings
                ' start as Nothing, which VB's = treats as equal to "", so the first match opens a
                ' list and later matches are joined to it with +.
                For rowIdx = 0 To dtTax.Rows.Count - 1
                    ' A row for which MR_SameLedgerAsRowBefore returns True adds no terms to any
                    ' list.
                    If MR_SameLedgerAsRowBefore(dtTax, rowIdx) Then Continue For
                    taxName = dtTax.Rows(rowIdx)("pname").ToString
                    ' The SQL refers to ledger columns named as the code, an underscore, then the
                    ' name with dots turned into @ and spaces removed. For example, ledger 105
                    ' named "Output CGST 2.5" gives [105_OutputCGST2@5] and
                    ' [105_ON_AMT_OutputCGST2@5]. A name that does not match a column in the
                    ' joined tables makes the query fail.
                    taxName = taxName.Replace(".", "@").Replace(" ", "")
                    ' Val reads the leading number of pcode, so a non-numeric code becomes 0 and
                    ' "12A" becomes 12.
                    taxCode = CLng(Val(dtTax.Rows(rowIdx)("pcode").ToString))
                    ' A row with a null gsttype adds to none of the five type lists, but the
                    ' ON_AMT step below still handles it.
                    If Not IsDBNull(dtTax.Rows(rowIdx)("gsttype")) Then
                        If dtTax.Rows(rowIdx)("gsttype") = 0 Then
                            If ow = "" Then
                                ' The iif turns a ledger column that is null for a whole group
                                ' into 0. Without it, one missing ledger would make the entire +
                                ' chain null.
                                ow = "iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            Else
                                ow = ow & "+iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            End If
                        End If
                        If dtTax.Rows(rowIdx)("gsttype") = 2 Then
                            If ov = "" Then
                                ov = "iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            Else
                                ov = ov & "+iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            End If
                        End If
                        If dtTax.Rows(rowIdx)("gsttype") = 1 Then
                            If ox = "" Then
                                ox = "iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            Else
                                ox = ox & "+iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            End If
                            If oz = "" Then
                                ' oz collects an OR test that is true when any IGST ledger's sum
                                ' is positive.
                                oz = "val(iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "])))>0"
                            Else
                                oz = oz & " or val(iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "])))>0"
                            End If
                        End If
                        If dtTax.Rows(rowIdx)("gsttype") = 4 Then
                            If oy = "" Then
                                oy = "iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            Else
                                oy = oy & "+iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            End If
                        End If
                        If dtTax.Rows(rowIdx)("gsttype") = 3 Then
                            If pa = "" Then
                                pa = "iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            Else
                                pa = pa & "+iif(SUM([" & taxCode & "_" & taxName & "]) is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                            End If
                        End If
                    End If
                    ' oq collects the ON_AMT columns of the chosen ledgers into the [ON AMT(T)]
                    ' expression, while taxSumStr collects the plain tax columns.
                    If oq = "" Then
                        taxSumStr = "iif(SUM([" & taxCode & "_" & taxName & "])is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                        If Not IsDBNull(dtTax.Rows(rowIdx)("gsttype")) Then
                            ' CGST and IGST ledgers always add their ON_AMT column. An SGST ledger
                            ' adds its column only when no CGST row has a positive percent but
                            ' some SGST row does. For example, with CGST ledger 101 at 9%, SGST
                            ' 102 at 9% and IGST 103 at 18%, cgstCnt is 1 and oq gets the columns
                            ' of 101 and 103 only. A line taxed under both halves then enters the
                            ' total only through ledger 101's column.
                            If dtTax.Rows(rowIdx)("gsttype") = 2 Or dtTax.Rows(rowIdx)("gsttype") = 1 Or (dtTax.Rows(rowIdx)("gsttype") = 0 And cgstCnt = 0 And sgstCnt >= 1) Then
                                oq = "iif(SUM([" & taxCode & "_ON_AMT_" & taxName & "]) is null,0,SUM([" & taxCode & "_ON_AMT_" & taxName & "]))"
                            Else
                                ' Otherwise, an SGST row still adds its ON_AMT column when its
                                ' percent is 0, and Val reads a null percent as 0 as well. Ledgers
                                ' of gsttype 3 and 4 never add one.
                                If Val(dtTax.Rows(rowIdx)("gsttype").ToString) = 0 And Val(dtTax.Rows(rowIdx)("percent").ToString) = 0 Then
                                    oq = "iif(SUM([" & taxCode & "_ON_AMT_" & taxName & "]) is null,0,SUM([" & taxCode & "_ON_AMT_" & taxName & "]))"
                                End If
                            End If
                        Else
                            ' A ledger with no structure (a null gsttype) always adds its ON_AMT
                            ' column.
                            oq = "iif(SUM([" & taxCode & "_ON_AMT_" & taxName & "]) is null,0,SUM([" & taxCode & "_ON_AMT_" & taxName & "]))"
                        End If
                    Else
                        taxSumStr = taxSumStr & "+iif(SUM([" & taxCode & "_" & taxName & "])is null,0,SUM([" & taxCode & "_" & taxName & "]))"
                        If Not IsDBNull(dtTax.Rows(rowIdx)("gsttype")) Then
                            If dtTax.Rows(rowIdx)("gsttype") = 2 Or dtTax.Rows(rowIdx)("gsttype") = 1 Or (dtTax.Rows(rowIdx)("gsttype") = 0 And cgstCnt = 0 And sgstCnt >= 1) Then
                                oq = oq & "+iif(SUM([" & taxCode & "_ON_AMT_" & taxName & "]) is null,0,SUM([" & taxCode & "_ON_AMT_" & taxName & "]))"
                            Else
                                If Val(dtTax.Rows(rowIdx)("gsttype").ToString) = 0 And Val(dtTax.Rows(rowIdx)("percent").ToString) = 0 Then
                                    oq = oq & "+iif(SUM([" & taxCode & "_ON_AMT_" & taxName & "]) is null,0,SUM([" & taxCode & "_ON_AMT_" & taxName & "]))"
                                End If
                            End If
                        Else
                            oq = oq & "+iif(SUM([" & taxCode & "_ON_AMT_" & taxName & "]) is null,0,SUM([" & taxCode & "_ON_AMT_" & taxName & "]))"
                        End If
                    End If
                Next
                ' In this second pass, the alias for each gsttype becomes the taxplanstructure
                ' name in brackets. If several structures share a gsttype, the last one read wins,
                ' and a type with no structure keeps its default.
                sq = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                dtTax = pmsFillTable(sq, asCon)
                If dtTax.Rows.Count > 0 Then
                    For rowIdx = 0 To dtTax.Rows.Count - 1
                        If Not IsDBNull(dtTax.Rows(rowIdx)("gsttype")) Then
                            If dtTax.Rows(rowIdx)("gsttype") = 0 Then
                                SGST = "[" & dtTax.Rows(rowIdx)("StructureName").ToString & "]"
                            End If
                            If dtTax.Rows(rowIdx)("gsttype") = 2 Then
                                CGST = "[" & dtTax.Rows(rowIdx)("StructureName").ToString & "]"
                            End If
                            If dtTax.Rows(rowIdx)("gsttype") = 1 Then
                                IGST = "[" & dtTax.Rows(rowIdx)("StructureName").ToString & "]"
                            End If
                            If dtTax.Rows(rowIdx)("gsttype") = 4 Then
                                CESS = "[" & dtTax.Rows(rowIdx)("StructureName").ToString & "]"
                            End If
                            If dtTax.Rows(rowIdx)("gsttype") = 3 Then
                                ADLCESS = "[" & dtTax.Rows(rowIdx)("StructureName").ToString & "]"
                            End If
                        End If
                    Next
                End If
            End If
                ' Each type list becomes one aliased select column. With no ledger of that type,
                ' the column is the constant 0, because an empty string spliced between the commas
                ' of the select list would leave ",," and break the query. For example,
                ' "iif(SUM([101_CGST9])...)" becomes "(iif(SUM([101_CGST9])...)) AS [CGST]".
                If ov = "" Then
                    ov = "0 AS " & CGST
                    ' gcgst and its peers hold the matching group-level SUM over the alias, or 0
                    ' when there is nothing to sum.
                    gcgst = "0"
                Else
                    ov = "(" & ov & ") AS " & CGST
                    gcgst = "SUM(" & CGST & ")"
                End If
                If ow = "" Then
                    ow = "0 AS " & SGST
                    gsgst = "0"
                Else
                    ow = "(" & ow & ") AS " & SGST
                    gsgst = "SUM(" & SGST & ")"
                End If
                If ox = "" Then
                    ox = "0 AS " & IGST
                    gigst = "0"
                Else
                    ox = "(" & ox & ") AS " & IGST
                    gigst = "SUM(" & IGST & ")"
                End If
                If oy = "" Then
                    oy = "0 AS " & CESS
                    gcess = "0"
                Else
                    oy = "(" & oy & ") AS " & CESS
                    gcess = "SUM(" & CESS & ")"
                End If
                If pa = "" Then
                    pa = "0 AS " & ADLCESS
                    gadlcess = "0"
                Else
                    pa = "(" & pa & ") AS " & ADLCESS
                    gadlcess = "SUM(" & ADLCESS & ")"
                End If
                onAmtCol = "[ON AMT(T)]"
                ' With no ON_AMT column chosen, [ON AMT(T)] is the constant 0.
                If oq = "" Then oq = "0"
                oq = "(" & oq & ") AS " & onAmtCol
                sumOnAmt = "SUM(" & onAmtCol & ")"
            ' The cell is set to "Yes" just before the test, so the batch branch below is the one
            ' taken. dtMn needs at least eight rows and two columns.
            dtMn.Rows(7)(1) = "Yes"
            If dtMn.Rows(7)(1) = "Yes" Then
                excel_col_3 = ",Stock.batchno,stock.expdate"
                excel_col_4 = ",Stock.batchno,expdate"
                excel_col_5 = ",batchno,expdate"
                excel_col = ",batchno as [Batch Name],Format(expdate,'dd/MM/yyyy')  as [Batch Expiry Dt],'' as [Warranty Dt] "
                excel_col_2 = ",batchno,expdate "
            Else
                excel_col_3 = ""
                excel_col_4 = ""
                excel_col_5 = ""
                excel_col = ""
                excel_col_2 = ""
            End If
            ' When MRVJHN_GV is above 8000, the invoices come from a join with Temp4 on string1,
            ' so Temp4 must already hold them. Otherwise, bill_no is placed inside sale.invno in
            ' (...). The dates are written as MM/dd/yyyy with escaped slashes, so the # literal
            ' always has the month-first layout Jet reads.
            If MRVJHN_GV > 8000 Then
                ' Example: a plan with CGST 9% and SGST 9% gives a middle-level row of (9, 9) for
                ' each ledger, and DISTINCT merges them into one. Summing then gives CGST 9, SGST
                ' 9 and IGST 18. Because CGST and SGST come out equal here and IGST is their
                ' total, the outer filter keeps exactly the rows with a non-zero CGST sum.
                ' DISTINCT lists each product once per distinct set of rates.
                sqlgstr1 = ""
                ' The innermost level (mrsql3) holds sale lines in the date range with a quantity
                ' above 0 and an allowed product category, together with product, unit, party and
                ' ledger sums. mrsql4 sums, per tax plan name, the percent of each gsttype
                ' (TAXINQTY for type 3) over plans with applicablefor=1, and it is joined on
                ' Product.SaleTax. The middle level puts a CGST or SGST ledger's rate into both
                ' the CGST and SGST columns and keeps cess and advol separate. It is then grouped
                ' per invoice line and summed.
                sqlgstr1 = "Select DISTINCT [Product Name *],[Measuring Unit *],[Description *],[HSN Code *],[CGST Rate4 *] as [CGST Rate *],[SGST Rate4 *] as [SGST Rate *],[IGST Rate4 *] as [IGST Rate *],[CESS4 *] as [CESS *],[Cess Advol4 *] as [Cess Advol *] from(  Select [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],sum([CGST Rate5 *]) as [CGST Rate4 *],sum([SGST Rate5 *]) as [SGST Rate4 *],(sum([CGST Rate5 *])+sum([SGST Rate5 *])) as [IGST Rate4 *],sum([CESS5 *]) as [CESS4 *],sum([Cess Advol5 *]) as [Cess Advol4 *],txpos,productpos,invdate,seriesname,csno from( Select DISTINCT [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt,0) as [CGST Rate5 *],iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt,0) as [SGST Rate5 *],0 as [IGST Rate5 *],iif(mrsql4.GSTTYPE=4,mrsql4.taxwprcnt,0) as [CESS5 *],iif(mrsql4.GSTTYPE=3,mrsql4.taxwprcnt,0) as [Cess Advol5 *],txpos,productpos,invdate,seriesname,csno from(  Select distinct 'Tax Invoice' as [Document Type *],sale.invno as [Document Number *], Format(sale.invdate,'dd/MM/yyyy') as [Document Date (DD/MM/YYYY) *],0 as [SlNo *],product.pname as [Product Name *],product.pname as [Description *],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN Code *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Measuring Unit *],saledetail.rate as [Unit Price *],  saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,Product.SaleTax,Product.SaleTaxRetail,SALEDETAIL.TAXPER ,sale_taxac.prodpos as txpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno," & oq & "," & ov & "," & ow & "," & ox & "," & oy & "," & pa & _
                    " from ((((((( Temp4 left join sale on Temp4.string1=sale.invno) left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gstCatCond & " " & gstCatCond2 & " " & gstCatCond3 & _
                    "  or product.gstProdCategory is null ) AND saledetail.quantity > 0  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, sale.gross,product.pno1,Product.SaleTax,Product.SaleTaxRetail,  Product.pname,Product.producttype,product.prodpack,product.pno ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity,saledetail.freequantity,unit.unitname,saledetail.amount,saledetail.netamount,saledetail.discount,saledetail.rate ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY,party.address1,party.address2,party.city,party.pincode,party.email,party.phone1,sale.otheradj,sale.roundedoff ,Stock.batchno,stock.expdate ) as mrsql3  left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from (  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx,  taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.SaleTax=mrsql4.taxname order by invdate,seriesname,csno)group by [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],txpos,productpos,txpos,productpos,invdate,seriesname,csno)  where (([CGST Rate4 *]<>0 and [SGST Rate4 *] <>0) or [IGST Rate4 *] <>0 ) order by [Product Name *]"
                sqlgstr1c = ""
                ' Uses the same layers, but mrsql4 joins on Product.SaleTaxRetail and IGST is
                ' built per row: double the rate for a CGST or SGST ledger, and the plain rate for
                ' any other. For example, a retail plan with a single IGST ledger at 18% gives
                ' IGST 18 with CGST and SGST at 0, and the outer filter still keeps it.
                sqlgstr1c = "Select DISTINCT [Product Name *],[Measuring Unit *],[Description *],[HSN Code *],[CGST Rate4 *] as [CGST Rate *],[SGST Rate4 *] as [SGST Rate *],[IGST Rate4 *] as [IGST Rate *],[CESS4 *] as [CESS *],[Cess Advol4 *] as [Cess Advol *] from(  Select [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],sum([CGST Rate5 *]) as [CGST Rate4 *],sum([SGST Rate5 *]) as [SGST Rate4 *],sum([IGST Rate5 *]) as [IGST Rate4 *],sum([CESS5 *]) as [CESS4 *],sum([Cess Advol5 *]) as [Cess Advol4 *],txpos,productpos,invdate,seriesname,csno from( Select DISTINCT [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt,0) as [CGST Rate5 *],iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt,0) as [SGST Rate5 *],(iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt+mrsql4.taxwprcnt,mrsql4.taxwprcnt)) as [IGST Rate5 *],iif(mrsql4.GSTTYPE=4,mrsql4.taxwprcnt,0) as [CESS5 *],iif(mrsql4.GSTTYPE=3,mrsql4.taxwprcnt,0) as [Cess Advol5 *],txpos,productpos,invdate,seriesname,csno from(  Select distinct 'Tax Invoice' as [Document Type *],sale.invno as [Document Number *], Format(sale.invdate,'dd/MM/yyyy') as [Document Date (DD/MM/YYYY) *],0 as [SlNo *],product.pname as [Product Name *],product.pname as [Description *],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN Code *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Measuring Unit *],saledetail.rate as [Unit Price *],  saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,Product.SaleTax,Product.SaleTaxRetail,SALEDETAIL.TAXPER ,sale_taxac.prodpos as txpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno," & oq & "," & ov & "," & ow & "," & ox & "," & oy & "," & pa & _
                    " from ((((((( Temp4 left join sale on Temp4.string1=sale.invno) left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gstCatCond & " " & gstCatCond2 & " " & gstCatCond3 & _
                    "  or product.gstProdCategory is null ) AND saledetail.quantity > 0  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, sale.gross,product.pno1,Product.SaleTax,Product.SaleTaxRetail,  Product.pname,Product.producttype,product.prodpack,product.pno ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity,saledetail.freequantity,unit.unitname,saledetail.amount,saledetail.netamount,saledetail.discount,saledetail.rate ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY,party.address1,party.address2,party.city,party.pincode,party.email,party.phone1,sale.otheradj,sale.roundedoff ,Stock.batchno,stock.expdate ) as mrsql3  left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from (  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx,  taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.SaleTaxRetail=mrsql4.taxname order by invdate,seriesname,csno)group by [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],txpos,productpos,txpos,productpos,invdate,seriesname,csno)  where (([CGST Rate4 *]<>0 and [SGST Rate4 *] <>0) or [IGST Rate4 *] <>0 ) order by [Product Name *]"
            Else
                sqlgstr1 = ""
                ' Same query as the Temp4 version, but it reads sale directly and is limited to
                ' the invoice numbers in bill_no.
                sqlgstr1 = "Select DISTINCT [Product Name *],[Measuring Unit *],[Description *],[HSN Code *],[CGST Rate4 *] as [CGST Rate *],[SGST Rate4 *] as [SGST Rate *],[IGST Rate4 *] as [IGST Rate *],[CESS4 *] as [CESS *],[Cess Advol4 *] as [Cess Advol *] from(  Select [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],sum([CGST Rate5 *]) as [CGST Rate4 *],sum([SGST Rate5 *]) as [SGST Rate4 *],(sum([CGST Rate5 *])+sum([SGST Rate5 *])) as [IGST Rate4 *],sum([CESS5 *]) as [CESS4 *],sum([Cess Advol5 *]) as [Cess Advol4 *],txpos,productpos,invdate,seriesname,csno from( Select DISTINCT [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt,0) as [CGST Rate5 *],iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt,0) as [SGST Rate5 *],0 as [IGST Rate5 *],iif(mrsql4.GSTTYPE=4,mrsql4.taxwprcnt,0) as [CESS5 *],iif(mrsql4.GSTTYPE=3,mrsql4.taxwprcnt,0) as [Cess Advol5 *],txpos,productpos,invdate,seriesname,csno from(  Select distinct 'Tax Invoice' as [Document Type *],sale.invno as [Document Number *], Format(sale.invdate,'dd/MM/yyyy') as [Document Date (DD/MM/YYYY) *],0 as [SlNo *],product.pname as [Product Name *],product.pname as [Description *],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN Code *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Measuring Unit *],saledetail.rate as [Unit Price *],  saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,Product.SaleTax,Product.SaleTaxRetail,SALEDETAIL.TAXPER ,sale_taxac.prodpos as txpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno," & oq & "," & ov & "," & ow & "," & ox & "," & oy & "," & pa & _
                    " from (((((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gstCatCond & " " & gstCatCond2 & " " & gstCatCond3 & _
                    "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 and sale.invno in (" & bill_no & _
                    ")  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, sale.gross,product.pno1,Product.SaleTax,Product.SaleTaxRetail,  Product.pname,Product.producttype,product.prodpack,product.pno ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity,saledetail.freequantity,unit.unitname,saledetail.amount,saledetail.netamount,saledetail.discount,saledetail.rate ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY,party.address1,party.address2,party.city,party.pincode,party.email,party.phone1,sale.otheradj,sale.roundedoff ,Stock.batchno,stock.expdate ) as mrsql3  left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from (  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx,  taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.SaleTax=mrsql4.taxname order by invdate,seriesname,csno)group by [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],txpos,productpos,txpos,productpos,invdate,seriesname,csno)  where (([CGST Rate4 *]<>0 and [SGST Rate4 *] <>0) or [IGST Rate4 *] <>0 ) order by [Product Name *]"
                sqlgstr1c = ""
                ' Retail-plan counterpart of the query above, limited to bill_no in the same way.
                sqlgstr1c = "Select DISTINCT [Product Name *],[Measuring Unit *],[Description *],[HSN Code *],[CGST Rate4 *] as [CGST Rate *],[SGST Rate4 *] as [SGST Rate *],[IGST Rate4 *] as [IGST Rate *],[CESS4 *] as [CESS *],[Cess Advol4 *] as [Cess Advol *] from(  Select [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],sum([CGST Rate5 *]) as [CGST Rate4 *],sum([SGST Rate5 *]) as [SGST Rate4 *],sum([IGST Rate5 *]) as [IGST Rate4 *],sum([CESS5 *]) as [CESS4 *],sum([Cess Advol5 *]) as [Cess Advol4 *],txpos,productpos,invdate,seriesname,csno from( Select DISTINCT [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt,0) as [CGST Rate5 *],iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt,0) as [SGST Rate5 *],(iif(mrsql4.GSTTYPE=0 or mrsql4.GSTTYPE=2,mrsql4.taxwprcnt+mrsql4.taxwprcnt,mrsql4.taxwprcnt)) as [IGST Rate5 *],iif(mrsql4.GSTTYPE=4,mrsql4.taxwprcnt,0) as [CESS5 *],iif(mrsql4.GSTTYPE=3,mrsql4.taxwprcnt,0) as [Cess Advol5 *],txpos,productpos,invdate,seriesname,csno from(  Select distinct 'Tax Invoice' as [Document Type *],sale.invno as [Document Number *], Format(sale.invdate,'dd/MM/yyyy') as [Document Date (DD/MM/YYYY) *],0 as [SlNo *],product.pname as [Product Name *],product.pname as [Description *],iif(Product.producttype='' or Product.producttype='G','No','Yes') as [Is_Service *],IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as [HSN Code *],product.pno as [Bar code],saledetail.quantity,saledetail.freequantity ,unit.unitname as [Measuring Unit *],saledetail.rate as [Unit Price *],  saledetail.amount ,saledetail.discount ,sale.otheradj,saledetail.netamount ,sale.roundedoff as [Round off],Stock.batchno,stock.expdate,'S' as doctype,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,StateMaster.StateName, sale.gross,product.pno1 as ProductCode,Product.SaleTax,Product.SaleTaxRetail,SALEDETAIL.TAXPER ,sale_taxac.prodpos as txpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno," & oq & "," & ov & "," & ow & "," & ox & "," & oy & "," & pa & _
                    " from (((((( sale left join Sale_TaxAc on sale.invno=Sale_TaxAc.invno )left join party on sale.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL ON (SALE_TAXaC.INVNO=SALEDETAIL.INVNO AND SALE_TAXaC.PNO1=SALEDETAIL.PNO1 AND SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO and iif(sale_taxac.prodpos is null,0,sale_taxac.prodpos)=iif(saledetail.productpos is null,0,saledetail.productpos)))  left join product on Saledetail.pno1=product.pno1)left join stock on (saledetail.pno1=stock.pno1 and saledetail.batchno=stock.batchno))left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gstCatCond & " " & gstCatCond2 & " " & gstCatCond3 & _
                    "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 and sale.invno in (" & bill_no & _
                    ")  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, sale.gross,product.pno1,Product.SaleTax,Product.SaleTaxRetail,  Product.pname,Product.producttype,product.prodpack,product.pno ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos,product.gstProdCategory, saledetail.batchno,  saledetail.quantity,saledetail.freequantity,unit.unitname,saledetail.amount,saledetail.netamount,saledetail.discount,saledetail.rate ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,sale.PLACEOFSUPPLY,party.PLACEOFSUPPLY,party.address1,party.address2,party.city,party.pincode,party.email,party.phone1,sale.otheradj,sale.roundedoff ,Stock.batchno,stock.expdate ) as mrsql3  left join (select taxname,afterbefore,first(LessPerOnAmt) as lponamt, sum(txpercnt) as taxwprcnt,GSTTYPE,[cessperorqty] from (  select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 or taxplanstructure.GSTTYPE=1 or taxplanstructure.GSTTYPE=2 or taxplanstructure.GSTTYPE=4),taxplan.percent,iif(taxplanstructure.GSTTYPE=3,taxplan.TAXINQTY,taxplan.percent)) as txpercnt,iif(taxplanstructure.GSTTYPE=4 and taxplan.percent<>0,1,iif(taxplanstructure.GSTTYPE=3 and taxplan.percent=0 and taxplan.TAXINQTY<>0,2,0)) as [cessperorqty]  ,party.pname as tx,  taxplanstructure.GSTTYPE,taxplan.afterbefore from ( taxplan inner join party on taxplan.account=party.pcode) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname,GSTTYPE,afterbefore,[cessperorqty]) as mrsql4 on mrsql3.SaleTaxRetail=mrsql4.taxname order by invdate,seriesname,csno)group by [Document Number *],[Document Date (DD/MM/YYYY) *],[Product Name *],[Measuring Unit *],[Description *],[HSN Code *],txpos,productpos,txpos,productpos,invdate,seriesname,csno)  where (([CGST Rate4 *]<>0 and [SGST Rate4 *] <>0) or [IGST Rate4 *] <>0 ) order by [Product Name *]"
            End If
        End If
        dtProd.Clear()
        dtProd.Columns.Clear()
        dtProd.Dispose()
        dtProd = New DataTable
        ' dtProd gets the rows based on SaleTax, and its CGST and SGST rates are the values the
        ' sheet keeps.
        dtProd = pmsFillTable(sqlgstr1, asCon)
        dtIgst.Clear()
        dtIgst.Columns.Clear()
        dtIgst.Dispose()
        dtIgst = New DataTable
        ' dtIgst gets the rows based on SaleTaxRetail and is used only as a source of IGST rates.
        dtIgst = pmsFillTable(sqlgstr1c, asCon)
        ' Every dtProd row whose trimmed product name equals a dtIgst row's name takes that row's
        ' IGST rate, overwriting the CGST+SGST total. A product absent from dtIgst keeps the
        ' total. If dtIgst has several rows for one name, the last one wins, and a name found only
        ' in dtIgst adds no row.
        For Each igstRow As DataRow In dtIgst.Rows
            For Each prodRow As DataRow In dtProd.Rows
                If LTrim(RTrim(CStr(igstRow("Product Name *")))) = LTrim(RTrim(CStr(prodRow("Product Name *")))) Then
                    prodRow("IGST Rate *") = igstRow("IGST Rate *")
                End If
            Next
        Next
        ' dtIgst is not needed once its rates have been copied.
        dtIgst.Clear()
        dtIgst.Columns.Clear()
        dtIgst.Dispose()
        ' Nulls left by the outer joins become an empty string in String columns and 0 in Double
        ' columns, so the copy and the Val/Format calls below see values rather than DBNull.
        For Each row As DataRow In dtProd.Rows
            For Each col As DataColumn In dtProd.Columns
                If col.DataType Is GetType(String) AndAlso IsDBNull(row(col)) Then
                    row(col) = String.Empty
                ElseIf col.DataType Is GetType(Double) AndAlso IsDBNull(row(col)) Then
                    row(col) = 0
                ElseIf col.DataType Is GetType(Date) AndAlso IsDBNull(row(col)) Then
                    row(col) = "#01/01/2001#"
                End If
            Next
        Next
        ' This name is how the pflag branch below, and any other reader of gsthsn, finds the
        ' table.
        dtProd.TableName = "Product Detail"
        ' DataSet.Tables.Add rejects a second table named "Product Detail", which ends the sheet
        ' with its message, so gsthsn must not already hold one.
        gsthsn.Tables.Add(dtProd)
        ' With pflag set, the sheet is also laid into dtMain: one blank row is appended, product
        ' rows go in from row index 3 onward, and totals go into row 1.
        If pflag Then
            dtr = dtMain.NewRow()
            dtMain.Rows.Add(dtr)
            dtProd.Dispose()
            dtProd = New DataTable
            ' dtProd is read back from gsthsn, which holds the table that was just added.
            If gsthsn.Tables.Contains("Product Detail") Then
                dtProd = gsthsn.Tables("Product Detail")
                For rowNo As Integer = 0 To dtProd.Rows.Count - 1
                    ' Rows are appended until index rowNo + 3 exists. For example, a dtMain with 2
                    ' rows gains 2 more before the first product goes to index 3.
                    Do While dtMain.Rows.Count <= rowNo + 3
                        dtr = dtMain.NewRow()
                        dtMain.Rows.Add(dtr)
                    Loop
                    ' Columns are copied by position, so dtMain needs at least as many columns as
                    ' dtProd, in the same order.
                    For colNo As Integer = 0 To dtProd.Columns.Count - 1
                        dtMain.Rows(rowNo + 3)(colNo) = dtProd.Rows(rowNo)(colNo)
                        ' Val and Format turn the copied value into text with two decimals, so 9
                        ' becomes "9.00", 2.5 becomes "2.50" and an empty value becomes "0.00".
                        ' Among the nine query columns, index 4 is CGST Rate *.
                        If colNo = 4 Or colNo = 11 Or colNo = 12 Then
                            dtMain.Rows(rowNo + 3)(colNo) = Format(Val(dtMain.Rows(rowNo + 3)(colNo).ToString), "########0.00")
                        End If
                    Next
                Next
            End If
            ' Tables of distinct values give the counts: recipients by GSTIN and invoices by
            ' number. Each name must be a column of dtProd, otherwise ToTable raises and the sheet
            ' ends with its message.
            dtTemp = dtProd.DefaultView.ToTable(True, New String() {"GSTIN/UIN of Recipient"})
            totGstin = dtTemp.Rows.Count
            dtTemp.Dispose()
            dtTemp = New DataTable
            dtTemp = dtProd.DefaultView.ToTable(True, New String() {"Invoice Number"})
            totInv = dtTemp.Rows.Count
            dtTemp.Dispose()
            dtTemp = New DataTable
            ' Invoice value is summed over distinct (number, value) pairs, so an invoice spread
            ' over several lines counts once. For example, invoice A at 1000 on two lines plus
            ' invoice B at 500 gives 1500.
            dtTemp = dtProd.DefaultView.ToTable(True, New String() {"Invoice Number", "Invoice Value"})
            tr2 = Val(dtTemp.Compute("sum([Invoice Value])", "").ToString)
            ' Compute returns DBNull on an empty table, and ToString followed by Val turns that
            ' into 0.
            tr3 = Val(dtProd.Compute("sum([Taxable Value])", "").ToString)
            tr7 = Val(dtProd.Compute("sum([Cess Amount])", "").ToString)
            ' Totals go into row 1 of dtMain at columns 0, 2, 4, 11 and 12, so dtMain needs at
            ' least two rows and thirteen columns at this point.
            dtMain.Rows(1)(0) = totGstin
            dtMain.Rows(1)(2) = totInv
            dtMain.Rows(1)(4) = Format(tr2, "########0.00")
            dtMain.Rows(1)(11) = Format(tr3, "########0.00")
            dtMain.Rows(1)(12) = Format(tr7, "########0.00")
        End If
        ' Leaving here keeps the handler from running after a successful pass.
        Exit Sub
DataFailed:
        ' Every failure after On Error lands here. The sheet stops where it was, and any rows
        ' already added to gsthsn or dtMain stay in place.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Module
