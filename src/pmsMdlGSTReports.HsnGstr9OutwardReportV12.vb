' Builds an HSN-wise summary of outward supplies for a GSTR-9 table and returns it through dtMain.
' The method works in stages, and each stage passes a text list to the next. It chooses the
' document source (sales, transfers out, optionally credit notes), collects the tax-ledger codes
' and product codes used in the period, and turns the products into a quoted HSN list. It then
' generates SQL whose tax columns are named after each ledger. The generated queries read per-line
' ledger amounts from Sale_TaxAc and Credit_TaxAc, group them by HSN code and summed rate, and can
' net credit notes against sales before the result is loaded from the given OleDb connection.
Imports JKDESK
Imports System.IO.Compression
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Reflection

Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic

Imports System.Web.Script.Serialization
Imports System.Security.Cryptography

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Module pmsMdlGSTReports

#Region "Reports Start"
#Region "N:GSTR-9 REPORT"

#Region "HSN GSTR9 REPORT (V1 VER2 SORT BY GSTRATE) 02.06.25"
    ''' <summary>
    ''' Fills dtMain with one row per HSN code, description and rate. The eight exemption flags
    ''' widen the product category filter, and NonOpt narrows it back. useCusParty shows a selection
    ''' dialog. lcr adds credit notes of registered parties and lcrall those of unregistered
    ''' parties. The method returns early, leaving dtMain as it was, when the dialog is closed or no
    ''' tax ledger is found in the period.
    ''' </summary>
    Private Sub MR_HSNGSTR9REPORTV1_2(ByRef dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection,
                                    Optional ByVal ExNilAll As Boolean = False,
                                    Optional ByVal ExNilHsn As Boolean = False,
                                    Optional ByVal ExAll As Boolean = False,
                                    Optional ByVal ExHsn As Boolean = False,
                                    Optional ByVal NilAll As Boolean = False,
                                    Optional ByVal NilHsn As Boolean = False,
                                    Optional ByVal NonGstAll As Boolean = False,
                                    Optional ByVal NonGstHsn As Boolean = False,
                                    Optional ByVal NonOpt As Boolean = False,
                                    Optional ByVal useCusParty As Boolean = True,
                                    Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False)


        Dim dtRateWisePrimary As New DataTable
        Dim dtRateWiseLCR As New DataTable
        Dim dtRateWiseSale As New DataTable
        Dim dtRateWiseCredit As New DataTable
        Dim dttaxacc As New DataTable
        Dim dttemp As New DataTable
        Dim dtrptt As New DataTable
        Dim dtprodrate As New DataTable
        Dim dttaxstruc As New DataTable
        Dim dtparty As New DataTable
        Dim dtcomp As New DataTable
        Dim sSql As String

        '---------------------for Sale taxamount--------------
        Dim D_Invtaxamt11 As Double = 0
        Dim D_Invtaxamt12 As Double = 0
        Dim D_Invtaxamt13 As Double = 0
        Dim D_Invtaxamt14 As Double = 0
        Dim D_Invtaxamt15 As Double = 0

        Dim D_Invtaxamt21 As Double = 0
        Dim D_Invtaxamt22 As Double = 0
        Dim D_Invtaxamt23 As Double = 0
        Dim D_Invtaxamt24 As Double = 0
        Dim D_Invtaxamt25 As Double = 0

        ' These four hold the growing SUM expressions, one per gsttype. They start as Nothing,
        ' which VB treats as equal to "" in the comparisons below, so the first term is written
        ' without a leading plus.
        Dim s_TaxStrucSGST As String
        Dim s_TaxStrucCGST As String
        Dim s_TaxStrucIGST As String
        Dim s_TaxStrucCESS As String


        Dim s_TaxStrucCGST1 As String = ""
        Dim s_TaxStrucSGST1 As String = ""
        Dim s_TaxStrucIGST1 As String = ""
        Dim s_TaxStrucCESS1 As String = ""
        Dim s_TaxStrucOnAssessV As String = ""
        Dim s_TaxStrucOnAssessV1 As String = ""

        Dim s_TaxStrucCGST2 As String = ""
        Dim s_TaxStrucSGST2 As String = ""
        Dim s_TaxStrucIGST2 As String = ""
        Dim s_TaxStrucCESS2 As String = ""
        Dim s_TaxStrucOnAssessV2 As String = ""

        Dim s_TaxStrucCGST3 As String = ""
        Dim s_TaxStrucSGST3 As String = ""
        Dim s_TaxStrucIGST3 As String = ""
        Dim s_TaxStrucCESS3 As String = ""
        Dim s_TaxStrucOnAssessV3 As String = ""

        Dim s_TaxStrucCGST4 As String = ""
        Dim s_TaxStrucSGST4 As String = ""
        Dim s_TaxStrucIGST4 As String = ""
        Dim s_TaxStrucCESS4 As String = ""
        Dim s_TaxStrucOnAssessV4 As String = ""

        Dim s_TaxStrucCGST5 As String = ""
        Dim s_TaxStrucSGST5 As String = ""
        Dim s_TaxStrucIGST5 As String = ""
        Dim s_TaxStrucCESS5 As String = ""
        Dim s_TaxStrucOnAssessV5 As String = ""

        Dim s_saleCalcCondition As String = ""
        Dim s_CreditCalcCondition As String = ""
        Dim s_saleCalcDateCondition As String = ""
        Dim s_CreditCalcDateCondition As String = ""

        Dim s_TaxID As String
        Dim s_CreditID As String
        Dim s_TransferOutID As String


        Dim s_DistinctPartyCode As String
        Dim s_DistinctPartyCode2 As String

        Dim s_DistinctPNo1 As String
        Dim s_DistinctPNo11 As String

        Dim s_DistinctHSN As String


        Dim s_commodity As String


        Dim FinalSaleSql As String


        Dim S_Sql1 As String = ""
        Dim S_Sql2 As String = ""
        Dim S_Sql3 As String = ""
        Dim S_Sql3_LCR As String = ""
        Dim SQLCommon As String = ""
        Dim SQLCommon_LCR As String = ""
        Dim s_commondocno As String = ""
        Dim S_Sql4 As String = ""
        Dim dts4 As New DataTable
        Dim i As Integer
        Dim rsc As Long, rscount As Long
        Dim f_p As Double = 0.0
        Dim f_t As Double = 0.0
        Dim f_i As Double = 0.0
        Dim f_s As Double = 0.0
        Dim f_c As Double = 0.0

        ' s10 to s14 become the outer-query expressions for central tax, state/UT tax, integrated
        ' tax, cess and taxable value. Each is either SUM of an inner alias or the text 0.
        Dim s1 As String, s2 As String, s3 As String, s4 As String, s5 As String
        Dim s6 As String, s7 As String, s8 As String, s9 As String, s10 As String
        Dim s11 As String, s12 As String, s13 As String, s14 As String, s15 As String
        Dim s16 As String, s17 As String, s18 As String, s19 As String, s20 As String

        Dim dtcomm As New DataTable
        Dim sql As String
        dtcomm = pmsFillTable("Select * from taxplan", asCon)

        Dim gross As Double

        Dim uSql As String
        Dim udt As DataTable

        Dim usg As Double
        ' Reads the invoice-value threshold used by the unregistered credit-note query. A stored
        ' positive number is used as is; a missing row, a zero or a non-numeric value gives
        ' 250000.
        uSql = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        udt = pmsFillTable(uSql, asCon)
        If udt.Rows.Count > 0 Then
            If Val(udt.Rows(0)("ugross")) > 0 Then
                usg = udt.Rows(0)("ugross")
                udt.Dispose()
            Else
                usg = 250000
            End If
        Else
            usg = 250000
        End If

        dtrptt = pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = pmsFillTable("select * from Party", asCon)
        dtcomp = pmsFillTable("select * from Company", asCon)
        Dim sJcFile As String = ""

        ' The period always comes from P_Dt1 and P_Dt2. Whatever FromDate and ToDate the caller
        ' passes is replaced here, and every query below uses these two values.
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim dts_sale As New DataTable
        Dim dt_cr As New DataTable
        Dim dt_tout As New DataTable
        Dim dt_comman As New DataTable

        Dim taxcnt As Integer = 0
        Dim lncnt As Integer = 0
        Dim ss11 As String = ""
        Dim ss12 As String = ""
        Dim ss13 As String = ""
        Dim ss14 As String = ""
        Dim ss15 As String = ""
        Dim ss16 As String = ""
        Dim ss17 As String = ""
        Dim ss18 As String = ""
        ' Each true flag overwrites ss11, so when several are set, the last one checked wins. For
        ' example, ExNilAll together with NonGstHsn adds only category 4. The fragment is ORed
        ' into every product filter below, which by default admits gstProdCategory 0, 1 and null.
        If ExNilAll = True Then
            ss11 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn = True Then
            ss11 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExAll = True Then
            ss11 = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            ss11 = " or product.gstProdCategory=3 "
        End If

        If NilAll = True Then
            ss11 = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            ss11 = " or product.gstProdCategory=2 "
        End If
        If NonGstAll = True Then
            ss11 = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            ss11 = " or product.gstProdCategory=4 "
        End If

        ' NonOpt overrides every flag above and leaves the filter at categories 0, 1 and null.
        ' ss12 to ss18 are never given other text here, so their slots in the filters add nothing.
        If NonOpt = True Then
            ss11 = ""
            ss12 = ""
            ss13 = ""
            ss14 = ""
            ss15 = ""
            ss16 = ""
            ss17 = ""
            ss18 = ""
        End If

        ' taxst selects the document source: 1 for sales, 2 for transfers out, 3 for both. It
        ' starts at 1, so sales are used both when no dialog is shown and when neither dialog row
        ' is ticked.
        Dim taxst As Integer = 1
        If useCusParty = True Then
            ' The selection form must finish before its JK_Close flag and the check boxes in its
            ' first two grid rows are read. Closing it ends the report with dtMain untouched.
            JK_LoadCusparty("|SL|SALE,TRANSFEROUT", 1, "Select All", "1000", "1", 1, asCon)
            If JK_FrmCusparty.JK_Close = True Then
                Exit Sub
            End If
            ' Ticking both rows gives 3. Ticking only row 0 gives sales, and ticking only row 1
            ' gives transfers out.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                taxst = 3
            ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                taxst = 1
            ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                taxst = 2
            End If
            JK_FrmCusparty.Close()
        Else
            taxst = 1
        End If

        S_Sql1 = ""
        S_Sql3_LCR = ""
        Dim dt_sale As New DataTable
        ' Collects the distinct taxplan accounts (tax ledgers) used by document lines in the
        ' period, matched through the line's tax name. Dates are written month-first between #
        ' marks because that is how the SQL date literals are read.
        If taxst = 1 Then
            S_Sql1 = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                ' Credit lines name their tax in taxtype rather than taxper. UNION with the sales
                ' part also removes accounts that both sources share.
                S_Sql3_LCR = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                S_Sql1 = S_Sql1 & " UNION " & S_Sql3_LCR
            End If
        ElseIf taxst = 2 Then
            S_Sql1 = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                S_Sql3_LCR = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                S_Sql1 = S_Sql1 & " UNION " & S_Sql3_LCR
            End If
        ElseIf taxst = 3 Then
            ' With both sources, the sales and transfer queries are combined by UNION, so an
            ' account used by both appears once.
            sSql = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            S_Sql2 = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            S_Sql1 = sSql & " UNION " & S_Sql2
            If lcr = True Or lcrall = True Then
                S_Sql3_LCR = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                S_Sql1 = S_Sql1 & " UNION " & S_Sql3_LCR
            End If
        End If

        Dim fstr1 As String = ""
        Dim party_sale As New DataTable
        ' The adapter works on its own connection built from asCon's connection string; Fill opens
        ' and closes it, and Using disposes both objects.
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString), sDa As New OleDbDataAdapter(S_Sql1, cn)
            sDa.Fill(party_sale)
        End Using
        fstr1 = "0"
        ' Joins the account codes with commas and no quotes for a numeric IN list. For example,
        ' accounts 501, 502 and 610 become 501,502,610. With no rows the join yields an empty
        ' string, which replaces the "0" set just before.
        fstr1 = String.Join(",", party_sale.Rows.Cast(Of DataRow)().[Select](Function(row) row.Item("acc_cd")).ToArray())
        S_Sql1 = fstr1.ToString
        fstr1 = ""
        party_sale.Dispose()

        ' No tax ledger in the period means nothing to report, so the method returns and dtMain
        ' keeps its previous content.
        If S_Sql1 = "" Then
            Exit Sub
        End If

        rsc = 1
        Dim dttcp As New DataTable
        Dim dts5 As New DataTable
        Dim dts6 As New DataTable
        Dim dts7 As New DataTable
        Dim dtty As New DataTable

        Dim sumSql As String

        'for Sale output cgst
        Dim dtnew11 As New DataTable

        s_TaxStrucCGST1 = "[CGST]"
        s_TaxStrucSGST1 = "[SGST]"
        s_TaxStrucIGST1 = "[IGST]"
        s_TaxStrucCESS1 = "[CESS]"

        SQLCommon = ""
        s_commondocno = ""

        SQLCommon = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno " _
                        & " where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

        ' Lists the product codes on document lines in the period for the same source choice as
        ' the ledger query. Credit lines are included when lcr or lcrall is set.
        If taxst = 1 Then
            SQLCommon = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno" _
                        & " where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                SQLCommon_LCR = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno" _
                            & " where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                SQLCommon = SQLCommon & " UNION " & SQLCommon_LCR
            End If
        ElseIf taxst = 2 Then
            SQLCommon = "select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno" _
                            & " where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                SQLCommon_LCR = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno" _
                                & " where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                SQLCommon = SQLCommon & " UNION " & SQLCommon_LCR
            End If
        ElseIf taxst = 3 Then
            ' UNION rather than UNION ALL, so a product found on both sales and transfers out is
            ' listed once.
            SQLCommon = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno" _
                            & " where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
                            & "Union select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno" _
                            & " where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                SQLCommon_LCR = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno" _
                                & " where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                SQLCommon = SQLCommon & " UNION " & SQLCommon_LCR
            End If
        End If

        Dim fstr7 As String = ""
        Dim fstr15 As String = ""

        FinalSaleSql = ""
        ' The outer DISTINCT removes repeats across the combined sources. len(pno1)>0 drops rows
        ' whose code is empty or null, such as header rows with no matching detail line under the
        ' left join.
        FinalSaleSql = "Select distinct pno1 from (" & SQLCommon & ") where len(pno1)>0"
        Dim dtpname As New DataTable
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString), sDa As New OleDbDataAdapter(FinalSaleSql, cn)
            sDa.Fill(dtpname)
        End Using
        fstr7 = "0"
        ' Product codes go unquoted into the IN list of the HSN query below.
        fstr7 = String.Join(",", dtpname.Rows.Cast(Of DataRow)().[Select](Function(row) row.Item("pno1")).ToArray())
        FinalSaleSql = fstr7.ToString
        fstr7 = ""
        dtpname.Dispose()

        ' Turns the products into their distinct HSN codes (prodpack), with null mapped to an
        ' empty string. Only products whose gstProdCategory passes the same category filter as the
        ' report queries are kept.
        sql = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & FinalSaleSql & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & ss11 & " " & ss12 & " " & ss13 & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "

        Dim dhsn As New DataTable
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString), sDa As New OleDbDataAdapter(sql, cn)
            sDa.Fill(dhsn)
        End Using
        fstr15 = "0"
        ' Builds a quoted IN list: single quotes inside a code are doubled, codes are joined with
        ' ',' and the whole is wrapped in one more pair. Codes 3004 and 9018 give '3004','9018'.
        ' An empty HSN code becomes '', which matches the IIF in the report queries that turns a
        ' null prodpack into ''.
        fstr15 = String.Join("','", dhsn.Rows.Cast(Of DataRow)().[Select](Function(row) row.Item("ProdPack").ToString.Replace("'", "''")).ToArray())
        FinalSaleSql = "'" + fstr15.ToString + "'"
        fstr15 = ""
        dhsn.Dispose()

        Dim iB2BCR As Integer

        rsc = 0
        rscount = 0
        ' Reads each tax ledger found above (party rows with accounttype 20) with its taxplan
        ' percent and structure gsttype. A ledger may yield several rows. Sorting by pcode then
        ' percent keeps the rows of one ledger next to each other.
        sql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account)" _
                & " LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" + S_Sql1 + ")) order by pcode,percent"
        dttemp = pmsFillTable(sql, asCon)
        If dttemp.Rows.Count > 0 Then

            ' rsc counts rows with gsttype 2 and a positive percent; rscount counts rows with
            ' gsttype 0 and a positive percent. Both decide below which ledgers supply the
            ' taxable-value column.
            Dim _reg As DataRow() = dttemp.Select("gsttype=2 and percent>0")
            rsc = _reg.Length

            Dim _reg1 As DataRow() = dttemp.Select("gsttype=0 and percent>0")
            rscount = _reg1.Length


            ' Appends one term per ledger to the tax sum of its gsttype and, where the rules below
            ' allow, to the taxable-value sum. Rows for which MR_SameLedgerAsRowBefore returns
            ' True add no terms.
            For i = 0 To dttemp.Rows.Count - 1
                If MR_SameLedgerAsRowBefore(dttemp, i) Then Continue For
                Dim s_party As String
                Dim saccode As Long
                s_party = dttemp.Rows(i)("pname").ToString
                ' The ledger's column in Sale_TaxAc and Credit_TaxAc is named pcode, underscore,
                ' then the ledger name with dots turned into @ and spaces removed. For pcode 501
                ' and name C.G.S.T 9 %, the tax column is [501_C@G@S@T9%] and the taxable column
                ' is [501_ON_AMT_C@G@S@T9%].
                s_party = s_party.Replace(".", "@").Replace(" ", "")
                saccode = Val(dttemp.Rows(i)("pcode").ToString)
                ' Each term wraps SUM in iif(... is null,0,...), so a ledger with no amounts on a
                ' line adds 0 and does not turn the whole expression null. gsttype 0 goes to
                ' s_TaxStrucCGST, 2 to s_TaxStrucSGST, 1 to IGST and 4 to CESS. A null gsttype
                ' adds no tax term.
                If Not IsDBNull(dttemp.Rows(i)("gsttype")) Then
                    If dttemp.Rows(i)("gsttype") = 0 Then
                        If s_TaxStrucCGST = "" Then
                            s_TaxStrucCGST = "iif(SUM([" & saccode & "_" & s_party & "]) is null,0,SUM([" & saccode & "_" & s_party & "]))"
                        Else
                            s_TaxStrucCGST = s_TaxStrucCGST & "+iif(SUM([" & saccode & "_" & s_party & "]) is null,0,SUM([" & saccode & "_" & s_party & "]))"
                        End If
                    End If
                    If dttemp.Rows(i)("gsttype") = 2 Then
                        If s_TaxStrucSGST = "" Then
                            s_TaxStrucSGST = "iif(SUM([" & saccode & "_" & s_party & "]) is null,0,SUM([" & saccode & "_" & s_party & "]))"
                        Else
                            s_TaxStrucSGST = s_TaxStrucSGST & "+iif(SUM([" & saccode & "_" & s_party & "]) is null,0,SUM([" & saccode & "_" & s_party & "]))"
                        End If
                    End If
                    If dttemp.Rows(i)("gsttype") = 1 Then
                        If s_TaxStrucIGST = "" Then
                            s_TaxStrucIGST = "iif(SUM([" & saccode & "_" & s_party & "]) is null,0,SUM([" & saccode & "_" & s_party & "]))"
                        Else
                            s_TaxStrucIGST = s_TaxStrucIGST & "+iif(SUM([" & saccode & "_" & s_party & "]) is null,0,SUM([" & saccode & "_" & s_party & "]))"
                        End If
                    End If
                    If dttemp.Rows(i)("gsttype") = 4 Then
                        If s_TaxStrucCESS = "" Then
                            s_TaxStrucCESS = "iif(SUM([" & saccode & "_" & s_party & "]) is null,0,SUM([" & saccode & "_" & s_party & "]))"
                        Else
                            s_TaxStrucCESS = s_TaxStrucCESS & "+iif(SUM([" & saccode & "_" & s_party & "]) is null,0,SUM([" & saccode & "_" & s_party & "]))"
                        End If
                    End If


                End If


                Dim stt As String
                ' Alias of the taxable-value column in the inner queries.
                s_TaxStrucOnAssessV1 = "[ON AMT(T)]"

                ' An empty s_TaxStrucOnAssessV means no taxable term has been added yet. A ledger
                ' skipped by the rules below leaves it empty, so the next ledger is again written
                ' without a leading plus.
                If s_TaxStrucOnAssessV = "" Then
                    stt = "iif(SUM([" & saccode & "_" & s_party & "])is null,0,SUM([" & saccode & "_" & s_party & "]))"

                    '00 = 0. Reg to Unreg transaction  2=1. Reg to Reg Transaction  1= 3. SEZ & Imports   4= 4. Exempted
                    '   3= nil rated supplies,  4 =No Supplies
                    If Not IsDBNull(dttemp.Rows(i)("gsttype")) Then
                        ' Taxable value comes from gsttype 2 and 1 ledgers, from zero-percent
                        ' gsttype 0 ledgers, and from rated gsttype 0 ledgers only when no gsttype
                        ' 2 ledger has a rate; gsttype 4 never adds one. Example: with 501
                        ' (gsttype 0, 9) and 502 (gsttype 2, 9), rsc is 1, so only 502's taxable
                        ' column is added. With 501 alone, rsc is 0 and rscount is 1, so 501's
                        ' column is used.
                        If dttemp.Rows(i)("gsttype") = 2 Or dttemp.Rows(i)("gsttype") = 1 Or (dttemp.Rows(i)("gsttype") = 0 And rsc = 0 And rscount >= 1) Then
                            s_TaxStrucOnAssessV = "iif(SUM([" & saccode & "_ON_AMT_" & s_party & "]) is null,0,SUM([" & saccode & "_ON_AMT_" & s_party & "]))"
                        ElseIf (Val(dttemp.Rows(i)("gsttype").ToString) = 0) And (Val(dttemp.Rows(i)("percent").ToString) = 0) Then
                            s_TaxStrucOnAssessV = "iif(SUM([" & saccode & "_ON_AMT_" & s_party & "]) is null,0,SUM([" & saccode & "_ON_AMT_" & s_party & "]))"
                        End If
                    Else
                        ' A ledger with no structure gsttype always contributes its taxable
                        ' column.
                        s_TaxStrucOnAssessV = "iif(SUM([" & saccode & "_ON_AMT_" & s_party & "]) is null,0,SUM([" & saccode & "_ON_AMT_" & s_party & "]))"
                    End If

                Else

                    stt = stt & "+iif(SUM([" & saccode & "_" & s_party & "])is null,0,SUM([" & saccode & "_" & s_party & "]))"
                    '00 = 0. Reg to Unreg transaction  2=1. Reg to Reg Transaction  1= 3. SEZ & Imports   4= 4. Exempted
                    '   3= nil rated supplies,  4 =No Supplies
                    If Not IsDBNull(dttemp.Rows(i)("gsttype")) Then
                        If dttemp.Rows(i)("gsttype") = 2 Or dttemp.Rows(i)("gsttype") = 1 Or (dttemp.Rows(i)("gsttype") = 0 And rsc = 0 And rscount >= 1) Then
                            s_TaxStrucOnAssessV = s_TaxStrucOnAssessV & "+iif(SUM([" & saccode & "_ON_AMT_" & s_party & "]) is null,0,SUM([" & saccode & "_ON_AMT_" & s_party & "]))"
                        ElseIf (Val(dttemp.Rows(i)("gsttype").ToString) = 0) And (Val(dttemp.Rows(i)("percent").ToString) = 0) Then
                            s_TaxStrucOnAssessV = s_TaxStrucOnAssessV & "+iif(SUM([" & saccode & "_ON_AMT_" & s_party & "]) is null,0,SUM([" & saccode & "_ON_AMT_" & s_party & "]))"
                        End If
                    Else
                        s_TaxStrucOnAssessV = s_TaxStrucOnAssessV & "+iif(SUM([" & saccode & "_ON_AMT_" & s_party & "]) is null,0,SUM([" & saccode & "_ON_AMT_" & s_party & "]))"
                    End If
                End If
            Next
            ' Reads structure names to use as column aliases, one per gsttype.
            sql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            dttemp = pmsFillTable(sql, asCon)
            If dttemp.Rows.Count > 0 Then
                For i = 0 To dttemp.Rows.Count - 1
                    If Not IsDBNull(dttemp.Rows(i)("gsttype")) Then
                        If dttemp.Rows(i)("gsttype") = 0 Then
                            ' If several structures share a gsttype, the last row read
                            ' wins. If none has it, the bracketed default set above stays.
                            s_TaxStrucSGST1 = "[" & dttemp.Rows(i)("StructureName").ToString & "]"
                        End If
                        If dttemp.Rows(i)("gsttype") = 2 Then
                            s_TaxStrucCGST1 = "[" & dttemp.Rows(i)("StructureName").ToString & "]"
                        End If
                        If dttemp.Rows(i)("gsttype") = 1 Then
                            s_TaxStrucIGST1 = "[" & dttemp.Rows(i)("StructureName").ToString & "]"
                        End If
                        If dttemp.Rows(i)("gsttype") = 4 Then
                            s_TaxStrucCESS1 = "[" & dttemp.Rows(i)("StructureName").ToString & "]"
                        End If
                    End If
                Next
            End If

            ' The variable names are crossed, but gsttype stays consistent. s_TaxStrucSGST holds
            ' the gsttype 2 sums under the gsttype 2 structure name and feeds s10, the Central Tax
            ' column. s_TaxStrucCGST holds the gsttype 0 sums under the gsttype 0 name and feeds
            ' s11, State/UT Tax. A gsttype with no ledger becomes a constant 0 column, and its
            ' outer expression becomes the text 0, so the additions still work.
            If s_TaxStrucSGST = "" Then
                s_TaxStrucSGST = "0 AS " & s_TaxStrucCGST1
                s10 = 0
            Else
                s_TaxStrucSGST = "(" & s_TaxStrucSGST & ")" & " AS " & s_TaxStrucCGST1
                s10 = "SUM(" & s_TaxStrucCGST1 & ")"
            End If
            If s_TaxStrucCGST = "" Then
                s_TaxStrucCGST = "0 AS " & s_TaxStrucSGST1
                s11 = 0
            Else
                s_TaxStrucCGST = "(" & s_TaxStrucCGST & ")" & " AS " & s_TaxStrucSGST1
                s11 = "SUM(" & s_TaxStrucSGST1 & ")"
            End If
            If s_TaxStrucIGST = "" Then
                s_TaxStrucIGST = "0 AS " & s_TaxStrucIGST1
                s12 = 0
            Else
                s_TaxStrucIGST = "(" & s_TaxStrucIGST & ")" & " AS " & s_TaxStrucIGST1
                s12 = "SUM(" & s_TaxStrucIGST1 & ")"
            End If
            If s_TaxStrucCESS = "" Then
                s_TaxStrucCESS = "0 AS " & s_TaxStrucCESS1
                s13 = 0
            Else
                s_TaxStrucCESS = "(" & s_TaxStrucCESS & ")" & " AS " & s_TaxStrucCESS1
                s13 = "SUM(" & s_TaxStrucCESS1 & ")"
            End If
            ' The taxable terms are wrapped in parentheses so the alias covers the whole sum; s14
            ' sums that alias in the outer query.
            s_TaxStrucOnAssessV = "(" & s_TaxStrucOnAssessV & ")" & " AS " & s_TaxStrucOnAssessV1
            s14 = "SUM(" & s_TaxStrucOnAssessV1 & ")"
        End If

        ' Sales-only report query. mrsql3 yields one row per sale line: Sale_TaxAc rows match
        ' SaleDetail on invoice, product, batch and position (null positions count as 0), carry
        ' that line's ledger sums, and lines with quantity 0 or less are left out. mrsql4 sums,
        ' per tax name, the percents of ledgers whose gsttype is 0, 1 or 2, so cess stays out of
        ' Rate: 9 + 9 + 1 cess gives 18. The outer query groups by HSN code, description and rate
        ' and shows an empty code as BLANK.
        sql = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC], sum(quantity) as [Total Quantity]," _
                            & s14 & " + " & s12 & " + " & s10 & " + " & s11 & " + " & s13 & " AS [Total Value] , " _
                            & s14 & " as [Taxable Value], " _
                            & s12 & " as [Integrated Tax Amount], " _
                            & s10 & " as [Central Tax Amount], " _
                            & s11 & " as [State/UT Tax Amount], " _
                            & s13 & " as [Cess Amount],mrsql4.taxwprcnt as [Rate] " _
                            & " from( " _
                            & " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
                            & " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " _
                            & " product.pname as ProductName,unit.unitname, " _
                            & " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " _
                            & " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " _
                            & " sale.invtype as StateType, saledetail.quantity ,  " _
                            & " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet, " _
                            & s_TaxStrucOnAssessV & "," _
                            & s_TaxStrucSGST & "," _
                            & s_TaxStrucCGST & "," _
                            & s_TaxStrucIGST & "," _
                            & s_TaxStrucCESS _
                            & " from (((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN " _
                            & "StateMaster On party.STATECODE = StateMaster.StateCode) " _
                            & " left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO" _
                            & " And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))  " _
                            & " left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where " _
                            & " IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" + FinalSaleSql + ")" _
                            & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & ss11 & " " & ss12 & " " & ss13 & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 " _
                            & " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " _
                            & " StateMaster.StateName, sale.gross,product.pno1, " _
                            & " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " _
                            & " sale.invtype, saledetail.quantity , " _
                            & " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) As mrsql3" _
                            & " left join (Select taxname, sum(txpercnt) As taxwprcnt " _
                            & " from ( " _
                            & " Select distinct " _
                            & " taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " _
                            & " ,party.pname As tx, " _
                            & " taxplanstructure.GSTTYPE from ( " _
                            & " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" _
                            & " where applicablefor=1 order by orderby) " _
                            & " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " _
                            & " group by HSNCODE,hsndesc,mrsql4.taxwprcnt ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

        ' S_Sql1 now holds the sales query, and the ledger list it held is no longer needed.
        ' Report rows come only from the sale and credit tables. The transfers-out choice reaches
        ' them only through the ledger and HSN lists built above.
        S_Sql1 = sql

        sql = ""
        ' The same sales query with columns suffixed 2, UQC_1 and no ORDER BY, so it can head a
        ' UNION ALL with the credit-note queries. Its column names must match S_Sql3, S_Sql4 and
        ' the wrapping query below. The total is parenthesised as in the credit queries, where the
        ' whole sum is negated.
        sql = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC_1], sum(quantity) as [Total Quantity2],(" _
                            & s14 & " + " & s12 & " + " & s10 & " + " & s11 & " + " & s13 & ") AS [Total Value2] , " _
                            & s14 & " as [Taxable Value2], " _
                            & s12 & " as [Integrated Tax Amount2], " _
                            & s10 & " as [Central Tax Amount2], " _
                            & s11 & " as [State/UT Tax Amount2], " _
                            & s13 & " as [Cess Amount2],mrsql4.taxwprcnt as [Rate] " _
                            & " from( " _
                            & " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
                            & " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " _
                            & " product.pname as ProductName,unit.unitname, " _
                            & " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " _
                            & " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " _
                            & " sale.invtype as StateType, saledetail.quantity ,  " _
                            & " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet, " _
                            & s_TaxStrucOnAssessV & "," _
                            & s_TaxStrucSGST & "," _
                            & s_TaxStrucCGST & "," _
                            & s_TaxStrucIGST & "," _
                            & s_TaxStrucCESS _
                            & " from (((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN " _
                            & "StateMaster On party.STATECODE = StateMaster.StateCode) " _
                            & " left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO" _
                            & " And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))  " _
                            & " left join product On Saledetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where " _
                            & "IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" + FinalSaleSql + ")" _
                            & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & ss11 & " " & ss12 & " " & ss13 & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0 " _
                            & " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " _
                            & " StateMaster.StateName, sale.gross,product.pno1, " _
                            & " Product.pname,unit.unitname,product.prodpack,HSNMASTER.description ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " _
                            & " sale.invtype, saledetail.quantity , " _
                            & " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) As mrsql3" _
                            & " left join (Select taxname, sum(txpercnt) As taxwprcnt " _
                            & " from ( " _
                            & " Select distinct " _
                            & " taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " _
                            & " ,party.pname As tx, " _
                            & " taxplanstructure.GSTTYPE from ( " _
                            & " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" _
                            & " where applicablefor=1 order by orderby) " _
                            & " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " _
                            & " group by HSNCODE,hsndesc,mrsql4.taxwprcnt"

        ' Used as the sales side of the union in the credit-note combinations below.
        S_Sql2 = sql
        ' Credit notes of registered parties (non-empty bstno), negated so they net against sales.
        ' The sale join matches retinvno either whole or less a "SALE-" or "TOUT-" prefix. Description
        ' comes from the HSN master, as in the sales query.
        S_Sql3 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC_1], sum(quantity)*(-1) as [Total Quantity2],(" _
                            & s14 & " + " & s12 & " + " & s10 & " + " & s11 & " + " & s13 & ")*(-1) AS [Total Value2] , " _
                            & s14 & "*(-1) as [Taxable Value2], " _
                            & s12 & "*(-1) as [Integrated Tax Amount2], " _
                            & s10 & "*(-1) as [Central Tax Amount2], " _
                            & s11 & "*(-1) as [State/UT Tax Amount2], " _
                            & s13 & "*(-1) as [Cess Amount2],mrsql4.taxwprcnt as [Rate] " _
                            & " from( " _
                            & " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
                            & " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " _
                            & " product.pname as ProductName,unit.unitname, " _
                            & " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " _
                            & " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " _
                            & " '' as StateType, Creditdetail.quantity ,  " _
                            & " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " _
                            & s_TaxStrucOnAssessV & "," _
                            & s_TaxStrucSGST & "," _
                            & s_TaxStrucCGST & "," _
                            & s_TaxStrucIGST & "," _
                            & s_TaxStrucCESS _
                            & " from ((((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN " _
                            & "StateMaster On party.STATECODE = StateMaster.StateCode) " _
                            & " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO" _
                            & " And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))  " _
                            & " left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where party.bstno <> '' AND " _
                            & "IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" + FinalSaleSql + ")" _
                            & " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & ss11 & " " & ss12 & " " & ss13 & "  or product.gstProdCategory is null )" _
                            & " AND Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and Creditdetail.quantity>0 " _
                            & " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " _
                            & " StateMaster.StateName, Credit.gross,product.pno1, " _
                            & " Product.pname,unit.unitname,product.prodpack ,HSNMASTER.description ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " _
                            & "Creditdetail.quantity , " _
                            & " Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount ) As mrsql3" _
                            & " left join (Select taxname, sum(txpercnt) As taxwprcnt " _
                            & " from ( " _
                            & " Select distinct " _
                            & " taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " _
                            & " ,party.pname As tx, " _
                            & " taxplanstructure.GSTTYPE from ( " _
                            & " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" _
                            & " where applicablefor=1 order by orderby) " _
                            & " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname" _
                            & " group by HSNCODE,hsndesc,mrsql4.taxwprcnt"

        sql = ""
        ' Credit notes of unregistered parties (null or empty bstno), negated like the registered
        ' ones. For an unregistered party outside the company's state (Company row 0), a line
        ' counts only if the linked sale's gross exceeds usg; in-state lines count whatever the
        ' sale's gross. With usg 250000, an out-of-state return against a 300000 sale is kept and
        ' one against 100000 is dropped. With no linked sale the comparison is null and the line
        ' is dropped. Registered parties fail both IIF branches.
        sql = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC_1], sum(quantity)*(-1) as [Total Quantity2],(" _
                            & s14 & " + " & s12 & " + " & s10 & " + " & s11 & " + " & s13 & ")*(-1) AS [Total Value2] , " _
                            & s14 & "*(-1) as [Taxable Value2], " _
                            & s12 & "*(-1) as [Integrated Tax Amount2], " _
                            & s10 & "*(-1) as [Central Tax Amount2], " _
                            & s11 & "*(-1) as [State/UT Tax Amount2], " _
                            & s13 & "*(-1) as [Cess Amount2],mrsql4.taxwprcnt as [Rate] " _
                            & " from( " _
                            & " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
                            & " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " _
                            & " product.pname as ProductName,unit.unitname, " _
                            & " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " _
                            & " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " _
                            & " '' as StateType, Creditdetail.quantity ,  " _
                            & " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " _
                            & s_TaxStrucOnAssessV & "," _
                            & s_TaxStrucSGST & "," _
                            & s_TaxStrucCGST & "," _
                            & s_TaxStrucIGST & "," _
                            & s_TaxStrucCESS _
                            & " from ((((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN " _
                            & "StateMaster On party.STATECODE = StateMaster.StateCode) " _
                            & " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO" _
                            & " And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))  " _
                            & " left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where " _
                            & "iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcomp.Rows(0)("STATECODE").ToString.Replace("'", "''") & "',sale.gross >" & usg & ",(party.bstno IS NULL OR  party.bstno = ''))" _
                            & " AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" + FinalSaleSql + ")" _
                            & " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & ss11 & " " & ss12 & " " & ss13 & "  or product.gstProdCategory is null )" _
                            & " AND Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND Creditdetail.quantity>0 " _
                            & " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " _
                            & " StateMaster.StateName, Credit.gross,product.pno1, " _
                            & " Product.pname,unit.unitname,product.prodpack ,HSNMASTER.description ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " _
                            & "Creditdetail.quantity , " _
                            & " Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount ) As mrsql3" _
                            & " left join (Select taxname, sum(txpercnt) As taxwprcnt " _
                            & " from ( " _
                            & " Select distinct " _
                            & " taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " _
                            & " ,party.pname As tx, " _
                            & " taxplanstructure.GSTTYPE from ( " _
                            & " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo" _
                            & " where applicablefor=1 order by orderby) " _
                            & " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname" _
                            & " group by HSNCODE,hsndesc,mrsql4.taxwprcnt"

        ' S_Sql4 is used only when lcrall is set.
        S_Sql4 = sql

        ' Chooses what to union with the sales rows: both credit queries for lcr with lcrall, only
        ' the unregistered one for lcrall, only the registered one for lcr. The wrapping query
        ' regroups by HSN, description and rate, so credit rows net against sale rows: 10 units
        ' sold and 3 returned give 7. The final filter drops groups whose net quantity or taxable
        ' value is negative, such as 2 sold and 5 returned.
        If lcr = True And lcrall = True Then
            sJcFile = "Select HSNNO,[Description],[UQC], [Total Quantity] , [Taxable Value],[Is supply applicable for concessional rate of tax*],[Rate], [Integrated Tax Amount], [Central Tax Amount], [State/UT Tax Amount], [Cess Amount] " _
                &       " from (Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity] , sum([Taxable Value2]) as [Taxable Value],0 as [Is supply applicable for concessional rate of tax*],[Rate], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount] " _
                &       " from( " & S_Sql2 & " union all " & S_Sql3 & " union all " & S_Sql4 & ") group by HSNNO,[Description],[Rate] order by HSNNO) where val([Total Quantity])>=0 and val([Taxable Value])>=0"
        ElseIf lcrall = True Then
            sJcFile = "Select HSNNO,[Description],[UQC], [Total Quantity] ,[Taxable Value],[Is supply applicable for concessional rate of tax*],[Rate], [Integrated Tax Amount], [Central Tax Amount], [State/UT Tax Amount], [Cess Amount] " _
                &      " from (Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity] , sum([Taxable Value2]) as [Taxable Value],0 as [Is supply applicable for concessional rate of tax*],[Rate], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount] " _
                &      " from( " & S_Sql2 & " union all " & S_Sql4 & ") group by HSNNO,[Description],[Rate] order by HSNNO) where val([Total Quantity])>=0 and val([Taxable Value])>=0"
        ElseIf lcr = True Then
            sJcFile = "Select HSNNO,[Description],[UQC], [Total Quantity] , [Taxable Value],[Is supply applicable for concessional rate of tax*],[Rate], [Integrated Tax Amount], [Central Tax Amount], [State/UT Tax Amount], [Cess Amount] " _
                &      " from (Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity] , sum([Taxable Value2]) as [Taxable Value],0 as [Is supply applicable for concessional rate of tax*],[Rate], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount] " _
                &      " from( " & S_Sql2 & " union all " & S_Sql3 & ") group by HSNNO,[Description],[Rate] order by HSNNO) where val([Total Quantity])>=0 and val([Taxable Value])>=0"
        Else
            ' Without credit notes the ordered sales query is used as is, with the
            ' concessional-rate column fixed at 0 and no sign filter.
            sJcFile = "Select HSNNO,[Description],[UQC], [Total Quantity] , [Taxable Value],0 as [Is supply applicable for concessional rate of tax*],[Rate], [Integrated Tax Amount], [Central Tax Amount], [State/UT Tax Amount], [Cess Amount] " _
                &      " from ( " & S_Sql1 & ") "
        End If

        ' dtMain is ByRef, so the caller receives the new table filled by pmsFillTable. Any other
        ' reference to the old table sees it cleared of rows and columns.
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        dtMain = pmsFillTable(sJcFile, asCon)

        ' Replaces nulls in place: null String cells become empty and null Double cells become 0.
        ' For example, Rate is null when a line's tax name has no mrsql4 match and becomes 0 if
        ' that column is Double. Columns of other types keep their nulls.
        For Each dr As DataRow In dtMain.Rows
            For Each c As DataColumn In dtMain.Columns
                If c.DataType Is GetType(String) AndAlso IsDBNull(dr(c)) Then
                    dr(c) = String.Empty
                ElseIf c.DataType Is GetType(Double) AndAlso IsDBNull(dr(c)) Then
                    dr(c) = 0
                End If
            Next
        Next

        Exit Sub

    End Sub

#End Region

#End Region
#End Region

End Module
