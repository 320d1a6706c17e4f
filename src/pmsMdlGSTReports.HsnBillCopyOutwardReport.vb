' Builds the outward HSN bill-copy report. For the chosen period it lists, per bill and HSN code,
' quantities, amounts, taxable value, columns for each tax account, and CGST, SGST, IGST and cess
' totals; bills with several HSN rows get a subtotal row, and a grand total closes the table. The
' routine first queries which tax accounts and which HSN values occur in the chosen documents,
' then turns each tax account into generated SQL column expressions. Those expressions go into
' sale, transfer-out and credit-note queries, whose results are unioned and then grouped twice:
' once per bill and HSN, once per bill. The per-bill rows become subtotals inside the detail
' table, which is then stored in gsthsn and bound to the grid. The steps must run in this order,
' because each query string is built from the column strings and lists produced by the steps
' before it.
Imports System.Data.OleDb
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Web.UI.WebControls
Imports System.Reflection.Emit
Imports System.Reflection
Imports System.Linq.Expressions
Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6
Imports Microsoft.VisualBasic.PowerPacks

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' qtype picks the documents read: 1 sales, 2 transfers out, 3 both. lcr adds credit notes
    ''' filtered by GST number and value, and lcrall adds every posted credit note; lcrall is
    ''' checked first, so it wins when both are set. The three rate flags widen the product
    ''' categories read. dtMain is passed ByVal, so the table built here reaches the caller only
    ''' through gsthsn and the grid.
    ''' </summary>
    Private Sub MR_HSNBILLCOPYOUT(frm1 As Object, ByVal dtMain As DataTable, ByVal dg As DataGridView, FromDate As Date, ToDate As Date, ByVal qtype As Integer, ByVal asCon As OleDbConnection, exemptrate As Boolean, nilrate As Boolean, nongstrate As Boolean, Optional ByVal useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)

        ' Any statement that throws is skipped and the next one runs. A failed query therefore
        ' leaves its variable holding whatever it held before, and the routine still goes on to
        ' fill and bind the grid. An error inside a loop does not stop the loop.
        On Error Resume Next

        ' lp and lp2 are shared counters. lp walks tblTaxAc, tblBill, GrdTot and the grid columns
        ' in turn. lp2 walks the total columns of the per-bill query and, for the grand total, the
        ' target column in dtMain.
        Dim lp As Integer, lp2 As Integer
        ' Position in dtMain of the next subtotal row. It advances by each bill's row count and is
        ' later reused for the grand total row.
        Dim insPos As Integer
        Dim colCount As Integer
        Dim Sqlstr10 As String
        Dim strJoin As String
        ' Gross limit read from parameter2. Only creditSql uses it, to decide which credit notes
        ' of parties without a GST number are listed.
        Dim uptolimit As Double
        Dim tblLimit As New DataTable
        Dim tblTaxAc As New DataTable
        Dim tblBill As New DataTable
        Dim tblAcc As New DataTable
        Dim tblPno As DataTable
        ' Holds one CINDEX value per inserted total row: the dtMain index of each bill subtotal
        ' and of the grand total. It is published in gsthsn as HSN TOTAL.
        Dim tblTotIdx As DataTable
        Dim newRow As DataRow
        Dim idxRow As DataRow
        Dim foundRows() As DataRow
        ' Grand totals, one slot per value column of the per-bill query, in that query's column
        ' order.
        Dim GrdTot() As Double
        ' interCount and intraCount count the tblTaxAc rows with a positive percent whose gsttype
        ' is 2 and 0. Only whether each is zero matters when choosing which accounts feed taxable
        ' value.
        Dim pcode As Long, interCount As Long, intraCount As Long
        Dim tblstaxplan As New DataTable
        Dim tblTaxGroupSp As New DataTable
        Dim tblcmpName As New DataTable
        Dim tblshipfrom As New DataTable
        ' SQL fragments appended with OR to the product category filter; each stays empty when its
        ' flag is off.
        Dim exemptCond, nilCond, nonGstCond As String
        Dim accSql, creditAccSql, accList As String
        Dim pnoSql, creditPnoSql, distinctPnoSql, pnoList As String
        ' The column strings come in three layers. The innermost read raw tax-account columns and
        ' alias them with a 4 suffix (PMS4, CGST TAX4, [ON AMT(T)4]). The union-level ones sum
        ' those into a 2 or PMS44 suffix, negated for credit notes. The outer ones format the sum
        ' and drop the suffix. For account 105 named TaxA@1, [105_TaxA@1] becomes [TaxA@1PMS4],
        ' then [TaxA@1PMS44], then [TaxA@1PMS].
        Dim saleSumCols As String = ""
        Dim accName As String = ""
        Dim cgstSum As String = ""
        Dim sgstSum As String = ""
        Dim igstSum As String = ""
        Dim cessSum As String = ""
        Dim onAmtSum As String = ""
        Dim netSaleSum As String = ""
        Dim taxSum As String = ""
        Dim taxFmt As String = ""
        Dim onAmtCol As String = ""
        Dim netSaleCol As String = ""
        Dim fmtCols As String = ""
        Dim fmtTotCols As String = ""
        Dim taxCol, taxableFmt, netSaleFmt, taxableSumCol, netSaleSumCol, taxSumCol As String
        Dim negTaxableCol, negNetSaleCol, negTaxCol, taxableTotFmt, netSaleTotFmt, taxTotFmt As String
        Dim sumTotCols, creditSumCols, negSumTotCols As String
        Dim cgstFmt, sgstFmt, igstFmt, cessFmt As String
        Dim cgstSumCol, sgstSumCol, igstSumCol, cessSumCol As String
        Dim cgstTotFmt, sgstTotFmt, igstTotFmt, cessTotFmt As String
        Dim cgstNeg, sgstNeg, igstNeg, cessNeg As String
        ' sqlMain holds the bill-and-HSN query and billSql the per-bill query. saleSql,
        ' transferSql, creditSql and creditAllSql are the parts those two union.
        Dim sqlMain, saleSql, creditSql, billSql, creditAllSql, transferSql As String

        ' Removes an earlier run's tables before this run adds HSN DETAIL and HSN TOTAL, whose
        ' names would otherwise clash.
        gsthsn.Tables.Clear()
        tblstaxplan = pmsFillTable("Select * from taxplan", asCon)
        ' Reads the gross limit from parameter2. The field name is matched case-insensitively by
        ' comparing its ucase form with an uppercase literal.
        Sqlstr10 = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        tblLimit = pmsFillTable(Sqlstr10, asCon)
        ' A missing row, or a value that Val reads as zero or less, falls back to 250000. A stored
        ' 300000 is used as is, while a non-numeric text gives Val 0 and so 250000.
        If tblLimit.Rows.Count > 0 Then
            If Val(tblLimit.Rows(0).Item("ugross")) > 0 Then
                uptolimit = tblLimit.Rows(0).Item("ugross")
                tblLimit.Dispose()
            Else
                uptolimit = 250000
            End If
        Else
            uptolimit = 250000
        End If

        ' Opens the progress display. Every later JK_ReSetProgressbar call that returns True ends
        ' the sub at once; if that happens before the binding at the end, the grid is left as it
        ' was.
        JK_ShowProgressbar("HSN BILL COPY REPORT ", "Preparing...", frm1, 0, 0, "", False)
        tblTaxGroupSp = pmsFillTable("select * from taxplanstructure", asCon)
        tblcmpName = pmsFillTable("select * from Party", asCon)
        ' Only the first Company row is read, by creditSql, for its STATECODE.
        tblshipfrom = pmsFillTable("select * from Company", asCon)

        ' The FromDate and ToDate arguments are overwritten here, so every query uses the dates
        ' held in P_Dt1 and P_Dt2. Each date is written into Access SQL as #MM/dd/yyyy#; the
        ' backslashes make Format emit literal slashes whatever the regional date separator.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)

        colCount = 0
        exemptCond = ""
        nilCond = ""
        nonGstCond = ""
        ' Categories 1, 0 and null are always read, and each flag adds one more category. For
        ' example, exemptrate alone gives the filter 1 or 0 or 3 or null.
        If exemptrate Then
            exemptCond = " or product.gstProdCategory=3 "
        End If
        If nilrate Then
            nilCond = " or product.gstProdCategory=2 "
        End If
        If nongstrate Then
            nonGstCond = " or product.gstProdCategory=4 "
        End If
        accSql = ""
        creditAccSql = ""

        ' Collects the tax accounts named by taxplan entries on the period's document lines: sales
        ' for qtype 1, transfers out for 2, both for 3, plus credit notes when lcr or lcrall is
        ' set. UNION drops accounts repeated between the parts. For any other qtype accSql stays
        ' empty.
        If qtype = 1 Then
            accSql = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                creditAccSql = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                accSql = accSql & " UNION " & creditAccSql
            End If
        ElseIf qtype = 2 Then
            accSql = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                creditAccSql = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                accSql = accSql & " UNION " & creditAccSql
            End If
        ElseIf qtype = 3 Then
            ' Sqlstr10 and sqlMain serve here only as scratch for the two halves of the union;
            ' both are rebuilt later.
            Sqlstr10 = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            sqlMain = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            accSql = Sqlstr10 & " UNION " & sqlMain
            If lcr Or lcrall Then
                creditAccSql = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                accSql = accSql & " UNION " & creditAccSql
            End If
        End If

        accList = ""
        tblAcc = New DataTable
        ' Runs on its own connection, opened from asCon's connection string and closed by Using,
        ' so asCon is not used for this read.
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da As New OleDbDataAdapter(accSql, cn)
            da.Fill(tblAcc)
        End Using
        If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        accList = "0"
        ' Turns the account codes into an unquoted comma list for IN clauses; codes 105 and 110
        ' give 105,110.
        strJoin = String.Join(",", tblAcc.Rows.Cast(Of Object)().Select(Function(row) row.item("acc_cd")).ToArray())
        accList = strJoin.ToString()
        strJoin = ""
        tblAcc.Dispose()
        ' No tax account in the period ends the report here. At that point gsthsn has already been
        ' cleared, but dtMain and the grid are unchanged.
        If accList = "" Then Exit Sub

        insPos = 1
        tblPno = New DataTable
        pnoSql = ""
        creditPnoSql = ""
        ReDim GrdTot(5)

        ' Default sales query, used unchanged when qtype is not 1, 2 or 3; the branches below
        ' rebuild it.
        pnoSql = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno  where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
        If qtype = 1 Then
            pnoSql = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                ' Credit notes add their product codes too, so HSN values that appear only on
                ' credit notes are also read.
                creditPnoSql = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                pnoSql = pnoSql & " UNION " & creditPnoSql
            End If
        ElseIf qtype = 2 Then
            pnoSql = "select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                creditPnoSql = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                pnoSql = pnoSql & " UNION " & creditPnoSql
            End If
        ElseIf qtype = 3 Then
            ' Sales and transfers out are unioned for qtype 3, with credit notes appended when a
            ' credit flag is set.
            pnoSql = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# Union select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr Or lcrall Then
                creditPnoSql = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                pnoSql = pnoSql & " UNION " & creditPnoSql
            End If
        End If

        pnoList = ""
        distinctPnoSql = ""
        ' The left joins give a null pno1 for documents without detail rows. len(pno1)>0 drops
        ' those rows and empty codes, and distinct removes codes repeated across the unioned
        ' parts.
        distinctPnoSql = "Select distinct pno1 from (" & pnoSql & ") where len(pno1)>0"
        tblPno = New DataTable
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da2 As New OleDbDataAdapter(distinctPnoSql, cn)
            da2.Fill(tblPno)
        End Using
        If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        pnoList = "0"
        ' Product codes are joined without quotes, so the IN list depends on pno1 values that
        ' Access reads as numbers.
        strJoin = String.Join(",", tblPno.Rows.Cast(Of Object)().Select(Function(row) row.item("pno1")).ToArray())
        pnoList = strJoin.ToString()
        strJoin = ""
        tblPno.Dispose()

        ' Maps the product codes to their distinct HSN values (ProdPack), turning null into an
        ' empty string and keeping only products in the allowed categories. Every document query
        ' below filters on this HSN list, not on product codes.
        Sqlstr10 = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & pnoList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "
        tblPno = New DataTable
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString()), da3 As New OleDbDataAdapter(Sqlstr10, cn)
            da3.Fill(tblPno)
        End Using

        pnoList = "0"
        ' Builds a quoted text list, doubling each single quote inside a value so the SQL stays
        ' valid. Values 3004 and A'B give '3004','A''B', and an empty HSN appears as ''.
        strJoin = String.Join("','", tblPno.Rows.Cast(Of Object)().Select(Function(row) row.item("ProdPack").ToString().Replace("'", "''")).ToArray())
        pnoList = "'" & strJoin.ToString() & "'"
        strJoin = ""
        tblPno.Dispose()
        If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        interCount = 0
        intraCount = 0
        ' A row per tax account (accounttype 20) found above and per taxplan percent and
        ' taxplanstructure gsttype. Ordering by pcode fixes the left-to-right order of the
        ' per-account columns in the report; only an account's first row, at its lowest
        ' percent, is used below.
        Sqlstr10 = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" & accList & ")) order by pcode,percent"
        tblTaxAc = pmsFillTable(Sqlstr10, asCon)
        lp = 0
        ' With no row here, none of the column strings is built, and the queries below are
        ' assembled from empty strings.
        If Val(tblTaxAc.Rows.Count) > 0 Then
            ' These counts cover every row, including repeated accounts, because they are taken
            ' before the loop skips any.
            foundRows = tblTaxAc.Select("gsttype=2 and percent>0")
            interCount = foundRows.Length
            foundRows = tblTaxAc.Select("gsttype=0 and percent>0")
            intraCount = foundRows.Length
            For lp = 0 To tblTaxAc.Rows.Count - 1
                ' Skipping a repeated account keeps its column aliases from appearing twice in the
                ' same SELECT.
                If MR_SameLedgerAsRowBefore(tblTaxAc, lp) Then Continue For
                accName = tblTaxAc.Rows(lp)("pname").ToString()
                ' The account name becomes part of generated column names: dots turn into @ and
                ' spaces are removed. pname Tax A. 1 with pcode 105 names the raw column
                ' [105_TaxA@1] and its companions [105_NET_SALE_TaxA@1] and [105_ON_AMT_TaxA@1].
                ' The tax-account tables must carry columns under exactly these names.
                accName = accName.Replace(".", "@").Replace(" ", "")
                pcode = CLng(Val(tblTaxAc.Rows(lp)("pcode").ToString()))
                If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub

                ' A row with a null gsttype joins none of the CGST, SGST, IGST or cess sums, yet
                ' it still adds to taxable value, net sale and Tax(T) below.
                If Not IsDBNull(tblTaxAc.Rows(lp)("gsttype")) Then
                    ' gsttype 0 feeds the SGST TAX column, 2 feeds CGST, 1 feeds IGST and 4 feeds
                    ' CESS. Each term is wrapped in iif so a null sum counts as zero. In Access
                    ' SQL one null term makes the whole added expression null, so 50 plus a null
                    ' would show blank instead of 50.
                    If tblTaxAc.Rows(lp)("gsttype") = 0 Then
                        If sgstSum = "" Then
                            sgstSum = "iif(SUM([" & pcode & "_" & accName & "]) is null,0,SUM([" & pcode & "_" & accName & "]))"
                        Else
                            sgstSum = sgstSum & "+iif(SUM([" & pcode & "_" & accName & "]) is null,0,SUM([" & pcode & "_" & accName & "]))"
                        End If
                    End If
                    If tblTaxAc.Rows(lp)("gsttype") = 2 Then
                        If cgstSum = "" Then
                            cgstSum = "iif(SUM([" & pcode & "_" & accName & "]) is null,0,SUM([" & pcode & "_" & accName & "]))"
                        Else
                            cgstSum = cgstSum & "+iif(SUM([" & pcode & "_" & accName & "]) is null,0,SUM([" & pcode & "_" & accName & "]))"
                        End If
                    End If
                    If tblTaxAc.Rows(lp)("gsttype") = 1 Then
                        If igstSum = "" Then
                            igstSum = "iif(SUM([" & pcode & "_" & accName & "]) is null,0,SUM([" & pcode & "_" & accName & "]))"
                        Else
                            igstSum = igstSum & "+iif(SUM([" & pcode & "_" & accName & "]) is null,0,SUM([" & pcode & "_" & accName & "]))"
                        End If
                    End If
                    If tblTaxAc.Rows(lp)("gsttype") = 4 Then
                        If cessSum = "" Then
                            cessSum = "iif(SUM([" & pcode & "_" & accName & "]) is null,0,SUM([" & pcode & "_" & accName & "]))"
                        Else
                            cessSum = cessSum & "+iif(SUM([" & pcode & "_" & accName & "]) is null,0,SUM([" & pcode & "_" & accName & "]))"
                        End If
                    End If
                End If
                If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub

                ' These three inner column names are the same for every account; they are set
                ' inside the loop but only used after it.
                onAmtCol = "[ON AMT(T)4]"
                netSaleCol = "[NET SALE(T)4]"
                taxCol = "[Tax(T)4]"

                ' The first account starts each list and later accounts append with a leading
                ' comma. The lists therefore follow tblTaxAc order, which is by pcode.
                If saleSumCols = "" Then
                    ' saleSumCols sums each account's three raw columns within one document line.
                    ' Both sales and transfers read these names from Sale_TaxAc.
                    saleSumCols = "SUM([" & pcode & "_NET_SALE_" & accName & "]) AS [NET_SALE_" & accName & "PMS4],SUM([" & pcode & "_ON_AMT_" & accName & "]) AS [ON_AMT_" & accName & "PMS4],SUM([" & pcode & "_" & accName & "]) AS [" & accName & "PMS4]"
                    ' creditSumCols holds the same text; creditSql and creditAllSql read it from
                    ' Credit_TaxAc.
                    creditSumCols = "SUM([" & pcode & "_NET_SALE_" & accName & "]) AS [NET_SALE_" & accName & "PMS4],SUM([" & pcode & "_ON_AMT_" & accName & "]) AS [ON_AMT_" & accName & "PMS4],SUM([" & pcode & "_" & accName & "]) AS [" & accName & "PMS4]"
                    If onAmtSum = "" Then
                        If Not IsDBNull(tblTaxAc.Rows(lp)("gsttype")) Then
                            ' Taxable value and net sale are summed from gsttype 2 and 1
                            ' accounts, gsttype 0 accounts with a zero percent, and accounts
                            ' without a gsttype. Rated gsttype 0 accounts add to them only when
                            ' no rated gsttype 2 account exists (interCount 0) and at least one
                            ' rated gsttype 0 account does. Cess accounts never add.
                            If tblTaxAc.Rows(lp)("gsttype") = 2 Or tblTaxAc.Rows(lp)("gsttype") = 1 Or (tblTaxAc.Rows(lp)("gsttype") = 0 And interCount = 0 And intraCount >= 1) Then
                                onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                                netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                            ElseIf Val(tblTaxAc.Rows(lp)("gsttype").ToString()) = 0 And Val(tblTaxAc.Rows(lp)("percent").ToString()) = 0 Then
                                onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                                netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                            End If
                        Else
                            onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                            netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                        End If
                    Else
                        If Not IsDBNull(tblTaxAc.Rows(lp)("gsttype")) Then
                            If tblTaxAc.Rows(lp)("gsttype") = 2 Or tblTaxAc.Rows(lp)("gsttype") = 1 Or (tblTaxAc.Rows(lp)("gsttype") = 0 And interCount = 0 And intraCount >= 1) Then
                                onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                            ElseIf Val(tblTaxAc.Rows(lp)("gsttype").ToString()) = 0 And Val(tblTaxAc.Rows(lp)("percent").ToString()) = 0 Then
                                onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                            End If
                        Else
                            onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                            netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                        End If
                    End If
                    ' Tax(T) sums every account's raw tax column whatever its gsttype, including
                    ' cess and rows with a null gsttype.
                    taxSum = "iif(SUM([" & pcode & "_" & accName & "])is null,0,SUM([" & pcode & "_" & accName & "]))"
                    ' sumTotCols re-sums the inner PMS4 columns into PMS44 for the union parts.
                    ' negSumTotCols does the same times -1 for credit notes, so a credit of 500
                    ' enters the union as -500 and nets against sales.
                    sumTotCols = "sum([NET_SALE_" & accName & "PMS4]) as [NET_SALE_" & accName & "PMS44], SUM([ON_AMT_" & accName & "PMS4]) AS [ON_AMT_" & accName & "PMS44],SUM([" & accName & "PMS4]) AS [" & accName & "PMS44]"
                    negSumTotCols = "sum([NET_SALE_" & accName & "PMS4])*(-1) as [NET_SALE_" & accName & "PMS44], SUM([ON_AMT_" & accName & "PMS4])*(-1) AS [ON_AMT_" & accName & "PMS44],SUM([" & accName & "PMS4])*(-1) AS [" & accName & "PMS44]"
                    ' fmtCols formats the PMS4 sums straight to display names and is used only by
                    ' the sales-only detail query. fmtTotCols formats the PMS44 sums of the
                    ' unioned queries to the same display names, so both paths produce matching
                    ' columns.
                    fmtCols = "Format(sum([NET_SALE_" & accName & "PMS4]),'########0.00') as [NET_SALE_" & accName & "PMS], Format(SUM([ON_AMT_" & accName & "PMS4]),'########0.00') AS [ON_AMT_" & accName & "PMS],Format(SUM([" & accName & "PMS4]),'########0.00') AS [" & accName & "PMS]"
                    fmtTotCols = "Format(sum([NET_SALE_" & accName & "PMS44]),'########0.00') as [NET_SALE_" & accName & "PMS], Format(SUM([ON_AMT_" & accName & "PMS44]),'########0.00') AS [ON_AMT_" & accName & "PMS],Format(SUM([" & accName & "PMS44]),'########0.00') AS [" & accName & "PMS]"
                Else
                    saleSumCols = saleSumCols & ",SUM([" & pcode & "_NET_SALE_" & accName & "]) AS [NET_SALE_" & accName & "PMS4],SUM([" & pcode & "_ON_AMT_" & accName & "]) AS [ON_AMT_" & accName & "PMS4],SUM([" & pcode & "_" & accName & "]) AS [" & accName & "PMS4]"
                    creditSumCols = creditSumCols & ",SUM([" & pcode & "_NET_SALE_" & accName & "]) AS [NET_SALE_" & accName & "PMS4],SUM([" & pcode & "_ON_AMT_" & accName & "]) AS [ON_AMT_" & accName & "PMS4],SUM([" & pcode & "_" & accName & "]) AS [" & accName & "PMS4]"
                    ' onAmtSum can still be empty on a later account if none of the earlier ones
                    ' qualified; the first that does starts the sum without a plus. Example:
                    ' gsttype 0 at 9 percent (pcode 101), gsttype 2 at 9 percent (102) and gsttype
                    ' 4 at 1 percent (103) give interCount 1. So 101 is skipped, 102 starts the
                    ' sum and 103 never adds. Taxable value and net sale come from 102 alone,
                    ' while Tax(T) adds all three accounts.
                    If onAmtSum = "" Then
                        If Not IsDBNull(tblTaxAc.Rows(lp)("gsttype")) Then
                            If tblTaxAc.Rows(lp)("gsttype") = 2 Or tblTaxAc.Rows(lp)("gsttype") = 1 Or (tblTaxAc.Rows(lp)("gsttype") = 0 And interCount = 0 And intraCount >= 1) Then
                                onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                                netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                            ElseIf Val(tblTaxAc.Rows(lp)("gsttype").ToString()) = 0 And Val(tblTaxAc.Rows(lp)("percent").ToString()) = 0 Then
                                onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                                netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                            End If
                        Else
                            onAmtSum = "iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                            netSaleSum = "iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                        End If
                    Else
                        If Not IsDBNull(tblTaxAc.Rows(lp)("gsttype")) Then
                            If tblTaxAc.Rows(lp)("gsttype") = 2 Or tblTaxAc.Rows(lp)("gsttype") = 1 Or (tblTaxAc.Rows(lp)("gsttype") = 0 And interCount = 0 And intraCount >= 1) Then
                                onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                            ElseIf Val(tblTaxAc.Rows(lp)("gsttype").ToString()) = 0 And Val(tblTaxAc.Rows(lp)("percent").ToString()) = 0 Then
                                onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                                netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                            End If
                        Else
                            onAmtSum = onAmtSum & "+iif(SUM([" & pcode & "_ON_AMT_" & accName & "])is null,0,SUM([" & pcode & "_ON_AMT_" & accName & "]))"
                            netSaleSum = netSaleSum & "+iif(SUM([" & pcode & "_NET_SALE_" & accName & "])is null,0,SUM([" & pcode & "_NET_SALE_" & accName & "]))"
                        End If
                    End If
                    taxSum = taxSum & "+iif(SUM([" & pcode & "_" & accName & "])is null,0,SUM([" & pcode & "_" & accName & "]))"
                    sumTotCols = sumTotCols & ",sum([NET_SALE_" & accName & "PMS4]) as [NET_SALE_" & accName & "PMS44], SUM([ON_AMT_" & accName & "PMS4]) AS [ON_AMT_" & accName & "PMS44],SUM([" & accName & "PMS4]) AS [" & accName & "PMS44]"
                    negSumTotCols = negSumTotCols & ",sum([NET_SALE_" & accName & "PMS4])*(-1) as [NET_SALE_" & accName & "PMS44], SUM([ON_AMT_" & accName & "PMS4])*(-1) AS [ON_AMT_" & accName & "PMS44],SUM([" & accName & "PMS4])*(-1) AS [" & accName & "PMS44]"
                    fmtCols = fmtCols & ",Format(sum([NET_SALE_" & accName & "PMS4]),'########0.00') as [NET_SALE_" & accName & "PMS], Format(SUM([ON_AMT_" & accName & "PMS4]),'########0.00') AS [ON_AMT_" & accName & "PMS],Format(SUM([" & accName & "PMS4]),'########0.00') AS [" & accName & "PMS]"
                    fmtTotCols = fmtTotCols & ",Format(sum([NET_SALE_" & accName & "PMS44]),'########0.00') as [NET_SALE_" & accName & "PMS], Format(SUM([ON_AMT_" & accName & "PMS44]),'########0.00') AS [ON_AMT_" & accName & "PMS],Format(SUM([" & accName & "PMS44]),'########0.00') AS [" & accName & "PMS]"
                End If
                If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
            Next

            ' When no account of a type exists, the inner column is the text '0.00' under the same
            ' alias. Every later layer still finds [CGST TAX4], and the union parts keep equal
            ' column counts. SGST, IGST and cess below work the same way.
            If cgstSum = "" Then
                cgstSum = "'0.00' AS [CGST TAX4]"
                cgstFmt = "Format(SUM([CGST TAX4]),'########0.00') AS [CGST TAX]"
                cgstSumCol = "SUM([CGST TAX4]) AS [CGST TAX2]"
                cgstTotFmt = "Format(SUM([CGST TAX2]),'########0.00') AS [CGST TAX]"
                cgstNeg = "SUM([CGST TAX4])*(-1) AS [CGST TAX2]"
            Else
                ' Otherwise the terms, joined with +, are wrapped in parentheses so the alias
                ' applies to the whole sum.
                cgstSum = "(" & cgstSum & ") AS [CGST TAX4]"
                cgstFmt = "Format(SUM([CGST TAX4]),'########0.00') AS [CGST TAX]"
                cgstSumCol = "SUM([CGST TAX4]) AS [CGST TAX2]"
                cgstTotFmt = "Format(SUM([CGST TAX2]),'########0.00') AS [CGST TAX]"
                cgstNeg = "SUM([CGST TAX4])*(-1) AS [CGST TAX2]"
            End If
            If sgstSum = "" Then
                sgstSum = "'0.00' AS [SGST TAX4]"
                sgstFmt = "Format(SUM([SGST TAX4]),'########0.00') AS [SGST TAX]"
                sgstSumCol = "SUM([SGST TAX4]) AS [SGST TAX2]"
                sgstTotFmt = "Format(SUM([SGST TAX2]),'########0.00') AS [SGST TAX]"
                sgstNeg = "SUM([SGST TAX4])*(-1) AS [SGST TAX2]"
            Else
                sgstSum = "(" & sgstSum & ") AS [SGST TAX4]"
                sgstFmt = "Format(SUM([SGST TAX4]),'########0.00') AS [SGST TAX]"
                sgstSumCol = "SUM([SGST TAX4]) AS [SGST TAX2]"
                sgstTotFmt = "Format(SUM([SGST TAX2]),'########0.00') AS [SGST TAX]"
                sgstNeg = "SUM([SGST TAX4])*(-1) AS [SGST TAX2]"
            End If
            If igstSum = "" Then
                igstSum = "'0.00' AS [IGST TAX4]"
                igstFmt = "Format(SUM([IGST TAX4]),'########0.00') AS [IGST TAX]"
                igstSumCol = "SUM([IGST TAX4]) AS [IGST TAX2]"
                igstTotFmt = "Format(SUM([IGST TAX2]),'########0.00') AS [IGST TAX]"
                igstNeg = "SUM([IGST TAX4])*(-1) AS [IGST TAX2]"
            Else
                igstSum = "(" & igstSum & ") AS [IGST TAX4]"
                igstFmt = "Format(SUM([IGST TAX4]),'########0.00') AS [IGST TAX]"
                igstSumCol = "SUM([IGST TAX4]) AS [IGST TAX2]"
                igstTotFmt = "Format(SUM([IGST TAX2]),'########0.00') AS [IGST TAX]"
                igstNeg = "SUM([IGST TAX4])*(-1) AS [IGST TAX2]"
            End If
            If cessSum = "" Then
                cessSum = "'0.00' AS [CESS4]"
                cessFmt = "Format(SUM([CESS4]),'########0.00') AS [CESS]"
                cessSumCol = "SUM([CESS4]) AS [CESS2]"
                cessTotFmt = "Format(SUM([CESS2]),'########0.00') AS [CESS]"
                cessNeg = "SUM([CESS4])*(-1) AS [CESS2]"
            Else
                cessSum = "(" & cessSum & ") AS [CESS4]"
                cessFmt = "Format(SUM([CESS4]),'########0.00') AS [CESS]"
                cessSumCol = "SUM([CESS4]) AS [CESS2]"
                cessTotFmt = "Format(SUM([CESS2]),'########0.00') AS [CESS]"
                cessNeg = "SUM([CESS4])*(-1) AS [CESS2]"
            End If

            ' Taxable value, net sale and tax total follow the same three layers as the tax types;
            ' TAXABLE VALUE is read from the [ON AMT(T)4] column.
            onAmtSum = "(" & onAmtSum & ") AS " & onAmtCol
            taxableFmt = "Format(SUM(" & onAmtCol & "),'########0.00') AS [TAXABLE VALUE]"
            taxableSumCol = "SUM(" & onAmtCol & ") AS [TAXABLE VALUE2]"
            negTaxableCol = "SUM(" & onAmtCol & ")*(-1) AS [TAXABLE VALUE2]"
            netSaleSum = "(" & netSaleSum & ") AS " & netSaleCol
            netSaleFmt = "Format(SUM(" & netSaleCol & "),'########0.00') AS [NET SALE(T)]"
            netSaleSumCol = "SUM(" & netSaleCol & ") AS [NET SALE(T)2]"
            negNetSaleCol = "SUM(" & netSaleCol & ")*(-1) AS [NET SALE(T)2]"
            taxSum = "(" & taxSum & ") AS " & taxCol
            taxFmt = "Format(SUM(" & taxCol & "),'########0.00') AS [Tax(T)]"
            taxSumCol = "SUM(" & taxCol & ") AS [Tax(T)2]"
            negTaxCol = "SUM(" & taxCol & ")*(-1) AS [Tax(T)2]"
            taxableTotFmt = "Format(SUM([TAXABLE VALUE2]),'########0.00') AS [TAXABLE VALUE]"
            netSaleTotFmt = "Format(SUM([NET SALE(T)2]),'########0.00') AS [NET SALE(T)]"
            taxTotFmt = "Format(SUM([Tax(T)2]),'########0.00') AS [Tax(T)]"
        End If
        If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        sqlMain = ""
        ' Sales detail at bill and HSN level. It is used only for qtype 1 when neither lcr nor
        ' lcrall is set; every other case replaces sqlMain below.
        sqlMain = "Select INVNO,INVDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY],SUM([crd amt]) AS [CR AMT],SUM(quantity) AS QTY,SUM(freequantity) AS FREE,SUM(repqty) AS [RPL],SUM(amt1) AS AMOUNT,SUM(discount) AS DISC,SUM(ntamt1) AS [AMT-DISC]," &
            fmtCols & "," & netSaleFmt & "," & taxFmt & "," & taxableFmt & "," & cgstFmt & "," & sgstFmt & "," & igstFmt & "," & cessFmt &
            ", GROSS,CSNO from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            saleSumCols & "," & netSaleSum & "," & taxSum & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            pnoList & ") and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
            "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND saledetail.quantity > 0  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by INVNO,CSNO,GROSS,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE ORDER BY INVDATE,CSNO,IIF(HSNCODE='','BLANK',HSNCODE)"

        saleSql = ""
        ' saleSql returns the same rows as the detail query, but unformatted and with 2 and PMS44
        ' suffixes, the date as BILLDATE and the state as STATE2, so an outer query can sum it
        ' together with other parts. Its select list must keep the same columns in the same order
        ' as transferSql and the credit queries, because UNION ALL pairs columns by position.
        saleSql = "Select INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY2],SUM([crd amt]) AS [CR AMT2],SUM(quantity) AS QTY2,SUM(freequantity) AS FREE2,SUM(repqty) AS [RPL2],SUM(amt1) AS AMOUNT2,SUM(discount) AS DISC2,SUM(ntamt1) AS [AMT-DISC2]," &
            sumTotCols & "," & netSaleSumCol & "," & taxSumCol & "," & taxableSumCol & "," & cgstSumCol & "," & sgstSumCol & "," & igstSumCol & "," & cessSumCol &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount as amt1,saledetail.discount,(saledetail.amount-saledetail.discount) AS ntamt1,(saledetail.freequantity*saledetail.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            saleSumCols & "," & netSaleSum & "," & taxSum & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            pnoList & ") and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
            "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND saledetail.quantity > 0  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet,saledetail.amount,saledetail.discount,saledetail.freequantity,saledetail.rate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by INVNO,CSNO,GROSS,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE"

        transferSql = ""
        ' Transfers out share the sales shape and are matched to Sale_TaxAc by invoice number, so
        ' their tax columns come from that table too.
        transferSql = "Select INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY2],SUM([crd amt]) AS [CR AMT2],SUM(quantity) AS QTY2,SUM(freequantity) AS FREE2,SUM(repqty) AS [RPL2],SUM(amt1) AS AMOUNT2,SUM(discount) AS DISC2,SUM(ntamt1) AS [AMT-DISC2]," &
            sumTotCols & "," & netSaleSumCol & "," & taxSumCol & "," & taxableSumCol & "," & cgstSumCol & "," & sgstSumCol & "," & igstSumCol & "," & cessSumCol &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype,TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  TRANSFEROUTDETAIL.TAXPER ,sale_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype as StateType, TRANSFEROUTDETAIL.quantity ,   TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount as amt1,TRANSFEROUTDETAIL.discount,(TRANSFEROUTDETAIL.amount-TRANSFEROUTDETAIL.discount) AS ntamt1,(TRANSFEROUTDETAIL.freequantity*TRANSFEROUTDETAIL.rate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            saleSumCols & "," & netSaleSum & "," & taxSum & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from ((((( TRANSFEROUT left join Sale_TaxAc On TRANSFEROUT.invno=Sale_TaxAc.invno )left join party On TRANSFEROUT.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN TRANSFEROUTDETAIL On (SALE_TAXaC.INVNO=TRANSFEROUTDETAIL.INVNO And SALE_TAXaC.PNO1=TRANSFEROUTDETAIL.PNO1 And SALE_TAXaC.BATCHNO=TRANSFEROUTDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(TRANSFEROUTDETAIL.productpos Is null,0,TRANSFEROUTDETAIL.productpos)))   left join product On TRANSFEROUTDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            pnoList & ") and TRANSFEROUT.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
            "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND TRANSFEROUTDETAIL.quantity > 0  group by TRANSFEROUT.invno,TRANSFEROUT.seriesname,TRANSFEROUT.csno , TRANSFEROUT.invdate, TRANSFEROUT.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, TRANSFEROUT.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,TRANSFEROUTDETAIL.TAXPER ,sale_taxac.prodpos,TRANSFEROUTDETAIL.productpos, product.producttype,product.gstProdCategory, TRANSFEROUTDETAIL.batchno,  TRANSFEROUT.invtype, TRANSFEROUTDETAIL.quantity ,  TRANSFEROUTDETAIL.freequantity , TRANSFEROUTDETAIL.repqty, TRANSFEROUTDETAIL.tax , TRANSFEROUTDETAIL.discountrs, TRANSFEROUTDETAIL.DisForNet,TRANSFEROUTDETAIL.amount,TRANSFEROUTDETAIL.discount,TRANSFEROUTDETAIL.freequantity,TRANSFEROUTDETAIL.rate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by INVNO,CSNO,GROSS,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE"

        ' Credit notes enter the union with quantity, free, replacement, amount, discount and
        ' every value and tax column multiplied by -1, so bill-level sums net them out. Their
        ' positive quantity and amount are kept apart in CR QTY and CR AMT, which sales fill with
        ' 0. Only credit notes with postinginaccount True are read, and the credit number appears
        ' in the INVNO column.
        creditSql = ""
        ' The linked sale is found through retinvno, either as a whole or less a "SALE-" or
        ' "TOUT-" prefix, so "SALE-123" also matches sale invno 123.
        ' A party with no GST number whose state differs from the first Company
        ' row passes only when that sale's gross is above uptolimit. Every other party passes
        ' only with a non-empty GST number. With the default limit of 250000, such a credit
        ' note against a sale of 300000 is listed and one against 200000 is not.
        creditSql = "Select INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY2],SUM([crd amt]) AS [CR AMT2],SUM(quantity)*(-1) AS QTY2,SUM(freequantity)*(-1) AS FREE2,SUM(repqty)*(-1) AS [RPL2],SUM(amt1)*(-1) AS AMOUNT2,SUM(discount)*(-1) AS DISC2,SUM(ntamt1)*(-1) AS [AMT-DISC2]," &
            negSumTotCols & "," & negNetSaleCol & "," & negTaxCol & "," & negTaxableCol & "," & cgstNeg & "," & sgstNeg & "," & igstNeg & "," & cessNeg &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " &
            creditSumCols & "," & netSaleSum & "," & taxSum & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True And  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            pnoList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
            "# and iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & tblshipfrom.Rows(0)("STATECODE") &
            "',sale.gross >" & uptolimit & ",party.bstno <> '') AND Creditdetail.quantity>0 " &
            " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " &
            " from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by INVNO,CSNO,GROSS,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE"

        creditAllSql = ""
        ' creditAllSql is creditSql without the GST-number and gross-limit condition. It reads
        ' every posted credit note in the period whose lines pass the HSN and category filters.
        creditAllSql = "Select INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [CR QTY2],SUM([crd amt]) AS [CR AMT2],SUM(quantity)*(-1) AS QTY2,SUM(freequantity)*(-1) AS FREE2,SUM(repqty)*(-1) AS [RPL2],SUM(amt1)*(-1) AS AMOUNT2,SUM(discount)*(-1) AS DISC2,SUM(ntamt1)*(-1) AS [AMT-DISC2]," &
            negSumTotCols & "," & negNetSaleCol & "," & negTaxCol & "," & negTaxableCol & "," & cgstNeg & "," & sgstNeg & "," & igstNeg & "," & cessNeg &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet,Creditdetail.amount as amt1,Creditdetail.discount,(Creditdetail.amount-Creditdetail.discount) AS ntamt1,(Creditdetail.quantityfree*Creditdetail.rate1) as frvalue,Creditdetail.quantity AS [crd qty],Creditdetail.amount as [crd amt], " &
            creditSumCols & "," & netSaleSum & "," & taxSum & "," & onAmtSum & "," & cgstSum & "," & sgstSum & "," & igstSum & "," & cessSum &
            " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.postinginaccount=True And IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            pnoList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & exemptCond & " " & nilCond & " " & nonGstCond &
            "  or product.gstProdCategory is null ) AND Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
            "# AND Creditdetail.quantity>0  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount,Creditdetail.amount,Creditdetail.quantityfree,Creditdetail.rate1 ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by INVNO,CSNO,GROSS,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE"

        ' In each branch below, sqlMain lists bill-and-HSN rows and billSql gives one total row
        ' per bill over the same union.
        If lcrall Then
            If qtype = 3 Then
                ' Groups the unioned parts per bill and HSN, formats every sum to two decimals and
                ' the date as dd/MM/yy, and orders by date, CSNO and HSN. CSNO stays the last
                ' column; it is removed after loading.
                sqlMain = "Select INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & saleSql & " union all " & transferSql & " union all " & creditAllSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by BILLDATE,CSNO,HSNNO"
                ' Gives one row per bill, keyed by INVNO, CSNO and BILLDATE. PCOUNT counts the
                ' bill's rows in the union, one per HSN from each part, and tells the subtotal
                ' step how many detail rows the bill occupies. Columns from index 4 onward line
                ' up, in order, with the detail columns from index 6 onward.
                billSql = "Select INVNO,CSNO,BILLDATE,COUNT(HSNNO) AS PCOUNT,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT] from( " & saleSql & " union all " & transferSql & " union all " & creditAllSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO order by BILLDATE,CSNO"
            ElseIf qtype = 1 Then
                ' Sales with every posted credit note; this is the qtype 3 shape without the
                ' transfer part.
                sqlMain = "Select INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & saleSql & " union all " & creditAllSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by BILLDATE,CSNO,HSNNO"
                billSql = "Select INVNO,CSNO,BILLDATE,COUNT(HSNNO) AS PCOUNT,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT] from( " & saleSql & " union all " & creditAllSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO order by BILLDATE,CSNO"
            ElseIf qtype = 2 Then
                ' Transfers out with every posted credit note.
                sqlMain = "Select INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & transferSql & " union all " & creditAllSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by BILLDATE,CSNO,HSNNO"
                billSql = "Select INVNO,CSNO,BILLDATE,COUNT(HSNNO) AS PCOUNT,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT] from( " & transferSql & " union all " & creditAllSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO order by BILLDATE,CSNO"
            End If
        ElseIf lcr Then
            If qtype = 3 Then
                ' Same queries as under lcrall, but built on creditSql, so credit notes must pass
                ' the GST-number and gross-limit condition.
                sqlMain = "Select INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & saleSql & " union all " & transferSql & " union all " & creditSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by BILLDATE,CSNO,HSNNO"
                billSql = "Select INVNO,CSNO,BILLDATE,COUNT(HSNNO) AS PCOUNT,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT] from( " & saleSql & " union all " & transferSql & " union all " & creditSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO order by BILLDATE,CSNO"
            ElseIf qtype = 1 Then
                sqlMain = "Select INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & saleSql & " union all " & creditSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by BILLDATE,CSNO,HSNNO"
                billSql = "Select INVNO,CSNO,BILLDATE,COUNT(HSNNO) AS PCOUNT,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT] from( " & saleSql & " union all " & creditSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO order by BILLDATE,CSNO"
            ElseIf qtype = 2 Then
                sqlMain = "Select INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & transferSql & " union all " & creditSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by BILLDATE,CSNO,HSNNO"
                billSql = "Select INVNO,CSNO,BILLDATE,COUNT(HSNNO) AS PCOUNT,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT] from( " & transferSql & " union all " & creditSql &
                    ") group by BILLDATE,CSNO,GROSS,INVNO order by BILLDATE,CSNO"
            End If
        Else
            ' Without credit notes only the qtype's own parts are read. Sales alone keep the
            ' detail query built first; transfers, alone or with sales, are grouped as above.
            Sqlstr10 = saleSql
            If qtype = 2 Then Sqlstr10 = transferSql
            If qtype = 3 Then Sqlstr10 = saleSql & " union all " & transferSql
            ' For qtype 1, sqlMain keeps the detail query built at the start; its columns come
            ' straight from fmtCols and its last column is also CSNO. billSql is built for every
            ' qtype from the same source as sqlMain, so both describe the same bills.
            If qtype <> 1 Then
                sqlMain = "Select INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                    fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                    ",format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & Sqlstr10 &
                    ") group by BILLDATE,CSNO,GROSS,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by BILLDATE,CSNO,HSNNO"
            End If
            billSql = "Select INVNO,CSNO,BILLDATE,COUNT(HSNNO) AS PCOUNT,Format(SUM([CR QTY2]),'########0.00') AS [CR QTY],Format(SUM([CR AMT2]),'########0.00') AS [CR AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," &
                fmtTotCols & "," & netSaleTotFmt & "," & taxTotFmt & "," & taxableTotFmt & "," & cgstTotFmt & "," & sgstTotFmt & "," & igstTotFmt & "," & cessTotFmt &
                ",format(GROSS,'########0.00') as [GROSSAMT] from( " & Sqlstr10 &
                ") group by BILLDATE,CSNO,GROSS,INVNO order by BILLDATE,CSNO"
        End If

        ' Empties and disposes the caller's table. Because dtMain is ByVal, the new table assigned
        ' next is seen outside only through gsthsn and the grid.
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        ' If this query fails, dtMain stays the new empty table assigned just above.
        dtMain = pmsFillTable(sqlMain, asCon)
        If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        tblBill.Clear()
        tblBill.Columns.Clear()
        tblBill.Dispose()
        tblBill = New DataTable
        ' If this query fails, tblBill stays empty and no subtotal rows are inserted.
        tblBill = pmsFillTable(billSql, asCon)
        If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub

        ' Drops the last column, CSNO, which only served the ordering. That leaves six leading
        ' columns, INVNO to HSNNO, before the value columns; the subtotal and grand total code
        ' below depends on this offset.
        dtMain.Columns.RemoveAt(dtMain.Columns.Count - 1)
        dtMain.TableName = "HSN DETAIL"
        tblTotIdx = New DataTable
        tblTotIdx.Columns.Add(New DataColumn("CINDEX", GetType(Object)))
        colCount = 0
        ' colCount is the number of total columns after the four keys INVNO, CSNO, BILLDATE and
        ' PCOUNT.
        colCount = tblBill.Columns.Count - 4
        ReDim GrdTot(colCount)
        ' Bills and detail rows are matched only by their order. Both queries sort by date, then
        ' CSNO, so the n-th bill's rows are the next PCOUNT rows of dtMain.
        If tblBill.Rows.Count > 0 Then
            insPos = 0
            For lp = 0 To tblBill.Rows.Count - 1
                If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
                ' Bills with a single HSN row get no subtotal, but their totals still go into
                ' GrdTot.
                If Val(tblBill.Rows(lp)("pcount").ToString()) > 1 Then
                    ' insPos jumps past the bill's rows and the subtotal is inserted there. With
                    ' bills of 3, 1 and 2 rows, the first moves insPos from 0 to 3, inserts at 3
                    ' and moves to 4. The second moves it to 5. The third moves it to 7, inserts
                    ' at 7 and moves to 8, so each subtotal sits right below its bill.
                    insPos = CInt(insPos + Val(tblBill.Rows(lp)("pcount").ToString()))
                    newRow = dtMain.NewRow()
                    dtMain.Rows.InsertAt(newRow, insPos)
                    ' Records the subtotal's row index in tblTotIdx.
                    idxRow = tblTotIdx.NewRow()
                    tblTotIdx.Rows.Add(idxRow)
                    idxRow(0) = insPos
                    ' The HSNNO cell shows TOTAL: followed by the row count, for example TOTAL:3.
                    dtMain.Rows(insPos)("hsnno") = "TOTAL:" & Val(tblBill.Rows(lp)("pcount").ToString())
                    For lp2 = 4 To tblBill.Columns.Count - 1
                        ' Bill column lp2 maps to detail column lp2+2, because the bill query has
                        ' four leading columns and the trimmed detail table has six; column 4, CR
                        ' QTY, lands in column 6. The values are the bill query's formatted
                        ' strings, read back with Val for the grand totals.
                        dtMain.Rows(insPos)(lp2 + 2) = tblBill.Rows(lp)(lp2)
                        GrdTot(lp2 - 4) = GrdTot(lp2 - 4) + Val(tblBill.Rows(lp)(lp2).ToString())
                    Next
                    insPos = insPos + 1
                Else
                    For lp2 = 4 To tblBill.Columns.Count - 1
                        GrdTot(lp2 - 4) = GrdTot(lp2 - 4) + Val(tblBill.Rows(lp)(lp2).ToString())
                    Next
                    insPos = insPos + 1
                End If
                If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
            Next
        End If

        ' dtMain is added to gsthsn before the grand total rows are appended; those rows still
        ' appear there because the same table object is held.
        gsthsn.Tables.Add(dtMain)
        lp = 0
        lp2 = 6
        ' Two empty rows are added and the grand total goes in the second, leaving a blank row
        ' between the last bill and GTOTAL. A third blank row follows it.
        newRow = dtMain.NewRow()
        dtMain.Rows.Add(newRow)
        newRow = dtMain.NewRow()
        dtMain.Rows.Add(newRow)
        ' insPos now points at the grand total row, whose index is recorded as the last CINDEX.
        insPos = dtMain.Rows.Count - 1
        idxRow = tblTotIdx.NewRow()
        tblTotIdx.Rows.Add(idxRow)
        idxRow(0) = insPos
        tblTotIdx.TableName = "HSN TOTAL"
        gsthsn.Tables.Add(tblTotIdx)
        dtMain.Rows(insPos)("hsnno") = "GTOTAL"
        ' Writes GrdTot from column 6 onward, in the same order as the value columns, each
        ' formatted to two decimals; 1234.5 becomes 1234.50.
        For lp = LBound(GrdTot, 1) To UBound(GrdTot, 1)
            If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
            dtMain.Rows(insPos)(lp2) = Format(GrdTot(lp), "########0.00")
            lp2 = lp2 + 1
        Next
        newRow = dtMain.NewRow()
        dtMain.Rows.Add(newRow)

        ' frm1 is an Object, so these calls are late bound and need a form that exposes
        ' SplitContainer1. The second panel is hidden and the first fills the form.
        frm1.SplitContainer1.Panel2.Visible = False
        frm1.SplitContainer1.Dock = DockStyle.Fill
        frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
        ' The grid's Tag names the report shown on it.
        dg.Tag = "HSNBCPYOUT"
        ' The data source is released first, because the rows of a bound grid cannot be cleared
        ' directly; the columns are then regenerated from dtMain.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain
        For lp = 0 To dg.Columns.Count - 1
            If JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then Exit Sub
            ' Columns after HSNNO, which is index 5, hold the values and are right aligned at
            ' width 110.
            If lp > 5 Then
                dg.Columns(lp).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                dg.Columns(lp).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                dg.Columns(lp).Width = 110
            End If
        Next
        ' The fixed widths are set after the loop, so columns 6 and 7, CR QTY and CR AMT, end at
        ' 98 and 70 instead of 110.
        dg.Columns(0).Width = 50
        dg.Columns(1).Width = 60
        dg.Columns(2).Width = 80
        dg.Columns(3).Width = 60
        dg.Columns(4).Width = 165
        dg.Columns(5).Width = 110
        dg.Columns(6).Width = 98
        dg.Columns(7).Width = 70
        ' Reached only when no progress check has ended the sub earlier.
        JK_CloseProgressbar(True)

    End Sub
End Module
