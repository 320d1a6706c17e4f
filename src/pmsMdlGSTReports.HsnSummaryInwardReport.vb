' Builds an HSN-wise summary of inward documents for a date range and shows it in a grid with a
' blank-framed totals row. It first collects the tax ledger accounts, product codes and HSN codes
' used in the period by purchases, transfer-ins and, when asked, debit notes. It then turns each
' tax ledger into generated SQL column expressions. Those expressions feed one aggregate query per
' document source. The sources are combined with UNION ALL, with debit notes entering as negative
' quantities and amounts, before a final query groups and formats by HSN and a second query
' computes the grand totals. Between steps the progress display is polled, and it can end the
' routine early.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Math
Imports Microsoft.VisualBasic

Partial Module pmsMdlGSTReports
#Region "GSTR -1"


    ''' <summary>
    ''' Fills the report from the database behind asCon. qtype picks the inward source: 1 for
    ''' purchases, 2 for transfer-ins, 3 for both. lcrall adds every debit note in the period, and
    ''' lcr adds only those that pass a registration filter; lcrall wins when both are set.
    ''' exemptrate, nilrate and nongstrate widen the product-category filter. oninvdt filters
    ''' purchases and transfer-ins by invoice date instead of sdate. frm1 is typed Object and Option
    ''' Strict is off, so its SplitContainer1 member is resolved at run time.
    ''' </summary>
    Private Sub MR_HSNSUMMARYIN(ByVal frm1 As Object, ByVal dtMain As DataTable, ByVal dg As System.Windows.Forms.DataGridView, ByVal FromDate As Date, ByVal ToDate As Date, ByVal qtype As Integer, ByVal asCon As OleDb.OleDbConnection, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, ByVal oninvdt As Boolean, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional pflag As Boolean = False)
        ' Any run-time error is skipped and execution resumes at the next statement. A query that
        ' fails therefore does not stop the later steps, which go on with whatever the affected
        ' tables hold.
        On Error Resume Next
        Dim dtUnReg, dtUnReg1, dtPur, dtDeb, dtSal, dtTax As New DataTable
        Dim dr As DataRow
        Dim dtTin, dtTot, dtTout, dtR, dtc, dtcr As New DataTable
        Dim unregValue As Double
        Dim lopI As Integer
        Dim sqlStr, joinStr, fldTaxable, fldNetSale, colTax4, fldTaxable2, fldNetSale2, fldTax2, fldTaxableNeg, fldNetSaleNeg, fldTaxNeg, fldTaxableTot, fldNetSaleTot, fldTaxTot As String
        Dim cGST As Double = 0
        Dim cSGST As Double = 0
        Dim cIGST As Double = 0
        Dim cCess As Double = 0
        Dim totalPurAmt As Double = 0
        Dim totalDN_CN_Amt As Double = 0
        Dim str4 As String = ""
        Dim sumFlds As String = ""
        Dim taxName As String = ""
        Dim cgstSum As String = ""
        Dim sgstSum As String = ""
        Dim igstSum As String = ""
        Dim cessSum As String = ""
        Dim onAmtSum As String = ""
        Dim netSaleSum As String = ""
        Dim taxSumFld As String = ""
        Dim fldTaxFmt As String = ""
        Dim tempStr As String = ""
        Dim cess As String = ""
        Dim uptamt As String = ""
        Dim cgsttype As String = ""
        Dim str2 As String = ""
        Dim colOnAmt4 As String = ""
        Dim colNetSale4 As String = ""
        Dim onAmtCol As String = ""
        Dim onAmtColJ As String = ""
        Dim onAmtCol4 As String = ""
        Dim onAmtTaxZero As String = ""
        Dim onAmtTaxAlias4 As String = ""
        Dim onAmtTaxCol4b As String = ""
        Dim onAmtTaxColb As String = ""
        Dim onAmtTaxColJ As String = ""
        Dim onAmtTaxCol4c As String = ""
        Dim str5 As String = ""
        Dim fmtFlds As String = ""
        Dim fmtFlds2 As String = ""
        Dim mainSql, purSql, debSqlReg, totSql, debSql, tinMainSql, tinSql As String
        Dim dtTaxPlan, dtTaxStruct, dtParty, dtCompany As New DataTable

        dtTaxPlan = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        ' The threshold used by the registered debit-note filter is read from parameter2.
        ' FieldName1 is upper-cased before comparing, so the stored name may be in any case.
        sqlStr = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtUnReg = mdlCommon.pmsFillTable(sqlStr, asCon)
        ' Val makes a missing, empty or non-numeric stored value count as 0. That value, like any
        ' value of zero or less, falls back to the built-in default. CDbl is reached only for
        ' values already known to be positive.
        If dtUnReg.Rows.Count > 0 Then
            If Val(dtUnReg.Rows(0)("ugross")) > 0 Then
                unregValue = CDbl(dtUnReg.Rows(0)("ugross"))
                dtUnReg.Dispose()
            Else
                unregValue = 250000
            End If
        Else
            unregValue = 250000
        End If
        ' Opens the progress display. Each later JK_ReSetProgressbar call that returns True ends
        ' the routine at once, so a stop before the binding step leaves the grid as it was.
        JK_Modprogress.JK_ShowProgressbar("HSN BILL COPY REPORT ", "Preparing...", frm1, 0, 0, "", False)
        dtTaxStruct = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = mdlCommon.pmsFillTable("select * from Party", asCon)
        ' From this table only the first row is read later, for the company STATECODE that the
        ' registered debit-note filter compares with each party's state.
        dtCompany = mdlCommon.pmsFillTable("select * from Company", asCon)

        Dim totRow, lopJ, chk As Integer
        Dim exemptCond, nilCond, nonGstCond, accSql, debAccSql, accList, pnoSql, sumFlds44, colFlds4, sumFlds4b, sumFldsDeb As String
        Dim onAmtCol44, onAmtTaxAlias, onAmtTaxCol4, onAmtTaxCol, onAmtTaxCol44 As String
        Dim cgstNeg, cgstFmt, sgstNeg, sgstFmt, igstNeg, igstFmt, cessNeg, cessFmt, cgstSum2, sgstSum2, igstSum2, cessSum2, sumFldsNeg, cgstTot, sgstTot, igstTot, cessTot As String
        Dim str1 As String = ""
        ' The FromDate and ToDate arguments are overwritten with the dates held in
        ' JK_ModCommonForAll, so every query below uses those module-level dates, not the values
        ' passed in.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)
        Dim dtTr, dtTr1, dtTPmry, dtTOUTmry As New DataTable
        Dim purDateFld As String = ""
        Dim tinDateFld As String = ""
        chk = 0
        lopJ = 0
        exemptCond = ""
        nilCond = ""
        nonGstCond = ""
        ' Products with gstProdCategory 1, 0 or null are always included. Each flag adds one more
        ' OR term inside the parenthesised category condition that every query repeats: exemptrate
        ' adds 3, nilrate adds 2 and nongstrate adds 4. Example: with only nilrate set the
        ' condition reads '(product.gstProdCategory=1 or product.gstProdCategory=0 or
        ' product.gstProdCategory=2 or product.gstProdCategory is null)'.
        If exemptrate Then
            exemptCond = " or product.gstProdCategory=3 "
        End If
        If nilrate Then
            nilCond = " or product.gstProdCategory=2 "
        End If
        If nongstrate Then
            nonGstCond = " or product.gstProdCategory=4 "
        End If
        ' Picks which header date bounds purchases and transfer-ins. Debit notes are always
        ' filtered on creditdate, whatever this flag says.
        If oninvdt Then
            purDateFld = "purchase.invdate"
            tinDateFld = "Transferin.invdate"
        Else
            purDateFld = "purchase.sdate"
            tinDateFld = "Transferin.sdate"
        End If
        accSql = ""
        debAccSql = ""
        Dim dtAcc As New DataTable
        ' Collects the distinct tax plan accounts used on detail lines of the chosen sources in
        ' the period. Purchase and transfer-in lines match taxplan by taxper, and debit lines by
        ' taxtype. Dates are written as # literals for Access SQL. The escaped slash in
        ' 'MM\/dd\/yyyy' makes Format emit a literal slash whatever the culture's date separator
        ' is.
        If qtype = 1 Then
            accSql = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where " & purDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                ' With either debit option, the accounts on debit note lines dated in the period
                ' are added. This holds even though the lcr filter later drops some of those
                ' notes, so a ledger found only there still gets its own column group.
                debAccSql = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                accSql = accSql & " UNION " & debAccSql
            End If
        ElseIf qtype = 2 Then
            accSql = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where " & tinDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                debAccSql = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                accSql = accSql & " UNION " & debAccSql
            End If
        ElseIf qtype = 3 Then
            ' For qtype 3 the purchase and transfer-in account lists are merged first. UNION drops
            ' accounts that appear in both, so each ledger is listed once before the debit list is
            ' optionally appended.
            sqlStr = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where " & purDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            mainSql = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where " & tinDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            accSql = sqlStr & " UNION " & mainSql
            If lcr Or lcrall Then
                debAccSql = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                accSql = accSql & " UNION " & debAccSql
            End If
        End If
        accList = ""
        dtAcc = New DataTable
        Dim cgstCol, sgstCol, igstCol, cessCol, spFld1, spFld2, inList As String
        Dim dtList, dtTin1, dtTout1, dtTax1, dtPur1, dtDeb1, dtSal1 As DataTable
        Dim pnoUnion, debPnoSql As String
        Dim foundRows() As DataRow
        Dim pcode, cgstCount, sgstCount As Long
        ' Each lookup runs on a fresh connection built from asCon's connection string. The Using
        ' block disposes the adapter and the connection once the fill ends.
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(accSql, cn)
            da.Fill(dtAcc)
        End Using
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
        accList = "0"
        ' Joins the account codes without quotes for the IN lists of the ledger query. Example:
        ' 101, 205 and 310 become '101,205,310'. No accounts gives an empty string, and the
        ' routine then ends before the grid is touched.
        joinStr = String.Join(",", dtAcc.Rows.Cast(Of Object).Select(Function(row) row.item("acc_cd")).ToArray())
        accList = joinStr.ToString()
        joinStr = ""
        dtAcc.Dispose()
        If accList = "" Then Exit Sub
        totRow = 1
        dtList = New DataTable
        dtTin1 = New DataTable
        dtTout1 = New DataTable
        dtTax1 = New DataTable
        dtPur1 = New DataTable
        dtDeb1 = New DataTable
        dtSal1 = New DataTable
        pnoUnion = ""
        debPnoSql = ""
        spFld1 = ""
        spFld2 = ""
        cgstCol = "[CGST TAX]"
        sgstCol = "[SGST TAX]"
        igstCol = "[IGST TAX]"
        cessCol = "[CESS]"
        ' The query first assigned here stays in use only when qtype is none of 1, 2 or 3; the
        ' branches below replace it. LEFT JOIN keeps headers that have no detail lines, and their
        ' null pno1 is dropped by the length filter below.
        pnoUnion = "select pno1 from purchase left join purchasedetail on purchase.sno=purchasedetail.sno  where " & purDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
        If qtype = 1 Then
            pnoUnion = "select pno1 from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where " & purDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                ' With a debit option, products on debit notes dated in the period join the
                ' product list too, mirroring how the account list was built.
                debPnoSql = "select pno1 from debit left join debitdetail on debit.creditno=debitdetail.creditno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                pnoUnion = pnoUnion & " UNION " & debPnoSql
            End If
        ElseIf qtype = 2 Then
            pnoUnion = "select pno1 from transferin left join transferindetail on transferin.sno=transferindetail.sno where " & tinDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                debPnoSql = "select pno1 from debit left join debitdetail on debit.creditno=debitdetail.creditno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                pnoUnion = pnoUnion & " UNION " & debPnoSql
            End If
        ElseIf qtype = 3 Then
            pnoUnion = "select pno1 from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where " & purDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# Union select pno1 from transferin left join transferindetail on transferin.sno=transferindetail.sno where " & tinDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                debPnoSql = "select pno1 from debit left join debitdetail on debit.creditno=debitdetail.creditno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                pnoUnion = pnoUnion & " UNION " & debPnoSql
            End If
        End If
        inList = ""
        pnoSql = ""
        ' Wraps the union as a derived table and keeps the distinct codes of non-zero length. Len
        ' of a null is null, so null codes fail the test just as empty ones do.
        pnoSql = "Select distinct pno1 from (" & pnoUnion & ") where len(pno1)>0"
        dtList = New DataTable
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(pnoSql, cn)
            da.Fill(dtList)
        End Using
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
        inList = "0"
        ' Product codes are joined without quotes for the product IN list in the HSN query that
        ' follows.
        joinStr = String.Join(",", dtList.Rows.Cast(Of Object).Select(Function(row) row.item("pno1")).ToArray())
        inList = joinStr.ToString()
        joinStr = ""
        dtList.Dispose()
        ' Gets the distinct HSN codes (ProdPack) of those products that fall in the allowed
        ' categories, with null mapped to an empty string. Every source query repeats the same IIF
        ' in its WHERE clause. Products without a code therefore match the '' entry and are
        ' reported under HSNNO BLANK.
        sqlStr = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & inList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "
        dtList = New DataTable
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(sqlStr, cn)
            da.Fill(dtList)
        End Using
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
        inList = "0"
        ' Quotes each HSN code for the IN lists of the source queries. Example: the sorted codes
        ' (blank), 3004 and 3006 are joined with ',' between quotes and wrapped in outer quotes,
        ' giving '','3004','3006'.
        joinStr = String.Join("','", dtList.Rows.Cast(Of Object).Select(Function(row) row.item("ProdPack")).ToArray())
        inList = "'" & joinStr.ToString() & "'"
        joinStr = ""
        dtList.Dispose()
        cgstCount = 0
        sgstCount = 0
        ' Selects the tax ledgers (party rows with accounttype=20) among the accounts found above,
        ' with their rate and gsttype. The ORDER BY pcode fixes the order of the per-ledger column
        ' groups in the output. A ledger has a row per percent and structure; only its first row,
        ' at its lowest percent, is used below.
        sqlStr = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" & accList & ")) order by pcode,percent"
        ' dtTax drives both the per-ledger column generation and the CGST/SGST counts. When it has
        ' no rows the whole block is skipped, and every generated fragment stays Nothing, which
        ' joins into the SQL text as empty.
        dtTax = mdlCommon.pmsFillTable(sqlStr, asCon)
        lopI = 0
        If Val(dtTax.Rows.Count) > 0 Then
            ' cgstCount and sgstCount count ledger rows of gsttype 2 and 0 that carry a positive
            ' percent. They count rows, not ledgers, so a ledger listed at two rates counts twice.
            ' Below, the code only tests whether cgstCount is zero and whether sgstCount is at
            ' least one.
            foundRows = dtTax.Select("gsttype=2 and percent>0")
            cgstCount = foundRows.Length
            foundRows = dtTax.Select("gsttype=0 and percent>0")
            sgstCount = foundRows.Length
            lopI = 0
            ' Walks the ledger rows by index. For each ledger kept it appends that ledger's
            ' expressions to every growing SELECT fragment, so all fragments list the ledgers in
            ' the same pcode order.
            Do Until lopI > dtTax.Rows.Count - 1
                If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                ' Skipping these rows keeps the generated column aliases unique. A repeated ledger
                ' would otherwise add the same alias to the SELECT lists a second time.
                If MR_SameLedgerAsRowBefore(dtTax, lopI) Then
                    lopI = lopI + 1
                    Continue Do
                End If
                taxName = dtTax.Rows(lopI)("pname").ToString()
                ' The ledger name becomes part of generated column names: dots turn into @ and
                ' spaces are removed. Example: pname 'CGST 2.5' with pcode 12 gives taxName
                ' 'CGST2@5'. The queries then read [12_CGST2@5], [12_NET_SALE_CGST2@5] and
                ' [12_ON_AMT_CGST2@5]. These columns must resolve by exactly these names in the
                ' tables that the inner queries join.
                taxName = taxName.Replace(".", "@").Replace(" ", "")
                ' pcode goes through Val before CLng, so a non-numeric code becomes 0 instead of
                ' raising a conversion error.
                pcode = CLng(Val(dtTax.Rows(lopI)("pcode").ToString()))
                ' gsttype routes the ledger's tax column into one of four running sums: 0 into
                ' SGST, 2 into CGST, 1 into IGST and 4 into CESS. Each term is wrapped in IIF, so
                ' a ledger with no amounts adds 0 instead of making the whole sum null. Example:
                ' CGST ledgers 12 and 14 give 'iif(SUM([12_CGST2@5]) is
                ' null,0,SUM([12_CGST2@5]))+iif(SUM([14_...]) ...)'. A null or other gsttype feeds
                ' none of the four sums, but the ledger still gets its own column group.
                If Not IsDBNull(dtTax.Rows(lopI)("gsttype")) Then
                    If dtTax.Rows(lopI)("gsttype") = 0 Then
                        If sgstSum = "" Then
                            sgstSum = "iif(SUM([" & pcode & "_" & taxName & "]) is null,0,SUM([" & pcode & "_" & taxName & "]))"
                        Else
                            sgstSum = sgstSum & "+iif(SUM([" & pcode & "_" & taxName & "]) is null,0,SUM([" & pcode & "_" & taxName & "]))"
                        End If
                    End If
                    If dtTax.Rows(lopI)("gsttype") = 2 Then
                        If cgstSum = "" Then
                            cgstSum = "iif(SUM([" & pcode & "_" & taxName & "]) is null,0,SUM([" & pcode & "_" & taxName & "]))"
                        Else
                            cgstSum = cgstSum & "+iif(SUM([" & pcode & "_" & taxName & "]) is null,0,SUM([" & pcode & "_" & taxName & "]))"
                        End If
                    End If
                    If dtTax.Rows(lopI)("gsttype") = 1 Then
                        If igstSum = "" Then
                            igstSum = "iif(SUM([" & pcode & "_" & taxName & "]) is null,0,SUM([" & pcode & "_" & taxName & "]))"
                        Else
                            igstSum = igstSum & "+iif(SUM([" & pcode & "_" & taxName & "]) is null,0,SUM([" & pcode & "_" & taxName & "]))"
                        End If
                    End If
                    If dtTax.Rows(lopI)("gsttype") = 4 Then
                        If cessSum = "" Then
                            cessSum = "iif(SUM([" & pcode & "_" & taxName & "]) is null,0,SUM([" & pcode & "_" & taxName & "]))"
                        Else
                            cessSum = cessSum & "+iif(SUM([" & pcode & "_" & taxName & "]) is null,0,SUM([" & pcode & "_" & taxName & "]))"
                        End If
                    End If
                End If
                If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                ' These alias strings are reset to the same values on every pass. The inner
                ' queries name the combined taxable value, net sale and tax of a line [ON
                ' AMT(T)4], [NET SALE(T)4] and [Tax(T)4].
                colOnAmt4 = "[ON AMT(T)4]"
                colNetSale4 = "[NET SALE(T)4]"
                colTax4 = "[Tax(T)4]"
                onAmtCol = "[ON AMT(T)]"
                onAmtColJ = "[ON AMT(T)_JHN]"
                onAmtCol4 = "[ON AMT(T)4]"
                onAmtCol44 = "[ON AMT(T)44]"
                onAmtTaxZero = "'0.00' AS [ON AMT(T)4+TAX]"
                onAmtTaxAlias4 = "AS [ON AMT(T)4+TAX]"
                onAmtTaxAlias = "AS [ON AMT(T)+TAX]"
                onAmtTaxCol4 = "[ON AMT(T)4+TAX]"
                onAmtTaxCol = "[ON AMT(T)+TAX]"
                onAmtTaxCol4b = "[ON AMT(T)4+TAX]"
                onAmtTaxColb = "[ON AMT(T)+TAX]"
                onAmtTaxColJ = "[ON AMT(T)+TAX_JHN]"
                onAmtTaxCol4c = "[ON AMT(T)4+TAX]"
                onAmtTaxCol44 = "[ON AMT(T)44+TAX]"
                ' The first ledger kept starts each fragment without a leading comma, and later
                ' ledgers take the Else branch and append with one. For each ledger, the inner
                ' query sums its net sale, taxable amount and tax into [NET_SALE_xPMS4],
                ' [ON_AMT_xPMS4] and [xPMS4], where x is taxName. Purchases and transfer-ins use
                ' sumFlds, while debit notes use sumFldsDeb, which holds the same text.
                If sumFlds = "" Then
                    sumFlds = "SUM([" & pcode & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcode & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcode & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                    colFlds4 = "[NET_SALE_" & taxName & "PMS4],[ON_AMT_" & taxName & "PMS4],[" & taxName & "PMS4]"
                    sumFlds4b = "SUM([" & pcode & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcode & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcode & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                    sumFldsDeb = "SUM([" & pcode & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcode & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcode & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                    ' Taxable value and net sale are added only from some ledgers, so a line taxed
                    ' by several ledgers is not counted once per ledger. They come from CGST (2)
                    ' and IGST (1) ledgers, from an SGST ledger with a zero rate, and from ledgers
                    ' with no gsttype. When no CGST ledger has a rate but some SGST ledger has,
                    ' every SGST ledger contributes. Example: if a 1000 line records 1000 under both a
                    ' CGST 2.5 and an SGST 2.5 ledger, TAXABLE VALUE gets 1000 from the CGST
                    ' ledger, not 2000.
                    If onAmtSum = "" Then
                        If Not IsDBNull(dtTax.Rows(lopI)("gsttype")) Then
                            If dtTax.Rows(lopI)("gsttype") = 2 Or dtTax.Rows(lopI)("gsttype") = 1 Or (dtTax.Rows(lopI)("gsttype") = 0 And cgstCount = 0 And sgstCount >= 1) Then
                                onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                            ElseIf Val(dtTax.Rows(lopI)("gsttype").ToString()) = 0 And Val(dtTax.Rows(lopI)("percent").ToString()) = 0 Then
                                onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                            End If
                        Else
                            onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                            netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                        End If
                    Else
                        If Not IsDBNull(dtTax.Rows(lopI)("gsttype")) Then
                            If dtTax.Rows(lopI)("gsttype") = 2 Or dtTax.Rows(lopI)("gsttype") = 1 Or (dtTax.Rows(lopI)("gsttype") = 0 And cgstCount = 0 And sgstCount >= 1) Then
                                onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                            ElseIf Val(dtTax.Rows(lopI)("gsttype").ToString()) = 0 And Val(dtTax.Rows(lopI)("percent").ToString()) = 0 Then
                                onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                            End If
                        Else
                            onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                            netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                        End If
                    End If
                    ' taxSumFld adds up the tax column of every kept ledger, whatever its gsttype,
                    ' into the line's total tax [Tax(T)4].
                    taxSumFld = "iif(SUM([" & pcode & "_" & taxName & "])is null,0,SUM([" & pcode & "_" & taxName & "]))"
                    ' Each per-ledger column passes through three stages. sumFlds44 sums [..PMS4]
                    ' per HSN into numeric [..PMS44] for the unioned source queries, and
                    ' sumFldsNeg does the same times -1 for debit notes. So a purchase of 1000 and
                    ' a debit note of 200 under one HSN net to 800. fmtFlds turns per-HSN sums of
                    ' [..PMS4] into text [..PMS] for a single-source query, and fmtFlds2 does the
                    ' same from [..PMS44] for the combined query.
                    sumFlds44 = "sum([NET_SALE_" & taxName & "PMS4]) as [NET_SALE_" & taxName & "PMS44], SUM([ON_AMT_" & taxName & "PMS4]) AS [ON_AMT_" & taxName & "PMS44],SUM([" & taxName & "PMS4]) AS [" & taxName & "PMS44]"
                    sumFldsNeg = "sum([NET_SALE_" & taxName & "PMS4])*(-1) as [NET_SALE_" & taxName & "PMS44], SUM([ON_AMT_" & taxName & "PMS4])*(-1) AS [ON_AMT_" & taxName & "PMS44],SUM([" & taxName & "PMS4])*(-1) AS [" & taxName & "PMS44]"
                    ' The pattern '########0.00' always shows two decimals and at least one
                    ' integer digit. For example, 1234.5 becomes '1234.50' and 0.456 becomes
                    ' '0.46'. Format returns text, so these output columns hold strings rather
                    ' than numbers.
                    fmtFlds = "Format(sum([NET_SALE_" & taxName & "PMS4]),'########0.00') as [NET_SALE_" & taxName & "PMS], Format(SUM([ON_AMT_" & taxName & "PMS4]),'########0.00') AS [ON_AMT_" & taxName & "PMS],Format(SUM([" & taxName & "PMS4]),'########0.00') AS [" & taxName & "PMS]"
                    fmtFlds2 = "Format(sum([NET_SALE_" & taxName & "PMS44]),'########0.00') as [NET_SALE_" & taxName & "PMS], Format(SUM([ON_AMT_" & taxName & "PMS44]),'########0.00') AS [ON_AMT_" & taxName & "PMS],Format(SUM([" & taxName & "PMS44]),'########0.00') AS [" & taxName & "PMS]"
                Else
                    ' Later ledgers append the same per-ledger fragments with a leading comma.
                    sumFlds = sumFlds & ",SUM([" & pcode & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcode & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcode & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                    colFlds4 = colFlds4 & ",[NET_SALE_" & taxName & "PMS4],[ON_AMT_" & taxName & "PMS4],[" & taxName & "PMS4]"
                    sumFlds4b = sumFlds4b & ",SUM([" & pcode & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcode & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcode & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                    sumFldsDeb = sumFldsDeb & ",SUM([" & pcode & "_NET_SALE_" & taxName & "]) AS [NET_SALE_" & taxName & "PMS4],SUM([" & pcode & "_ON_AMT_" & taxName & "]) AS [ON_AMT_" & taxName & "PMS4],SUM([" & pcode & "_" & taxName & "]) AS [" & taxName & "PMS4]"
                    ' The taxable-value test is repeated here because onAmtSum can still be empty
                    ' after earlier ledgers. This happens when all of them were left out, for
                    ' example when the first ledger is a rated SGST ledger and a rated CGST ledger
                    ' exists.
                    If onAmtSum = "" Then
                        If Not IsDBNull(dtTax.Rows(lopI)("gsttype")) Then
                            If dtTax.Rows(lopI)("gsttype") = 2 Or dtTax.Rows(lopI)("gsttype") = 1 Or (dtTax.Rows(lopI)("gsttype") = 0 And cgstCount = 0 And sgstCount >= 1) Then
                                onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                            ElseIf Val(dtTax.Rows(lopI)("gsttype").ToString()) = 0 And Val(dtTax.Rows(lopI)("percent").ToString()) = 0 Then
                                onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                            End If
                        Else
                            onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                            netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                        End If
                    Else
                        If Not IsDBNull(dtTax.Rows(lopI)("gsttype")) Then
                            If dtTax.Rows(lopI)("gsttype") = 2 Or dtTax.Rows(lopI)("gsttype") = 1 Or (dtTax.Rows(lopI)("gsttype") = 0 And cgstCount = 0 And sgstCount >= 1) Then
                                onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                            ElseIf Val(dtTax.Rows(lopI)("gsttype").ToString()) = 0 And Val(dtTax.Rows(lopI)("percent").ToString()) = 0 Then
                                onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                            End If
                        Else
                            onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & taxName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & taxName & "]))"
                            netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & taxName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & taxName & "]))"
                        End If
                    End If
                    ' Each later ledger's tax, summed with nulls taken as 0, is added to the
                    ' running total-tax expression.
                    taxSumFld = taxSumFld & "+iif(SUM([" & pcode & "_" & taxName & "])is null,0,SUM([" & pcode & "_" & taxName & "]))"
                    ' The three per-HSN lists grow in the same ledger order as sumFlds. UNION ALL
                    ' matches columns by position, so purchase, transfer-in and debit queries must
                    ' list every ledger's columns in an identical order for their values to add up
                    ' under the right headings.
                    sumFlds44 = sumFlds44 & ",sum([NET_SALE_" & taxName & "PMS4]) as [NET_SALE_" & taxName & "PMS44], SUM([ON_AMT_" & taxName & "PMS4]) AS [ON_AMT_" & taxName & "PMS44],SUM([" & taxName & "PMS4]) AS [" & taxName & "PMS44]"
                    sumFldsNeg = sumFldsNeg & ",sum([NET_SALE_" & taxName & "PMS4])*(-1) as [NET_SALE_" & taxName & "PMS44], SUM([ON_AMT_" & taxName & "PMS4])*(-1) AS [ON_AMT_" & taxName & "PMS44],SUM([" & taxName & "PMS4])*(-1) AS [" & taxName & "PMS44]"
                    fmtFlds = fmtFlds & ",Format(sum([NET_SALE_" & taxName & "PMS4]),'########0.00') as [NET_SALE_" & taxName & "PMS], Format(SUM([ON_AMT_" & taxName & "PMS4]),'########0.00') AS [ON_AMT_" & taxName & "PMS],Format(SUM([" & taxName & "PMS4]),'########0.00') AS [" & taxName & "PMS]"
                    fmtFlds2 = fmtFlds2 & ",Format(sum([NET_SALE_" & taxName & "PMS44]),'########0.00') as [NET_SALE_" & taxName & "PMS], Format(SUM([ON_AMT_" & taxName & "PMS44]),'########0.00') AS [ON_AMT_" & taxName & "PMS],Format(SUM([" & taxName & "PMS44]),'########0.00') AS [" & taxName & "PMS]"
                End If
                If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                lopI = lopI + 1
            Loop
            ' A tax kind with no ledger becomes the constant '0.00' under the same alias, so every
            ' later SELECT that names [CGST TAX4], [CGST TAX2] or [CGST TAX] still finds the
            ' column. Otherwise the joined terms are parenthesised before the alias so the + chain
            ' stays one expression. The other strings give the formatted per-HSN field, a numeric
            ' field for unions, a negated field for debit notes, and a formatted grand total read
            ' from the numeric field.
            If cgstSum = "" Then
                cgstSum = "'0.00' AS [CGST TAX4]"
                cgstFmt = "Format(SUM([CGST TAX4]),'########0.00') AS [CGST TAX]"
                cgstSum2 = "SUM([CGST TAX4]) AS [CGST TAX2]"
                cgstTot = "Format(SUM([CGST TAX2]),'########0.00') AS [CGST TAX]"
                cgstNeg = "SUM([CGST TAX4])*(-1) AS [CGST TAX2]"
            Else
                cgstSum = "(" & cgstSum & ") AS [CGST TAX4]"
                cgstFmt = "Format(SUM([CGST TAX4]),'########0.00') AS [CGST TAX]"
                cgstSum2 = "SUM([CGST TAX4]) AS [CGST TAX2]"
                cgstTot = "Format(SUM([CGST TAX2]),'########0.00') AS [CGST TAX]"
                cgstNeg = "SUM([CGST TAX4])*(-1) AS [CGST TAX2]"
            End If
            ' SGST follows the same pattern, under the aliases [SGST TAX4], [SGST TAX2] and [SGST
            ' TAX].
            If sgstSum = "" Then
                sgstSum = "'0.00' AS [SGST TAX4]"
                sgstFmt = "Format(SUM([SGST TAX4]),'########0.00') AS [SGST TAX]"
                sgstSum2 = "SUM([SGST TAX4]) AS [SGST TAX2]"
                sgstTot = "Format(SUM([SGST TAX2]),'########0.00') AS [SGST TAX]"
                sgstNeg = "SUM([SGST TAX4])*(-1) AS [SGST TAX2]"
            Else
                sgstSum = "(" & sgstSum & ") AS [SGST TAX4]"
                sgstFmt = "Format(SUM([SGST TAX4]),'########0.00') AS [SGST TAX]"
                sgstSum2 = "SUM([SGST TAX4]) AS [SGST TAX2]"
                sgstTot = "Format(SUM([SGST TAX2]),'########0.00') AS [SGST TAX]"
                sgstNeg = "SUM([SGST TAX4])*(-1) AS [SGST TAX2]"
            End If
            ' IGST follows the same pattern, under the aliases [IGST TAX4], [IGST TAX2] and [IGST
            ' TAX].
            If igstSum = "" Then
                igstSum = "'0.00' AS [IGST TAX4]"
                igstFmt = "Format(SUM([IGST TAX4]),'########0.00') AS [IGST TAX]"
                igstSum2 = "SUM([IGST TAX4]) AS [IGST TAX2]"
                igstTot = "Format(SUM([IGST TAX2]),'########0.00') AS [IGST TAX]"
                igstNeg = "SUM([IGST TAX4])*(-1) AS [IGST TAX2]"
            Else
                igstSum = "(" & igstSum & ") AS [IGST TAX4]"
                igstFmt = "Format(SUM([IGST TAX4]),'########0.00') AS [IGST TAX]"
                igstSum2 = "SUM([IGST TAX4]) AS [IGST TAX2]"
                igstTot = "Format(SUM([IGST TAX2]),'########0.00') AS [IGST TAX]"
                igstNeg = "SUM([IGST TAX4])*(-1) AS [IGST TAX2]"
            End If
            ' CESS follows the same pattern, under the aliases [CESS4], [CESS2] and [CESS].
            If cessSum = "" Then
                cessSum = "'0.00' AS [CESS4]"
                cessFmt = "SUM([CESS4]) AS [CESS]"
                cessFmt = "Format(SUM([CESS4]),'########0.00') AS [CESS]"
                cessSum2 = "SUM([CESS4]) AS [CESS2]"
                cessTot = "Format(SUM([CESS2]),'########0.00') AS [CESS]"
                cessNeg = "SUM([CESS4])*(-1) AS [CESS2]"
            Else
                cessSum = "(" & cessSum & ") AS [CESS4]"
                cessFmt = "Format(SUM([CESS4]),'########0.00') AS [CESS]"
                cessSum2 = "SUM([CESS4]) AS [CESS2]"
                cessTot = "Format(SUM([CESS2]),'########0.00') AS [CESS]"
                cessNeg = "SUM([CESS4])*(-1) AS [CESS2]"
            End If
            ' The taxable, net sale and tax chains become aliased inner columns, such as
            ' '(iif(SUM([12_ON_AMT_CGST2@5]) is null,0,SUM([12_ON_AMT_CGST2@5]))) AS [ON
            ' AMT(T)4]'. From each one are derived a formatted per-HSN field, a numeric field
            ' ending in 2 for the unions, and a negated field for debit notes.
            onAmtSum = "(" & onAmtSum & ") AS " & colOnAmt4
            fldTaxable = "Format(SUM(" & colOnAmt4 & "),'########0.00') AS [TAXABLE VALUE]"
            fldTaxable2 = "SUM(" & colOnAmt4 & ") AS [TAXABLE VALUE2]"
            fldTaxableNeg = "SUM(" & colOnAmt4 & ")*(-1) AS [TAXABLE VALUE2]"
            netSaleSum = "(" & netSaleSum & ") AS " & colNetSale4
            fldNetSale = "Format(SUM(" & colNetSale4 & "),'########0.00') AS [NET SALE(T)]"
            fldNetSale2 = "SUM(" & colNetSale4 & ") AS [NET SALE(T)2]"
            fldNetSaleNeg = "SUM(" & colNetSale4 & ")*(-1) AS [NET SALE(T)2]"
            taxSumFld = "(" & taxSumFld & ") AS " & colTax4
            fldTaxFmt = "Format(SUM(" & colTax4 & "),'########0.00') AS [Tax(T)]"
            fldTax2 = "SUM(" & colTax4 & ") AS [Tax(T)2]"
            fldTaxNeg = "SUM(" & colTax4 & ")*(-1) AS [Tax(T)2]"
            ' The grand-total fields read the numeric [..2] columns that each unioned source
            ' produces. They therefore only resolve inside the combined final and totals queries,
            ' not inside a single-source query.
            fldTaxableTot = "Format(SUM([TAXABLE VALUE2]),'########0.00') AS [TAXABLE VALUE]"
            fldNetSaleTot = "Format(SUM([NET SALE(T)2]),'########0.00') AS [NET SALE(T)]"
            fldTaxTot = "Format(SUM([Tax(T)2]),'########0.00') AS [Tax(T)]"
        End If
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        mainSql = ""
        ' Purchase query with formatted output. The inner query mrsql3 yields one row per purchase
        ' detail line, grouping by every header, product and line field, so the per-ledger SUMs
        ' total that line's tax-account values. The tax-account rows join the detail on invoice,
        ' product, batch and position, with null positions read as 0 so that lines with no
        ' position on either side still pair. Only lines with billed quantity above zero count,
        ' debit columns are 0, and the outer query groups by HSN, showing blank codes as BLANK.
        mainSql = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY],SUM([crd amt]) AS [DBT AMT],SUM(quantity) AS QTY,SUM(freequantity) AS FREE,SUM(repqty) AS [RPL],SUM(amt1) AS AMOUNT,SUM(discount) AS DISC,SUM(ntamt1) AS [AMT-DISC]," & fmtFlds & "," & fldNetSale & "," & fldTaxFmt & "," & fldTaxable & "," & cgstFmt & "," & sgstFmt & "," & igstFmt & "," & cessFmt &
            ",First(unitname) AS UNITNM from(  Select distinct 'S' as doctype,purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            sumFlds & "," & netSaleSum & "," & taxSumFld & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            inList & ") and " & purDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND purchasedetail.qtybilled > 0  group by purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by HSNCODE ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

        purSql = ""
        ' Same purchase rows, but the outer query leaves the per-HSN sums numeric, under names
        ' ending in 2 or 44, so the combined query can add them across sources before formatting.
        ' mrsql4 gives, per tax name of ledgers with applicablefor=2, the sum of rates of ledgers
        ' whose structure gsttype is 0, 1 or 2, while other ledgers add 0. For example, CGST 2.5,
        ' SGST 2.5 and a cess of 1 give 5. It is left-joined, so lines whose taxper has no match
        ' remain.
        purSql = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY2],SUM([crd amt]) AS [DBT AMT2],SUM(quantity) AS QTY2,SUM(freequantity) AS FREE2,SUM(repqty) AS [RPL2],SUM(amt1) AS AMOUNT2,SUM(discount) AS DISC2,SUM(ntamt1) AS [AMT-DISC2]," & sumFlds44 & "," & fldNetSale2 & "," & fldTax2 & "," & fldTaxable2 & "," & cgstSum2 & "," & sgstSum2 & "," & igstSum2 & "," & cessSum2 &
            ",First(unitname) AS UNITNM  from(  Select distinct 'S' as doctype,purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            sumFlds & "," & netSaleSum & "," & taxSumFld & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            inList & ") and " & purDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND purchasedetail.qtybilled > 0  group by purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by HSNCODE "

        tinMainSql = ""
        ' Transfer-in counterpart of the formatted purchase query. It keeps the same structure,
        ' with transferin and transferindetail in place of the purchase tables and the transfer-in
        ' date field. Its tax-account rows still come from pur_TaxAc, matched on the transfer-in
        ' serial number.
        tinMainSql = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY],SUM([crd amt]) AS [DBT AMT],SUM(quantity) AS QTY,SUM(freequantity) AS FREE,SUM(repqty) AS [RPL],SUM(amt1) AS AMOUNT,SUM(discount) AS DISC,SUM(ntamt1) AS [AMT-DISC]," & fmtFlds & "," & fldNetSale & "," & fldTaxFmt & "," & fldTaxable & "," & cgstFmt & "," & sgstFmt & "," & igstFmt & "," & cessFmt &
            ",First(unitname) AS UNITNM  from(  Select distinct 'S' as doctype,TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,pur_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            sumFlds & "," & netSaleSum & "," & taxSumFld & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from ((((( TRANSFERIN left join pur_TaxAc On TRANSFERIN.sno=pur_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (pur_TAXaC.INVNO=TRANSFERINDETAIL.sNO And pur_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And pur_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            inList & ") and " & tinDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND TRANSFERINDETAIL.qtybilled > 0  group by TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,pur_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by HSNCODE ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

        tinSql = ""
        ' Numeric transfer-in query that the combined unions use when qtype is 2 or 3. Its column
        ' list and order match purSql, as UNION ALL requires.
        tinSql = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY2],SUM([crd amt]) AS [DBT AMT2],SUM(quantity) AS QTY2,SUM(freequantity) AS FREE2,SUM(repqty) AS [RPL2],SUM(amt1) AS AMOUNT2,SUM(discount) AS DISC2,SUM(ntamt1) AS [AMT-DISC2]," & sumFlds44 & "," & fldNetSale2 & "," & fldTax2 & "," & fldTaxable2 & "," & cgstSum2 & "," & sgstSum2 & "," & igstSum2 & "," & cessSum2 &
            ",First(unitname) AS UNITNM from(  Select distinct 'S' as doctype,TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc as csno, TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFERINDETAIL.TAXPER ,pur_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno , TRANSFERINDETAIL.qtybilled as quantity ,   TRANSFERINDETAIL.qtyfree as freequantity , TRANSFERINDETAIL.qtyrepl as repqty, TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet,TRANSFERINDETAIL.total as amt1,TRANSFERINDETAIL.discountamount as discount,(TRANSFERINDETAIL.total-TRANSFERINDETAIL.discountamount) AS ntamt1,(TRANSFERINDETAIL.qtyfree*TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            sumFlds & "," & netSaleSum & "," & taxSumFld & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from ((((( TRANSFERIN left join pur_TaxAc On TRANSFERIN.sno=pur_TaxAc.invno )left join party On TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFERINDETAIL On (pur_TAXaC.INVNO=TRANSFERINDETAIL.sNO And pur_TAXaC.PNO1=TRANSFERINDETAIL.PNO1 And pur_TAXaC.BATCHNO=TRANSFERINDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(TRANSFERINDETAIL.productpos Is null,0,TRANSFERINDETAIL.productpos)))   left join product On TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            inList & ") and " & tinDateFld & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND TRANSFERINDETAIL.qtybilled > 0  group by TRANSFERIN.invno,TRANSFERIN.invdate,TRANSFERIN.sno,TRANSFERIN.sdate,TRANSFERIN.autoinc, TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFERINDETAIL.TAXPER ,pur_taxac.prodpos,TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFERINDETAIL.batchno, TRANSFERINDETAIL.qtybilled ,  TRANSFERINDETAIL.qtyfree , TRANSFERINDETAIL.qtyrepl, TRANSFERINDETAIL.tax ,TRANSFERINDETAIL.total,TRANSFERINDETAIL.discountamount,TRANSFERINDETAIL.qtyfree,TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by HSNCODE"

        debSqlReg = ""
        ' Debit notes for the lcr option. The WHERE IIF keeps a party with no bstno whose
        ' STATECODE differs from the company's only when the linked purchase's gross exceeds the
        ' threshold, and keeps any other party only if its bstno is non-empty. Example with a
        ' threshold of 250000: an out-of-state party without bstno whose purchase gross was 300000
        ' is kept, one at 200000 is dropped, and a same-state party without bstno is dropped. The
        ' purchase is found by matching the concatenated retinvno and retinvdate against invno and
        ' invdate.
        debSqlReg = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY2],SUM([crd amt]) AS [DBT AMT2],SUM(quantity)*(-1) AS QTY2,SUM(freequantity)*(-1) AS FREE2,SUM(repqty)*(-1) AS [RPL2],SUM(amt1)*(-1) AS AMOUNT2,SUM(discount)*(-1) AS DISC2,SUM(ntamt1)*(-1) AS [AMT-DISC2]," & sumFldsNeg & "," & fldNetSaleNeg & "," & fldTaxNeg & "," & fldTaxableNeg & "," & cgstNeg & "," & sgstNeg & "," & igstNeg & "," & cessNeg &
            ",First(unitname) AS UNITNM from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno , Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " &
            sumFldsDeb & "," & netSaleSum & "," & taxSumFld & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            inList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") &
            "',purchase.gross >" & unregValue & ",party.bstno <> '') AND Debitdetail.quantity>0 " &
            " group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " &
            " from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by HSNCODE"

        debSql = ""
        ' Debit notes for the lcrall option: the same query without the registration filter. In
        ' both debit queries, quantities, amounts, per-ledger values and totals are negated so
        ' that UNION ALL with purchases nets them, while [DBT QTY2] and [DBT AMT2] keep the
        ' positive debit quantity and amount. Example: purchases of 100 units and a debit note of
        ' 10 under one HSN show QTY 90 and DBT QTY 10.
        debSql = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY2],SUM([crd amt]) AS [DBT AMT2],SUM(quantity)*(-1) AS QTY2,SUM(freequantity)*(-1) AS FREE2,SUM(repqty)*(-1) AS [RPL2],SUM(amt1)*(-1) AS AMOUNT2,SUM(discount)*(-1) AS DISC2,SUM(ntamt1)*(-1) AS [AMT-DISC2]," & sumFldsNeg & "," & fldNetSaleNeg & "," & fldTaxNeg & "," & fldTaxableNeg & "," & cgstNeg & "," & sgstNeg & "," & igstNeg & "," & cessNeg &
            ",First(unitname) AS UNITNM from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " &
            sumFldsDeb & "," & netSaleSum & "," & taxSumFld & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            inList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
            "# AND Debitdetail.quantity>0  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by HSNCODE"

        ' Chooses the final and totals queries. lcrall is tested first, so it wins when both flags
        ' are set, and the debit source is debSql for lcrall and debSqlReg for lcr. qtype 3 unions
        ' purchases, transfer-ins and debit notes; qtype 1 unions purchases and debit notes; qtype
        ' 2 unions transfer-ins and debit notes. UNION ALL keeps identical rows from different
        ' sources, which plain UNION would merge into one and so undercount.
        If lcrall Then
            If qtype = 3 Then
                ' The outer query groups the unioned rows again by HSNNO, sums the numeric columns
                ' and formats them. First(UNITNM) takes the unit name from whichever row comes
                ' first, so an HSN with several units shows only one. totSql runs the same sums
                ' without grouping, giving one row whose columns match the final query without
                ' HSNNO and UNIT.
                mainSql = "Select HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & ",First(UNITNM) as [UNIT] from( " & purSql & " union all " & tinSql & " union all " & debSql & ") group by HSNNO order by HSNNO"
                totSql = "Select Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & purSql & " union all " & tinSql & " union all " & debSql & ") "
            ElseIf qtype = 1 Then
                mainSql = "Select HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & ",First(UNITNM) as [UNIT] from( " & purSql & " union all " & debSql & ") group by HSNNO order by HSNNO"
                totSql = "Select Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & purSql & " union all " & debSql & ") "
            ElseIf qtype = 2 Then
                mainSql = "Select HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & ",First(UNITNM) as [UNIT] from( " & tinSql & " union all " & debSql & ") group by HSNNO order by HSNNO"
                totSql = "Select Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & tinSql & " union all " & debSql & ") "
            End If
        ElseIf lcr Then
            If qtype = 3 Then
                mainSql = "Select HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & ",First(UNITNM) as [UNIT] from( " & purSql & " union all " & tinSql & " union all " & debSqlReg & ") group by HSNNO order by HSNNO"
                totSql = "Select Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & purSql & " union all " & tinSql & " union all " & debSqlReg & ") "
            ElseIf qtype = 1 Then
                mainSql = "Select HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & ",First(UNITNM) as [UNIT] from( " & purSql & " union all " & debSqlReg & ") group by HSNNO order by HSNNO"
                totSql = "Select Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & purSql & " union all " & debSqlReg & ") "
            ElseIf qtype = 2 Then
                mainSql = "Select HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & ",First(UNITNM) as [UNIT] from( " & tinSql & " union all " & debSqlReg & ") group by HSNNO order by HSNNO"
                totSql = "Select Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtFlds2 & "," & fldNetSaleTot & "," & fldTaxTot & "," & fldTaxableTot & "," & cgstTot & "," & sgstTot & "," & igstTot & "," & cessTot & " from( " & tinSql & " union all " & debSqlReg & ") "
            End If
        End If

        ' dtMain is passed ByVal, so assigning a new table replaces only the local reference. The
        ' caller's table loses its rows and columns here, and the filled table reaches the screen
        ' through gsthsn and the grid.
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        ' Runs the chosen final query into a fresh table. Because Format returns text, the amount
        ' columns arrive as strings.
        dtMain = mdlCommon.pmsFillTable(mainSql, asCon)
        dtTot.Clear()
        dtTot.Columns.Clear()
        dtTot.Dispose()
        dtTot = New DataTable
        ' totSql yields a single row of formatted grand totals over all HSN codes.
        dtTot = mdlCommon.pmsFillTable(totSql, asCon)
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
        dtMain.TableName = "HSN DETAIL"
        ' Appends three empty rows and makes the middle one the totals row. Example: with 5 HSN
        ' rows at indexes 0 to 4, rows 5 and 6 are added, totRow becomes 6, and then row 7 is
        ' added. This leaves a blank line on each side of TOTAL.
        dr = dtMain.NewRow()
        dtMain.Rows.Add(dr)
        dr = dtMain.NewRow()
        dtMain.Rows.Add(dr)
        totRow = dtMain.Rows.Count - 1
        dr = dtMain.NewRow()
        dtMain.Rows.Add(dr)
        ' The totals row has no HSNNO column, so dtMain column i takes dtTot column i-1. Copying
        ' starts at column 1 because column 0 holds the TOTAL label.
        lopI = 1
        dtMain.Rows(totRow)(0) = "TOTAL"
        Do Until lopI > dtMain.Columns.Count - 1
            dtMain.Rows(totRow)(lopI) = dtTot.Rows(0)(lopI - 1)
            lopI = lopI + 1
        Loop
        ' The filled table is added to gsthsn's Tables collection under the name HSN DETAIL, set
        ' above.
        gsthsn.Tables.Add(dtMain)
        ' Hides the second panel and docks the container and its first panel to fill, so the first
        ' panel takes the container's whole area.
        frm1.SplitContainer1.Panel2.Visible = False
        frm1.SplitContainer1.Dock = DockStyle.Fill
        frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
        ' The grid is tagged HSNSMRYIN and detached from its previous source, with its rows and
        ' columns cleared before binding. Without this, columns from an earlier binding would
        ' remain beside the new ones.
        dg.Tag = "HSNSMRYIN"
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain
        lopI = 0
        ' Styles every bound column: values and headers are right-aligned at width 110, the TOTAL
        ' row's cells are painted yellow, and the UNIT column is reset to left alignment at width
        ' 70.
        Do Until lopI > dg.Columns.Count - 1
            If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
            dg.Columns(lopI).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(lopI).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Rows(totRow).Cells(lopI).Style.BackColor = Color.Yellow
            dg.Columns(lopI).Width = 110
            If dg.Columns(lopI).Name = "UNIT" Then
                dg.Columns(lopI).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                dg.Columns(lopI).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                dg.Columns(lopI).Width = 70
            End If
            lopI = lopI + 1
        Loop
        ' The HSN code column is styled last, so its left alignment and width of 70 override what
        ' the loop set.
        dg.Columns(0).Width = 70
        dg.Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        ' Closes the progress display once the grid is bound and styled.
        JK_Modprogress.JK_CloseProgressbar(True)

    End Sub
#End Region

End Module
