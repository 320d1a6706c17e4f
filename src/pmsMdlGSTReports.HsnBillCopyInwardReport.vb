' Builds an HSN-wise bill copy of inward documents (purchases, transfer-ins or both, optionally
' with debit notes) for the period held in JK_ModCommonForAll, and shows it in a grid. A single
' sub assembles Jet SQL in stages. It first lists the tax accounts and HSN codes used in the
' period, then turns each tax account into sum expressions, then nests detail queries under
' grouping and formatting queries. The queries can therefore only be built after that account
' loop. A row-per-bill query drives the TOTAL rows inserted into the row-per-HSN result and a
' closing GTOTAL row. Both tables go into the shared gsthsn DataSet.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports PMSGSTUTIL

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' The body reads the parameters as follows. qtype 1 reads purchases, 2 reads transfer-ins and
    ''' 3 reads both. lcr adds debit notes filtered by the party's registration; lcrall adds all
    ''' debit notes and wins when both are set. oninvdt filters and sorts on invoice date instead of
    ''' receipt date. exemptrate, nilrate and nongstrate widen the product category filter. dtMain
    ''' is passed by value, so the table built here does not reach the caller through it. The result
    ''' is reached through gsthsn and dg.DataSource. frm1 is late-bound and must expose
    ''' SplitContainer1.
    ''' </summary>
    Private Sub MR_HSNBILLCOPYIN(frm1 As Object, dtMain As DataTable, dg As DataGridView, FromDate As Date, ToDate As Date, qtype As Integer, asCon As OleDb.OleDbConnection, exemptrate As Boolean, nilrate As Boolean, nongstrate As Boolean, oninvdt As Boolean, Optional useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional lcrall As Boolean = False, Optional pflag As Boolean = False)
        ' Any runtime error raised in this sub moves execution to the next statement instead of
        ' stopping it. An error in one step therefore lets every later step run on whatever state
        ' that step left behind, so check query text carefully when changing it.
        On Error Resume Next
        Dim f2 As New DataTable
        Dim dtpar As New DataTable
        Dim dr1 As DataRow
        Dim dt9 As New DataTable
        ' Invoice-value threshold used by the filtered debit-note query for unregistered parties
        ' outside the company's state.
        Dim tpgstunreg As Double
        Dim j As Integer
        Dim qurstr As String
        Dim strtmp As String
        Dim taxableFmt As String
        Dim netSaleFmt As String
        Dim taxCol As String
        Dim taxable2 As String
        Dim netSale2 As String
        Dim tax2 As String
        Dim taxable2Neg As String
        Dim netSale2Neg As String
        Dim tax2Neg As String
        Dim taxableFmt2 As String
        Dim netSaleFmt2 As String
        Dim taxFmt2 As String
        Dim sumPms4 As String = ""
        Dim partyTag As String = ""
        Dim cgstExpr As String = ""
        Dim sgstExpr As String = ""
        Dim igstExpr As String = ""
        Dim cessExpr As String = ""
        Dim onAmtExpr As String = ""
        Dim netSaleExpr As String = ""
        Dim taxExpr As String = ""
        Dim taxFmt As String = ""
        Dim onAmtCol As String = ""
        Dim netSaleCol As String = ""
        Dim fmtPms As String = ""
        Dim fmtPms44 As String = ""
        Dim sqrystrall As String
        Dim sqrystrbill As String
        Dim qrstryin As String
        Dim Tregistercnt As String
        Dim qrstry As String
        Dim qrstryinh As String
        Dim qrstryth As String
        Dim dtTplan As New DataTable
        Dim dtTplanst As New DataTable
        Dim dtTpart As New DataTable
        Dim dtTcomp As New DataTable

        ' gsthsn is emptied first because the sub adds its two tables, HSN DETAIL and HSN TOTAL,
        ' to it again further down. Adding a table whose name a DataSet already holds raises an
        ' error, so a second run would fail at that point without this clear.
        gsthsn.Tables.Clear()

        dtTplan = mdlCommon.pmsFillTable("Select * from taxplan", asCon)

        ' Reads the stored threshold from parameter2. A missing row, or a value that Val reads as
        ' zero or less, falls back to 250000. For example, a stored '0' gives 250000 and a stored
        ' '300000' gives 300000.
        qurstr = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"

        f2 = mdlCommon.pmsFillTable(qurstr, asCon)

        If f2.Rows.Count > 0 Then
            If Val(f2.Rows(0)("ugross")) > 0 Then
                tpgstunreg = f2.Rows(0)("ugross")
                f2.Dispose()
            Else
                tpgstunreg = 250000
            End If
        Else
            tpgstunreg = 250000
        End If

        ' Opens the progress display. Every later JK_ReSetProgressbar call that returns True ends
        ' the sub at once, leaving the report unbuilt from that point on.
        JK_Modprogress.JK_ShowProgressbar("HSN BILL COPY REPORT ", "Preparing...", frm1, 0, 0, "", False)

        dtTplanst = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)

        dtTpart = mdlCommon.pmsFillTable("select * from Party", asCon)

        ' Only the first Company row is read later, for its STATECODE. The filtered debit-note
        ' query compares that code with the party's state.
        dtTcomp = mdlCommon.pmsFillTable("select * from Company", asCon)

        Dim iin As Integer
        Dim tcol As Integer
        Dim gt5 As Integer
        Dim strin As String
        Dim qurstra As String
        Dim sumPms44 As String
        Dim sumPms4Debit As String
        Dim cgst2Neg As String
        Dim cgstFmt As String
        Dim sgst2Neg As String
        Dim sgstFmt As String
        Dim igst2Neg As String
        Dim igstFmt As String
        Dim cess2Neg As String
        Dim cessFmt As String
        Dim cgst2 As String
        Dim sgst2 As String
        Dim igst2 As String
        Dim cess2 As String
        Dim sumPms44Neg As String
        Dim cgstFmt2 As String
        Dim sgstFmt2 As String
        Dim igstFmt2 As String
        Dim cessFmt2 As String

        ' The period always comes from these two shared values. Whatever dates the caller passes
        ' in are overwritten here before any query uses them.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2

        Dim dateinv1 As String = ""
        Dim dateinv2 As String = ""
        Dim fdate As String = ""
        Dim billdate As String = ""
        Dim str1 As String = ""
        Dim str2 As String = ""
        Dim str3 As String = ""
        ' Each flag adds one more product category to the filter (gstProdCategory 1, 0 or null)
        ' that every product-level query below repeats. With all three flags off, categories 2, 3
        ' and 4 are left out of the report entirely.
        If exemptrate = True Then
            str1 = " or product.gstProdCategory=3 "
        End If
        If nilrate = True Then
            str2 = " or product.gstProdCategory=2 "
        End If
        If nongstrate = True Then
            str3 = " or product.gstProdCategory=4 "
        End If
        ' oninvdt chooses three things. It picks the date used to filter documents (dateinv1 for
        ' purchases, dateinv2 for transfer-ins) and the column the directly formatted queries sort
        ' on (fdate). It also picks the bracketed column the grouping queries group and sort bills
        ' by (billdate). Debit notes always filter on creditdate either way.
        If oninvdt = True Then
            dateinv1 = "purchase.invdate"
            dateinv2 = "Transferin.invdate"
            fdate = "INVDATE"
            billdate = "[BILLDATE]"
        Else
            dateinv1 = "purchase.sdate"
            dateinv2 = "Transferin.sdate"
            fdate = "SDATE"
            billdate = "[RECV DATE]"
        End If
        Dim billqry As String = ""
        Dim paybillqry As String = ""
        Dim dtbcomb As New DataTable
        ' Collects the distinct tax accounts named on detail lines in the period for the chosen
        ' document kinds. UNION removes duplicates between the parts. A qtype outside 1 to 3
        ' leaves billqry empty, so no rows are read and the sub exits at the empty-list test
        ' below.
        If qtype = 1 Then
            ' Jet date literals sit between # signs and are read month first. The backslash makes
            ' the slash literal, so the text keeps '/' as separator whatever date separator the
            ' current culture uses.
            billqry = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where " & dateinv1 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

            ' Debit notes add their tax accounts only when either debit flag is set. The column
            ' list built later then also covers accounts that appear only on debit notes.
            If lcr = True Or lcrall = True Then
                paybillqry = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                billqry = billqry & " UNION " & paybillqry
            End If
        ElseIf qtype = 2 Then
            billqry = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where " & dateinv2 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

            If lcr = True Or lcrall = True Then
                paybillqry = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                billqry = billqry & " UNION " & paybillqry
            End If
        ElseIf qtype = 3 Then
            qurstr = "select distinct taxplan.account as acc_cd from (purchase inner join purchasedetail on purchase.sno=purchasedetail.sno) inner join taxplan on purchasedetail.taxper=taxplan.taxname where " & dateinv1 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            sqrystrall = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where " & dateinv2 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

            ' For qtype 3 the purchase and transfer-in account lists are merged. Any debit-note
            ' accounts are appended with a further UNION.
            billqry = qurstr & " UNION " & sqrystrall

            If lcr = True Or lcrall = True Then
                paybillqry = "select distinct taxplan.account as acc_cd from (debit inner join debitdetail on debit.creditno=debitdetail.creditno) inner join taxplan on debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                billqry = billqry & " UNION " & paybillqry
            End If
        End If
        strin = ""
        dtbcomb = New DataTable

        ' Runs on a new connection made from asCon's connection string and disposed by the Using
        ' block. The adapter opens and closes that connection around Fill, so asCon's own state is
        ' not touched.
        Using cn As New OleDb.OleDbConnection(asCon.ConnectionString.ToString), adp As New OleDb.OleDbDataAdapter(billqry, cn)
            adp.Fill(dtbcomb)
        End Using

        ' A True result from this call exits the sub. The same check recurs between the remaining
        ' steps and inside every loop below.
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
            Exit Sub
        End If
        strin = "0"

        ' Joins the account codes into a comma list for SQL IN clauses; codes 12, 15 and 40 give
        ' '12,15,40'. With no rows, Join returns an empty string, which the test below turns into
        ' an early exit.
        strtmp = String.Join(",", dtbcomb.Rows.Cast(Of Object).Select(Function(row) row.item("acc_cd")).ToArray)

        strin = strtmp.ToString
        strtmp = ""
        dtbcomb.Dispose()
        ' No tax account used in the period means no tax columns can be built, so the sub stops
        ' here.
        If strin = "" Then
            Exit Sub
        End If

        Dim dtb1 As New DataTable
        Dim qrprd As String = ""
        Dim qrprdH As String = ""
        ' Resized after the per-bill query runs, to hold the grand total of each summed column.
        Dim gxvat(5) As Double

        ' Lists the product codes on detail lines in the period. This first assignment is replaced
        ' in each of the three qtype branches and stays only when qtype is outside 1 to 3.
        qrprd = "select pno1 from purchase left join purchasedetail on purchase.sno=purchasedetail.sno  where " & dateinv1 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
        If qtype = 1 Then
            qrprd = "select pno1 from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where " & dateinv1 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                qrprdH = "select pno1 from debit left join debitdetail on debit.creditno=debitdetail.creditno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                qrprd = qrprd & " UNION " & qrprdH
            End If
        ElseIf qtype = 2 Then
            qrprd = "select pno1 from transferin left join transferindetail on transferin.sno=transferindetail.sno where " & dateinv2 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                qrprdH = "select pno1 from debit left join debitdetail on debit.creditno=debitdetail.creditno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                qrprd = qrprd & " UNION " & qrprdH
            End If
        ElseIf qtype = 3 Then
            ' For qtype 3 the purchase and transfer-in parts are joined by Union inside one
            ' string. The debit-note part is appended only when a debit flag is set.
            qrprd = "select pno1 from purchase left join purchasedetail on purchase.sno=purchasedetail.sno where " & dateinv1 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# Union select pno1 from transferin left join transferindetail on transferin.sno=transferindetail.sno where " & dateinv2 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                qrprdH = "select pno1 from debit left join debitdetail on debit.creditno=debitdetail.creditno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                qrprd = qrprd & " UNION " & qrprdH
            End If
        End If

        Dim strgroup As String = ""
        ' Wraps the union as a derived table, so DISTINCT removes repeated codes. len(pno1)>0
        ' drops empty codes and also the nulls that the left joins give for documents without
        ' detail rows.
        qurstra = "Select distinct pno1 from (" & qrprd & ") where len(pno1)>0"
        dtb1 = New DataTable
        Using cn As New OleDb.OleDbConnection(asCon.ConnectionString.ToString), adp As New OleDb.OleDbDataAdapter(qurstra, cn)
            adp.Fill(dtb1)
        End Using

        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
            Exit Sub
        End If
        strgroup = "0"
        ' Product codes go into the next IN list unquoted, for example '101,102,205'.
        strtmp = String.Join(",", dtb1.Rows.Cast(Of Object).Select(Function(row) row.item("pno1")).ToArray)
        strgroup = strtmp.ToString
        strtmp = ""
        dtb1.Dispose()

        ' Turns those products into their distinct HSN codes (ProdPack), keeping only the selected
        ' product categories. A null or empty ProdPack becomes '', so every product without a code
        ' falls into one group that later shows as 'BLANK'.
        qurstr = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & strgroup & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & str1 & " " & str2 & " " & str3 & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "
        dtb1 = New DataTable
        Using cn As New OleDb.OleDbConnection(asCon.ConnectionString.ToString), adp As New OleDb.OleDbDataAdapter(qurstr, cn)
            adp.Fill(dtb1)
        End Using
        strgroup = "0"
        ' Builds a quoted list for the IN clauses of the detail queries, doubling any single quote
        ' inside a code. Codes 3004 and 3304 give '3004','3304'. With no rows the list is ''
        ' alone, which matches only products without an HSN code.
        strtmp = String.Join("','", dtb1.Rows.Cast(Of Object).Select(Function(row) row.item("ProdPack").ToString.Replace("'", "''")).ToArray)
        strgroup = "'" & strtmp.ToString & "'"
        strtmp = ""
        dtb1.Dispose()
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
            Exit Sub
        End If

        Dim pcodeval As Long
        Dim cgstcnt As Long = 0
        Dim sgstcnt As Long = 0
        Dim rwchk() As DataRow
        ' A row per tax account (accounttype 20) used in the period and per rate and gsttype.
        ' Ordering by pcode keeps the per-account column order stable between runs; only an
        ' account's first row, at its lowest rate, is used below.
        qurstr = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" & strin & ")) order by pcode,percent"
        ' dtpar holds rows only for accounts that are both in strin and of accounttype 20. An
        ' account in strin with another type gets no report column and adds nothing to any total.
        dtpar = mdlCommon.pmsFillTable(qurstr, asCon)
        j = 0
        If Val(dtpar.Rows.Count) > 0 Then
            ' These count rows, not distinct accounts. cgstcnt is the number of CGST (gsttype 2)
            ' rows with a positive rate, and sgstcnt the number of SGST (gsttype 0) rows with one.
            ' They are only used to decide, below, whether SGST accounts feed the taxable value
            ' and net sale.
            rwchk = dtpar.Select("gsttype=2 and percent>0")
            cgstcnt = rwchk.Length
            rwchk = dtpar.Select("gsttype=0 and percent>0")
            sgstcnt = rwchk.Length
            j = 0
            ' Each kept row does three things. It adds the account's tax to the CGST, SGST, IGST
            ' or cess sum. It adds the account's three columns to the inner, grouping and
            ' formatted select lists. It may also add its base amounts to the taxable value and
            ' net sale sums.
            Do While j <= dtpar.Rows.Count - 1
                If MR_SameLedgerAsRowBefore(dtpar, j) Then
                    j = j + 1
                    Continue Do
                End If
                ' The tag is the account name with dots turned into '@' and spaces removed. With
                ' pcode 12 and name 'Input C.G.S.T' it gives 'InputC@G@S@T'. The detail queries
                ' then read [12_InputC@G@S@T], [12_ON_AMT_InputC@G@S@T] and
                ' [12_NET_SALE_InputC@G@S@T], so those names must exist in the tables they join.
                partyTag = dtpar.Rows(j)("pname").ToString
                partyTag = partyTag.Replace(".", "@").Replace(" ", "")
                ' Val on the text form makes a null pcode 0 rather than raising an error, and CLng
                ' keeps the number whole for the column names.
                pcodeval = CLng(Val(dtpar.Rows(j)("pcode").ToString))
                If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
                    Exit Sub
                End If
                ' A row without gsttype feeds no tax bucket. The mapping follows the aliases given
                ' after the loop: 0 goes to SGST, 2 to CGST, 1 to IGST and 4 to cess. Any other
                ' value reaches only the per-account columns and the Tax total.
                If Not IsDBNull(dtpar.Rows(j)("gsttype")) Then
                    If dtpar.Rows(j)("gsttype") = 0 Then
                        If sgstExpr = "" Then
                            ' Each term is wrapped in iif(... is null,0,...) because in Jet a null
                            ' added to a number yields null. Without it, one account with no
                            ' amount on a line would blank that line's whole SGST sum.
                            sgstExpr = "iif(SUM([" & pcodeval & "_" & partyTag & "]) is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                        Else
                            sgstExpr = sgstExpr & "+iif(SUM([" & pcodeval & "_" & partyTag & "]) is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                        End If
                    End If
                    If dtpar.Rows(j)("gsttype") = 2 Then
                        If cgstExpr = "" Then
                            cgstExpr = "iif(SUM([" & pcodeval & "_" & partyTag & "]) is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                        Else
                            cgstExpr = cgstExpr & "+iif(SUM([" & pcodeval & "_" & partyTag & "]) is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                        End If
                    End If
                    If dtpar.Rows(j)("gsttype") = 1 Then
                        If igstExpr = "" Then
                            igstExpr = "iif(SUM([" & pcodeval & "_" & partyTag & "]) is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                        Else
                            igstExpr = igstExpr & "+iif(SUM([" & pcodeval & "_" & partyTag & "]) is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                        End If
                    End If
                    If dtpar.Rows(j)("gsttype") = 4 Then
                        If cessExpr = "" Then
                            cessExpr = "iif(SUM([" & pcodeval & "_" & partyTag & "]) is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                        Else
                            cessExpr = cessExpr & "+iif(SUM([" & pcodeval & "_" & partyTag & "]) is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                        End If
                    End If
                End If
                If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
                    Exit Sub
                End If
                ' These are the inner-level aliases of taxable value, net sale and total tax.
                ' Throughout, a '4' suffix marks the innermost per-line level, '2' or 'PMS44'
                ' marks the grouping level, and the unsuffixed name marks the formatted output.
                onAmtCol = "[ON AMT(T)4]"
                netSaleCol = "[NET SALE(T)4]"
                taxCol = "[Tax(T)4]"
                ' The first kept account starts every list; later ones are appended with ',' for
                ' select lists or '+' for sums. Both branches apply the same taxable-value rule,
                ' keyed on whether onAmtExpr is still empty.
                If sumPms4 = "" Then
                    ' Inner select list: for each account, its net sale, taxable base and tax,
                    ' summed over the detail rows that the inner GROUP BY puts together.
                    sumPms4 = "SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]) AS [NET_SALE_" & partyTag & "PMS4],SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]) AS [ON_AMT_" & partyTag & "PMS4],SUM([" & pcodeval & "_" & partyTag & "]) AS [" & partyTag & "PMS4]"
                    ' The debit-note queries use this text in place of sumPms4; it is built from
                    ' the same pieces.
                    sumPms4Debit = "SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]) AS [NET_SALE_" & partyTag & "PMS4],SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]) AS [ON_AMT_" & partyTag & "PMS4],SUM([" & pcodeval & "_" & partyTag & "]) AS [" & partyTag & "PMS4]"
                    ' onAmtExpr is tested on its own because the first kept account may not
                    ' qualify for the taxable value. The next qualifying account then starts it.
                    ' For example, an SGST 9% row listed before a CGST 9% row leaves onAmtExpr
                    ' empty until the CGST row arrives.
                    If onAmtExpr = "" Then
                        If Not IsDBNull(dtpar.Rows(j)("gsttype")) Then
                            ' Taxable value and net sale are summed only from some accounts:
                            ' IGST (1), CGST (2), SGST (0) with a zero percent, accounts with
                            ' no gsttype, or any SGST account when no CGST account has a
                            ' positive rate but an SGST one does. SGST accounts with a
                            ' positive rate are skipped while a positive CGST account exists.
                            ' If a bill's CGST and SGST columns both carry a base of 100, the
                            ' taxable value stays 100 rather than 200.
                            If dtpar.Rows(j)("gsttype") = 2 Or dtpar.Rows(j)("gsttype") = 1 Or (dtpar.Rows(j)("gsttype") = 0 And cgstcnt = 0 And sgstcnt >= 1) Then
                                onAmtExpr = "iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                                netSaleExpr = "iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                            ElseIf Val(dtpar.Rows(j)("gsttype").ToString) = 0 And Val(dtpar.Rows(j)("percent").ToString) = 0 Then
                                ' Reached by an SGST row at 0% after the first test has failed,
                                ' that is, when some CGST row has a positive rate or no SGST row
                                ' has one. A bill taxed only at 0% SGST therefore still gets a
                                ' taxable value.
                                onAmtExpr = "iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                                netSaleExpr = "iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                            End If
                        Else
                            onAmtExpr = "iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                            netSaleExpr = "iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                        End If
                    Else
                        If Not IsDBNull(dtpar.Rows(j)("gsttype")) Then
                            If dtpar.Rows(j)("gsttype") = 2 Or dtpar.Rows(j)("gsttype") = 1 Or (dtpar.Rows(j)("gsttype") = 0 And cgstcnt = 0 And sgstcnt >= 1) Then
                                onAmtExpr = onAmtExpr & "+iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                                netSaleExpr = netSaleExpr & "+iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                            ElseIf Val(dtpar.Rows(j)("gsttype").ToString) = 0 And Val(dtpar.Rows(j)("percent").ToString) = 0 Then
                                onAmtExpr = onAmtExpr & "+iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                                netSaleExpr = netSaleExpr & "+iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                            End If
                        Else
                            onAmtExpr = onAmtExpr & "+iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                            netSaleExpr = netSaleExpr & "+iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                        End If
                    End If
                    ' The tax total sums every kept account, whatever its gsttype. It therefore
                    ' equals the CGST, SGST, IGST and cess columns added together, plus any
                    ' account with another gsttype or none.
                    taxExpr = "iif(SUM([" & pcodeval & "_" & partyTag & "])is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                    ' Grouping-level list: re-sums each account's three inner PMS4 columns into
                    ' PMS44 across the detail rows of one bill and HSN code.
                    sumPms44 = "sum([NET_SALE_" & partyTag & "PMS4]) as [NET_SALE_" & partyTag & "PMS44], SUM([ON_AMT_" & partyTag & "PMS4]) AS [ON_AMT_" & partyTag & "PMS44],SUM([" & partyTag & "PMS4]) AS [" & partyTag & "PMS44]"
                    ' The same list negated, for debit notes. Their amounts enter the report with
                    ' the opposite sign and lower the grand totals; tax of 500 on a debit note
                    ' shows as -500.
                    sumPms44Neg = "sum([NET_SALE_" & partyTag & "PMS4])*(-1) as [NET_SALE_" & partyTag & "PMS44], SUM([ON_AMT_" & partyTag & "PMS4])*(-1) AS [ON_AMT_" & partyTag & "PMS44],SUM([" & partyTag & "PMS4])*(-1) AS [" & partyTag & "PMS44]"
                    ' Formatted list for a purchase or transfer-in query run on its own. It
                    ' formats the PMS4 sums straight to text with two decimals and no thousands
                    ' separator, so 1234.5 shows as '1234.50'.
                    fmtPms = "Format(sum([NET_SALE_" & partyTag & "PMS4]),'########0.00') as [NET_SALE_" & partyTag & "PMS], Format(SUM([ON_AMT_" & partyTag & "PMS4]),'########0.00') AS [ON_AMT_" & partyTag & "PMS],Format(SUM([" & partyTag & "PMS4]),'########0.00') AS [" & partyTag & "PMS]"
                    ' Formatted list for the outer queries that sit on unioned grouping-level
                    ' results; it reads PMS44 instead of PMS4.
                    fmtPms44 = "Format(sum([NET_SALE_" & partyTag & "PMS44]),'########0.00') as [NET_SALE_" & partyTag & "PMS], Format(SUM([ON_AMT_" & partyTag & "PMS44]),'########0.00') AS [ON_AMT_" & partyTag & "PMS],Format(SUM([" & partyTag & "PMS44]),'########0.00') AS [" & partyTag & "PMS]"
                Else
                    sumPms4 = sumPms4 & ",SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]) AS [NET_SALE_" & partyTag & "PMS4],SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]) AS [ON_AMT_" & partyTag & "PMS4],SUM([" & pcodeval & "_" & partyTag & "]) AS [" & partyTag & "PMS4]"
                    sumPms4Debit = sumPms4Debit & ",SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]) AS [NET_SALE_" & partyTag & "PMS4],SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]) AS [ON_AMT_" & partyTag & "PMS4],SUM([" & pcodeval & "_" & partyTag & "]) AS [" & partyTag & "PMS4]"
                    If onAmtExpr = "" Then
                        If Not IsDBNull(dtpar.Rows(j)("gsttype")) Then
                            If dtpar.Rows(j)("gsttype") = 2 Or dtpar.Rows(j)("gsttype") = 1 Or (dtpar.Rows(j)("gsttype") = 0 And cgstcnt = 0 And sgstcnt >= 1) Then
                                onAmtExpr = "iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                                netSaleExpr = "iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                            ElseIf Val(dtpar.Rows(j)("gsttype").ToString) = 0 And Val(dtpar.Rows(j)("percent").ToString) = 0 Then
                                onAmtExpr = "iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                                netSaleExpr = "iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                            End If
                        Else
                            onAmtExpr = "iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                            netSaleExpr = "iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                        End If
                    Else
                        If Not IsDBNull(dtpar.Rows(j)("gsttype")) Then
                            If dtpar.Rows(j)("gsttype") = 2 Or dtpar.Rows(j)("gsttype") = 1 Or (dtpar.Rows(j)("gsttype") = 0 And cgstcnt = 0 And sgstcnt >= 1) Then
                                onAmtExpr = onAmtExpr & "+iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                                netSaleExpr = netSaleExpr & "+iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                            ElseIf Val(dtpar.Rows(j)("gsttype").ToString) = 0 And Val(dtpar.Rows(j)("percent").ToString) = 0 Then
                                onAmtExpr = onAmtExpr & "+iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                                netSaleExpr = netSaleExpr & "+iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                            End If
                        Else
                            onAmtExpr = onAmtExpr & "+iif(SUM([" & pcodeval & "_ON_AMT_" & partyTag & "])is null,0,SUM([" & pcodeval & "_ON_AMT_" & partyTag & "]))"
                            netSaleExpr = netSaleExpr & "+iif(SUM([" & pcodeval & "_NET_SALE_" & partyTag & "])is null,0,SUM([" & pcodeval & "_NET_SALE_" & partyTag & "]))"
                        End If
                    End If
                    taxExpr = taxExpr & "+iif(SUM([" & pcodeval & "_" & partyTag & "])is null,0,SUM([" & pcodeval & "_" & partyTag & "]))"
                    sumPms44 = sumPms44 & ",sum([NET_SALE_" & partyTag & "PMS4]) as [NET_SALE_" & partyTag & "PMS44], SUM([ON_AMT_" & partyTag & "PMS4]) AS [ON_AMT_" & partyTag & "PMS44],SUM([" & partyTag & "PMS4]) AS [" & partyTag & "PMS44]"
                    sumPms44Neg = sumPms44Neg & ",sum([NET_SALE_" & partyTag & "PMS4])*(-1) as [NET_SALE_" & partyTag & "PMS44], SUM([ON_AMT_" & partyTag & "PMS4])*(-1) AS [ON_AMT_" & partyTag & "PMS44],SUM([" & partyTag & "PMS4])*(-1) AS [" & partyTag & "PMS44]"
                    fmtPms = fmtPms & ",Format(sum([NET_SALE_" & partyTag & "PMS4]),'########0.00') as [NET_SALE_" & partyTag & "PMS], Format(SUM([ON_AMT_" & partyTag & "PMS4]),'########0.00') AS [ON_AMT_" & partyTag & "PMS],Format(SUM([" & partyTag & "PMS4]),'########0.00') AS [" & partyTag & "PMS]"
                    fmtPms44 = fmtPms44 & ",Format(sum([NET_SALE_" & partyTag & "PMS44]),'########0.00') as [NET_SALE_" & partyTag & "PMS], Format(SUM([ON_AMT_" & partyTag & "PMS44]),'########0.00') AS [ON_AMT_" & partyTag & "PMS],Format(SUM([" & partyTag & "PMS44]),'########0.00') AS [" & partyTag & "PMS]"
                End If
                If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
                    Exit Sub
                End If
                j = j + 1
            Loop
            ' When no account of a kind was found, the column still exists as the constant '0.00'.
            ' Every select list therefore keeps the same set of columns, and the later SUM([CGST
            ' TAX4]) still finds a column to read.
            If cgstExpr = "" Then
                cgstExpr = "'0.00' AS [CGST TAX4]"
                cgstFmt = "Format(SUM([CGST TAX4]),'########0.00') AS [CGST TAX]"
                cgst2 = "SUM([CGST TAX4]) AS [CGST TAX2]"
                cgstFmt2 = "Format(SUM([CGST TAX2]),'########0.00') AS [CGST TAX]"
                cgst2Neg = "SUM([CGST TAX4])*(-1) AS [CGST TAX2]"
            Else
                ' Parentheses keep the '+' chain together as one term before the alias. Two CGST
                ' accounts give (iif(...)+iif(...)) AS [CGST TAX4].
                cgstExpr = "(" & cgstExpr & ") AS [CGST TAX4]"
                cgstFmt = "Format(SUM([CGST TAX4]),'########0.00') AS [CGST TAX]"
                cgst2 = "SUM([CGST TAX4]) AS [CGST TAX2]"
                cgstFmt2 = "Format(SUM([CGST TAX2]),'########0.00') AS [CGST TAX]"
                cgst2Neg = "SUM([CGST TAX4])*(-1) AS [CGST TAX2]"
            End If
            If sgstExpr = "" Then
                sgstExpr = "'0.00' AS [SGST TAX4]"
                sgstFmt = "Format(SUM([SGST TAX4]),'########0.00') AS [SGST TAX]"
                sgst2 = "SUM([SGST TAX4]) AS [SGST TAX2]"
                sgstFmt2 = "Format(SUM([SGST TAX2]),'########0.00') AS [SGST TAX]"
                sgst2Neg = "SUM([SGST TAX4])*(-1) AS [SGST TAX2]"
            Else
                sgstExpr = "(" & sgstExpr & ") AS [SGST TAX4]"
                sgstFmt = "Format(SUM([SGST TAX4]),'########0.00') AS [SGST TAX]"
                sgst2 = "SUM([SGST TAX4]) AS [SGST TAX2]"
                sgstFmt2 = "Format(SUM([SGST TAX2]),'########0.00') AS [SGST TAX]"
                sgst2Neg = "SUM([SGST TAX4])*(-1) AS [SGST TAX2]"
            End If
            If igstExpr = "" Then
                igstExpr = "'0.00' AS [IGST TAX4]"
                igstFmt = "Format(SUM([IGST TAX4]),'########0.00') AS [IGST TAX]"
                igst2 = "SUM([IGST TAX4]) AS [IGST TAX2]"
                igstFmt2 = "Format(SUM([IGST TAX2]),'########0.00') AS [IGST TAX]"
                igst2Neg = "SUM([IGST TAX4])*(-1) AS [IGST TAX2]"
            Else
                igstExpr = "(" & igstExpr & ") AS [IGST TAX4]"
                igstFmt = "Format(SUM([IGST TAX4]),'########0.00') AS [IGST TAX]"
                igst2 = "SUM([IGST TAX4]) AS [IGST TAX2]"
                igstFmt2 = "Format(SUM([IGST TAX2]),'########0.00') AS [IGST TAX]"
                igst2Neg = "SUM([IGST TAX4])*(-1) AS [IGST TAX2]"
            End If
            If cessExpr = "" Then
                cessExpr = "'0.00' AS [CESS4]"
                cessFmt = "Format(SUM([CESS4]),'########0.00') AS [CESS]"
                cess2 = "SUM([CESS4]) AS [CESS2]"
                cessFmt2 = "Format(SUM([CESS2]),'########0.00') AS [CESS]"
                cess2Neg = "SUM([CESS4])*(-1) AS [CESS2]"
            Else
                cessExpr = "(" & cessExpr & ") AS [CESS4]"
                cessFmt = "Format(SUM([CESS4]),'########0.00') AS [CESS]"
                cess2 = "SUM([CESS4]) AS [CESS2]"
                cessFmt2 = "Format(SUM([CESS2]),'########0.00') AS [CESS]"
                cess2Neg = "SUM([CESS4])*(-1) AS [CESS2]"
            End If
            ' Taxable value, net sale and tax get fixed aliases at each level, like the tax
            ' columns: the inner [..(T)4], the grouping [..2] or its negated form, and the
            ' formatted output.
            onAmtExpr = "(" & onAmtExpr & ") AS " & onAmtCol
            taxableFmt = "Format(SUM(" & onAmtCol & "),'########0.00') AS [TAXABLE VALUE]"
            taxable2 = "SUM(" & onAmtCol & ") AS [TAXABLE VALUE2]"
            taxable2Neg = "SUM(" & onAmtCol & ")*(-1) AS [TAXABLE VALUE2]"
            netSaleExpr = "(" & netSaleExpr & ") AS " & netSaleCol
            netSaleFmt = "Format(SUM(" & netSaleCol & "),'########0.00') AS [NET SALE(T)]"
            netSale2 = "SUM(" & netSaleCol & ") AS [NET SALE(T)2]"
            netSale2Neg = "SUM(" & netSaleCol & ")*(-1) AS [NET SALE(T)2]"
            taxExpr = "(" & taxExpr & ") AS " & taxCol
            taxFmt = "Format(SUM(" & taxCol & "),'########0.00') AS [Tax(T)]"
            tax2 = "SUM(" & taxCol & ") AS [Tax(T)2]"
            tax2Neg = "SUM(" & taxCol & ")*(-1) AS [Tax(T)2]"
            ' The outer formatted names read the grouping-level '2' columns. This lets them sit
            ' over a UNION ALL of purchase, transfer-in and debit results that share those names.
            taxableFmt2 = "Format(SUM([TAXABLE VALUE2]),'########0.00') AS [TAXABLE VALUE]"
            netSaleFmt2 = "Format(SUM([NET SALE(T)2]),'########0.00') AS [NET SALE(T)]"
            taxFmt2 = "Format(SUM([Tax(T)2]),'########0.00') AS [Tax(T)]"
        End If
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
            Exit Sub
        End If

        ' Cleared before the directly formatted purchase query is assigned; the qtype and debit
        ' choice further down either keeps that query or replaces it.
        sqrystrall = ""
        ' Purchase-only query with formatted columns. It runs as is only for qtype 1 when
        ' neither lcr nor lcrall is set; the blocks below replace it otherwise.
        sqrystrall = "Select SNO AS [REC NO],SDATE AS [REC DATE],INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY],SUM([crd amt]) AS [DBT AMT],SUM(quantity) AS QTY,SUM(freequantity) AS FREE,SUM(repqty) AS [RPL],SUM(amt1) AS AMOUNT,SUM(discount) AS DISC,SUM(ntamt1) AS [AMT-DISC]," & fmtPms & "," & netSaleFmt & "," & taxFmt & "," & taxableFmt & "," & cgstFmt & "," & sgstFmt & "," & igstFmt & "," & cessFmt &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype,purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            sumPms4 & "," & netSaleExpr & "," & taxExpr & "," & onAmtExpr & "," & cgstExpr & "," & sgstExpr & "," & igstExpr & "," & cessExpr &
            " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            strgroup & ") and " & dateinv1 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & str1 & " " & str2 & " " & str3 &
            "  or product.gstProdCategory is null ) AND purchasedetail.qtybilled > 0  group by purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by SNO,SDATE,INVNO,GROSS,CSNO,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE ORDER BY " &
            fdate & ",CSNO,IIF(HSNCODE='','BLANK',HSNCODE)"

        ' Purchase part at grouping level. It gives numeric columns with a '2' or 'PMS44' suffix,
        ' one row per bill and HSN code. It has no ORDER BY, because it is only used inside a
        ' union that an outer query sorts. Its second column is named [RECV DATE] to match the
        ' outer queries.
        sqrystrbill = ""
        ' The innermost SELECT DISTINCT (mrsql3) gives one row per detail line with its
        ' tax-account columns. Purchase detail is reached through pur_TaxAc, matched on document,
        ' product, batch and line position, with null positions read as 0. Only lines with a
        ' positive billed quantity and an HSN code in strgroup are kept. mrsql4 sums, per tax
        ' name, the rates of accounts with gsttype 0, 1 or 2, and is left-joined so lines without
        ' a match stay.
        sqrystrbill = "Select SNO AS [REC NO],SDATE AS [RECV DATE],INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY2],SUM([crd amt]) AS [DBT AMT2],SUM(quantity) AS QTY2,SUM(freequantity) AS FREE2,SUM(repqty) AS [RPL2],SUM(amt1) AS AMOUNT2,SUM(discount) AS DISC2,SUM(ntamt1) AS [AMT-DISC2]," & sumPms44 & "," & netSale2 & "," & tax2 & "," & taxable2 & "," & cgst2 & "," & sgst2 & "," & igst2 & "," & cess2 &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype,purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc as csno, purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  PURCHASEDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno , purchasedetail.qtybilled as quantity ,   purchasedetail.qtyfree as freequantity , purchasedetail.qtyrepl as repqty, purchasedetail.tax , 0 as discountrs, 0 as DisForNet,purchasedetail.total as amt1,purchasedetail.discountamount as discount,(purchasedetail.total-purchasedetail.discountamount) AS ntamt1,(purchasedetail.qtyfree*purchasedetail.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            sumPms4 & "," & netSaleExpr & "," & taxExpr & "," & onAmtExpr & "," & cgstExpr & "," & sgstExpr & "," & igstExpr & "," & cessExpr &
            " from ((((( purchase left join pur_TaxAc On purchase.sno=pur_TaxAc.invno )left join party On purchase.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN purchaseDETAIL On (pur_TAXaC.INVNO=purchaseDETAIL.sNO And pur_TAXaC.PNO1=purchaseDETAIL.PNO1 And pur_TAXaC.BATCHNO=purchaseDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif(purchasedetail.productpos Is null,0,purchasedetail.productpos)))   left join product On purchasedetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            strgroup & ") and " & dateinv1 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & str1 & " " & str2 & " " & str3 &
            "  or product.gstProdCategory is null ) AND purchasedetail.qtybilled > 0  group by purchase.invno,purchase.invdate,purchase.sno,purchase.sdate,purchase.autoinc, purchase.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, purchase.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,purchaseDETAIL.TAXPER ,pur_taxac.prodpos,purchasedetail.productpos, product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled ,  purchasedetail.qtyfree , purchasedetail.qtyrepl, purchasedetail.tax ,purchasedetail.total,purchasedetail.discountamount,purchasedetail.qtyfree,purchasedetail.purchaserate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by SNO,SDATE,INVNO,GROSS,CSNO,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE "

        ' Transfer-in twin of the directly formatted purchase query, sorted and read straight from
        ' its own inner level. It is used only for qtype 2 without debit notes. It also joins
        ' pur_TaxAc, matching the transfer-in serial number against its invno.
        qrstryinh = ""
        qrstryinh = "Select SNO AS [REC NO],SDATE AS [REC DATE],INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY],SUM([crd amt]) AS [DBT AMT],SUM(quantity) AS QTY,SUM(freequantity) AS FREE,SUM(repqty) AS [RPL],SUM(amt1) AS AMOUNT,SUM(discount) AS DISC,SUM(ntamt1) AS [AMT-DISC]," & fmtPms & "," & netSaleFmt & "," & taxFmt & "," & taxableFmt & "," & cgstFmt & "," & sgstFmt & "," & igstFmt & "," & cessFmt &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype, TRANSFERIN.invno, TRANSFERIN.invdate, TRANSFERIN.sno, TRANSFERIN.sdate, TRANSFERIN.autoinc as csno,  TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName,  TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,   TRANSFERINDETAIL.TAXPER ,pur_taxac.prodpos, TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory,  TRANSFERINDETAIL.batchno ,  TRANSFERINDETAIL.qtybilled as quantity ,    TRANSFERINDETAIL.qtyfree as freequantity ,  TRANSFERINDETAIL.qtyrepl as repqty,  TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet, TRANSFERINDETAIL.total as amt1, TRANSFERINDETAIL.discountamount as discount,( TRANSFERINDETAIL.total- TRANSFERINDETAIL.discountamount) AS ntamt1,( TRANSFERINDETAIL.qtyfree* TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            sumPms4 & "," & netSaleExpr & "," & taxExpr & "," & onAmtExpr & "," & cgstExpr & "," & sgstExpr & "," & igstExpr & "," & cessExpr &
            " from (((((  TRANSFERIN left join pur_TaxAc On  TRANSFERIN.sno=pur_TaxAc.invno )left join party On  TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN  TRANSFERINDETAIL On (pur_TAXaC.INVNO= TRANSFERINDETAIL.sNO And pur_TAXaC.PNO1= TRANSFERINDETAIL.PNO1 And pur_TAXaC.BATCHNO= TRANSFERINDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif( TRANSFERINDETAIL.productpos Is null,0, TRANSFERINDETAIL.productpos)))   left join product On  TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            strgroup & ") and " & dateinv2 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & str1 & " " & str2 & " " & str3 &
            "  or product.gstProdCategory is null ) AND  TRANSFERINDETAIL.qtybilled > 0  group by  TRANSFERIN.invno, TRANSFERIN.invdate, TRANSFERIN.sno, TRANSFERIN.sdate, TRANSFERIN.autoinc,  TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName,  TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack , TRANSFERINDETAIL.TAXPER ,pur_taxac.prodpos, TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory,  TRANSFERINDETAIL.batchno,  TRANSFERINDETAIL.qtybilled ,   TRANSFERINDETAIL.qtyfree ,  TRANSFERINDETAIL.qtyrepl,  TRANSFERINDETAIL.tax , TRANSFERINDETAIL.total, TRANSFERINDETAIL.discountamount, TRANSFERINDETAIL.qtyfree, TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by SNO,SDATE,INVNO,GROSS,CSNO,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE ORDER BY " &
            fdate & ",CSNO,IIF(HSNCODE='','BLANK',HSNCODE)"

        ' Transfer-in part at grouping level. It has the same column names and order as
        ' sqrystrbill, so the two can be stacked with UNION ALL.
        qrstryth = ""
        qrstryth = "Select SNO AS [REC NO],SDATE AS [RECV DATE],INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY2],SUM([crd amt]) AS [DBT AMT2],SUM(quantity) AS QTY2,SUM(freequantity) AS FREE2,SUM(repqty) AS [RPL2],SUM(amt1) AS AMOUNT2,SUM(discount) AS DISC2,SUM(ntamt1) AS [AMT-DISC2]," & sumPms44 & "," & netSale2 & "," & tax2 & "," & taxable2 & "," & cgst2 & "," & sgst2 & "," & igst2 & "," & cess2 &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype, TRANSFERIN.invno, TRANSFERIN.invdate, TRANSFERIN.sno, TRANSFERIN.sdate, TRANSFERIN.autoinc as csno,  TRANSFERIN.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName,  TRANSFERIN.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,   TRANSFERINDETAIL.TAXPER ,pur_taxac.prodpos, TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory,  TRANSFERINDETAIL.batchno ,  TRANSFERINDETAIL.qtybilled as quantity ,    TRANSFERINDETAIL.qtyfree as freequantity ,  TRANSFERINDETAIL.qtyrepl as repqty,  TRANSFERINDETAIL.tax , 0 as discountrs, 0 as DisForNet, TRANSFERINDETAIL.total as amt1, TRANSFERINDETAIL.discountamount as discount,( TRANSFERINDETAIL.total- TRANSFERINDETAIL.discountamount) AS ntamt1,( TRANSFERINDETAIL.qtyfree* TRANSFERINDETAIL.purchaserate) as frvalue,0 AS [crd qty],'0.00' as [crd amt], " &
            sumPms4 & "," & netSaleExpr & "," & taxExpr & "," & onAmtExpr & "," & cgstExpr & "," & sgstExpr & "," & igstExpr & "," & cessExpr &
            " from (((((  TRANSFERIN left join pur_TaxAc On  TRANSFERIN.sno=pur_TaxAc.invno )left join party On  TRANSFERIN.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN  TRANSFERINDETAIL On (pur_TAXaC.INVNO= TRANSFERINDETAIL.sNO And pur_TAXaC.PNO1= TRANSFERINDETAIL.PNO1 And pur_TAXaC.BATCHNO= TRANSFERINDETAIL.BATCHNO And iif(pur_taxac.prodpos Is null,0,pur_taxac.prodpos)=iif( TRANSFERINDETAIL.productpos Is null,0, TRANSFERINDETAIL.productpos)))   left join product On  TRANSFERINDETAIL.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            strgroup & ") and " & dateinv2 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & str1 & " " & str2 & " " & str3 &
            "  or product.gstProdCategory is null ) AND  TRANSFERINDETAIL.qtybilled > 0  group by  TRANSFERIN.invno, TRANSFERIN.invdate, TRANSFERIN.sno, TRANSFERIN.sdate, TRANSFERIN.autoinc,  TRANSFERIN.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName,  TRANSFERIN.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack , TRANSFERINDETAIL.TAXPER ,pur_taxac.prodpos, TRANSFERINDETAIL.productpos, product.producttype,product.gstProdCategory,  TRANSFERINDETAIL.batchno,  TRANSFERINDETAIL.qtybilled ,   TRANSFERINDETAIL.qtyfree ,  TRANSFERINDETAIL.qtyrepl,  TRANSFERINDETAIL.tax , TRANSFERINDETAIL.total, TRANSFERINDETAIL.discountamount, TRANSFERINDETAIL.qtyfree, TRANSFERINDETAIL.purchaserate ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname  group by SNO,SDATE,INVNO,GROSS,CSNO,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE "

        ' Debit-note part at grouping level, with quantities and amounts negated. [DBT QTY2] and
        ' [DBT AMT2] carry the debit's own quantity and amount with the sign kept. The credit
        ' number and date fill both the bill and the receipt columns, and [crd qty] comes from the
        ' debit quantity.
        qrstryin = ""
        ' Each debit line joins its original purchase by concatenating return invoice number and
        ' date on both sides. A party with a GST number is kept. A party without one whose state
        ' differs from the company's is kept only if that purchase's gross exceeds tpgstunreg.
        ' With the default 250000, a return against a 300000 purchase is kept and one against
        ' 200000 dropped. Unregistered parties in the company's state, and lines with no matching
        ' purchase, are dropped.
        qrstryin = "Select SNO AS [REC NO],SDATE AS [RECV DATE],INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY2],SUM([crd amt]) AS [DBT AMT2],SUM(quantity)*(-1) AS QTY2,SUM(freequantity)*(-1) AS FREE2,SUM(repqty)*(-1) AS [RPL2],SUM(amt1)*(-1) AS AMOUNT2,SUM(discount)*(-1) AS DISC2,SUM(ntamt1)*(-1) AS [AMT-DISC2]," & sumPms44Neg & "," & netSale2Neg & "," & tax2Neg & "," & taxable2Neg & "," & cgst2Neg & "," & sgst2Neg & "," & igst2Neg & "," & cess2Neg &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno , Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " &
            sumPms4Debit & "," & netSaleExpr & "," & taxExpr & "," & onAmtExpr & "," & cgstExpr & "," & sgstExpr & "," & igstExpr & "," & cessExpr &
            " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            strgroup & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & str1 & " " & str2 & " " & str3 & "  or product.gstProdCategory is null ) AND Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" &
            dtTcomp.Rows(0)("STATECODE").ToString.Replace("'", "''") & "',purchase.gross >" & tpgstunreg & ",party.bstno <> '') AND Debitdetail.quantity>0 " &
            " group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " &
            " from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by SNO,SDATE,INVNO,GROSS,CSNO,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE"

        ' The same debit-note part without the registration and threshold condition. lcrall uses
        ' this one.
        qrstry = ""
        qrstry = "Select SNO AS [REC NO],SDATE AS [RECV DATE],INVNO,INVDATE as BILLDATE,PARTYNAME AS [PARTY NAME],BSTNO AS [GST NO],(STATECODE & '-' & STATENAME) AS STATE2,IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,SUM([crd qty]) AS [DBT QTY2],SUM([crd amt]) AS [DBT AMT2],SUM(quantity)*(-1) AS QTY2,SUM(freequantity)*(-1) AS FREE2,SUM(repqty)*(-1) AS [RPL2],SUM(amt1)*(-1) AS AMOUNT2,SUM(discount)*(-1) AS DISC2,SUM(ntamt1)*(-1) AS [AMT-DISC2]," & sumPms44Neg & "," & netSale2Neg & "," & tax2Neg & "," & taxable2Neg & "," & cgst2Neg & "," & sgst2Neg & "," & igst2Neg & "," & cess2Neg &
            ",GROSS,CSNO from(  Select distinct 'S' as doctype, Debit.creditno as invno,Debit.creditdate as invdate, Debit.creditno as sno,Debit.creditdate as sdate,Debit.csno, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,   Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , 0 as discountrs, '0.00' as DisForNet,Debitdetail.amount as amt1,Debitdetail.discount,(Debitdetail.amount-Debitdetail.discount) AS ntamt1,(Debitdetail.quantityfree*Debitdetail.rate1) as frvalue,Debitdetail.quantity AS [crd qty],Debitdetail.amount as [crd amt], " &
            sumPms4Debit & "," & netSaleExpr & "," & taxExpr & "," & onAmtExpr & "," & cgstExpr & "," & sgstExpr & "," & igstExpr & "," & cessExpr &
            " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))   left join product On Debitdetail.pno1=product.pno1) left join purchase on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" &
            strgroup & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & str1 & " " & str2 & " " & str3 & "  or product.gstProdCategory is null ) AND Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
            "# AND Debitdetail.quantity>0  group by Debit.creditno ,Debit.creditdate , Debit.creditno ,Debit.creditdate,Debit.csno, Debit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Debit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount,Debitdetail.amount,Debitdetail.quantityfree,Debitdetail.rate1 ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by SNO,SDATE,INVNO,GROSS,CSNO,INVDATE,PARTYNAME,BSTNO,STATECODE,STATENAME,HSNCODE"

        ' lcrall is tested first, so when both debit flags are set all debit notes are read. In
        ' each branch, sqrystrall gives a row per bill and HSN code and Tregistercnt a row per
        ' bill. Both read the same union and sort bills by billdate then CSNO, an order the
        ' TOTAL-row insertion depends on.
        If lcrall = True Then
            If qtype = 3 Then
                ' Outer level: groups the unioned grouping-level rows again by bill and HSN code
                ' and formats every sum as two-decimal text. The dates are turned into dd/MM/yy
                ' only in the output columns, so ORDER BY still sorts on the date values.
                sqrystrall = "Select [REC NO],FORMAT([RECV DATE],'dd/MM/yy') AS [REC DATE],INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & sqrystrbill & " union all " & qrstryth & " union all " & qrstry & ") group by [REC NO],[RECV DATE],BILLDATE,GROSS,CSNO,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by " & billdate & ",CSNO,HSNNO"

                ' Per-bill query. PCOUNT is the number of bill-and-HSN rows each bill contributes.
                ' Its columns from the fifth on are the same formatted sums, in the same order, as
                ' dtMain's columns from the ninth on, which the fill loop below relies on.
                Tregistercnt = "Select [REC NO],CSNO," & billdate & ",COUNT(HSNNO) AS PCOUNT,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT] from( " & sqrystrbill & " union all " & qrstryth & " union all " & qrstry & ") group by " & billdate & ",[REC NO],GROSS,CSNO,INVNO order by " & billdate & ",CSNO"
            ElseIf qtype = 1 Then
                sqrystrall = "Select [REC NO],FORMAT([RECV DATE],'dd/MM/yy') AS [REC DATE],INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & sqrystrbill & " union all " & qrstry & ") group by [REC NO],[RECV DATE],BILLDATE, GROSS,CSNO,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by " & billdate & ",CSNO,HSNNO"

                Tregistercnt = "Select [REC NO],CSNO," & billdate & ",COUNT(HSNNO) AS PCOUNT,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT] from( " & sqrystrbill & " union all " & qrstry & ") group by " & billdate & ",[REC NO], GROSS,CSNO,INVNO order by " & billdate & ",CSNO"
            ElseIf qtype = 2 Then
                sqrystrall = "Select [REC NO],FORMAT([RECV DATE],'dd/MM/yy') AS [REC DATE],INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & qrstryth & " union all " & qrstry & ") group by [REC NO],[RECV DATE],BILLDATE, GROSS,CSNO,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by " & billdate & ",CSNO,HSNNO"

                Tregistercnt = "Select [REC NO],CSNO," & billdate & ",COUNT(HSNNO) AS PCOUNT,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT] from( " & qrstryth & " union all " & qrstry & ") group by " & billdate & ",[REC NO], GROSS,CSNO,INVNO order by " & billdate & ",CSNO"
            End If
        ElseIf lcr = True Then
            ' Same pairing as the lcrall branch, with qrstryin, which applies the registration
            ' filter, in place of qrstry.
            If qtype = 3 Then
                sqrystrall = "Select [REC NO],FORMAT([RECV DATE],'dd/MM/yy') AS [REC DATE],INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & sqrystrbill & " union all " & qrstryth & " union all " & qrstryin & ") group by [REC NO],[RECV DATE],BILLDATE, GROSS,CSNO,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by " & billdate & ",CSNO,HSNNO"

                Tregistercnt = "Select [REC NO],CSNO," & billdate & ",COUNT(HSNNO) AS PCOUNT,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT] from( " & sqrystrbill & " union all " & qrstryth & " union all " & qrstryin & ") group by " & billdate & ",[REC NO], GROSS,CSNO,INVNO order by " & billdate & ",CSNO"
            ElseIf qtype = 1 Then
                sqrystrall = "Select [REC NO],FORMAT([RECV DATE],'dd/MM/yy') AS [REC DATE],INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & sqrystrbill & " union all " & qrstryin & ") group by [REC NO],[RECV DATE],BILLDATE,GROSS,CSNO,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by " & billdate & ",CSNO,HSNNO"

                Tregistercnt = "Select [REC NO],CSNO," & billdate & ",COUNT(HSNNO) AS PCOUNT,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT] from( " & sqrystrbill & " union all " & qrstryin & ") group by " & billdate & ",[REC NO], GROSS,CSNO,INVNO order by " & billdate & ",CSNO"
            ElseIf qtype = 2 Then
                sqrystrall = "Select [REC NO],FORMAT([RECV DATE],'dd/MM/yy') AS [REC DATE],INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & qrstryth & " union all " & qrstryin & ") group by [REC NO],[RECV DATE],BILLDATE,GROSS,CSNO,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by " & billdate & ",CSNO,HSNNO"

                Tregistercnt = "Select [REC NO],CSNO," & billdate & ",COUNT(HSNNO) AS PCOUNT,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT] from( " & qrstryth & " union all " & qrstryin & ") group by " & billdate & ",[REC NO],GROSS,CSNO,INVNO order by " & billdate & ",CSNO"
            End If
        Else
            ' Without debit notes only the qtype's own parts are read: purchases alone keep the
            ' detail query built first, transfer-ins alone take its transfer-in twin, and both
            ' together are grouped as above.
            strtmp = sqrystrbill
            ' For qtype 1 and 2, dtMain and dt9 come from different query shapes. dtMain uses the
            ' directly formatted query and dt9 the grouping-level one. Both sort bills by the same
            ' date column and then CSNO, so the bills still line up for the TOTAL insertion.
            If qtype = 2 Then strtmp = qrstryth
            If qtype = 3 Then strtmp = sqrystrbill & " union all " & qrstryth
            If qtype = 2 Then sqrystrall = qrstryinh
            If qtype = 3 Then
                sqrystrall = "Select [REC NO],FORMAT([RECV DATE],'dd/MM/yy') AS [REC DATE],INVNO,FORMAT(BILLDATE,'dd/MM/yy') AS INVDATE,[PARTY NAME],[GST NO],STATE2 AS [CODE-STATENAME],HSNNO,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT],CSNO from( " & strtmp & ") group by [REC NO],[RECV DATE],BILLDATE,GROSS,CSNO,INVNO,[PARTY NAME],[GST NO],STATE2,HSNNO order by " & billdate & ",CSNO,HSNNO"
            End If
            ' Shared by all three qtypes when neither debit flag is set; only strtmp differs
            ' between them.
            Tregistercnt = "Select [REC NO],CSNO," & billdate & ",COUNT(HSNNO) AS PCOUNT,Format(SUM([DBT QTY2]),'########0.00') AS [DBT QTY],Format(SUM([DBT AMT2]),'########0.00') AS [DBT AMT],Format(SUM(QTY2),'########0.00') AS QTY,Format(SUM(FREE2),'########0.00') AS FREE,Format(SUM([RPL2]),'########0.00') AS [RPL],Format(SUM(AMOUNT2),'########0.00') AS AMOUNT,Format(SUM(DISC2),'########0.00') AS DISC,Format(SUM([AMT-DISC2]),'########0.00') AS [AMT-DISC]," & fmtPms44 & "," & netSaleFmt2 & "," & taxFmt2 & "," & taxableFmt2 & "," & cgstFmt2 & "," & sgstFmt2 & "," & igstFmt2 & "," & cessFmt2 & ", format(GROSS,'########0.00') as [GROSSAMT] from( " & strtmp & ") group by " & billdate & ",[REC NO],GROSS,CSNO,INVNO order by " & billdate & ",CSNO"
        End If

        ' These calls empty and dispose the caller's table, since dtMain still refers to it here.
        ' The New table assigned next lives only in this sub and in gsthsn.
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        ' One row per bill and HSN code, sorted by bill date, CSNO and HSN code; its last column
        ' is CSNO.
        dtMain = mdlCommon.pmsFillTable(sqrystrall, asCon)
        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
            Exit Sub
        End If

        dt9.Clear()
        dt9.Columns.Clear()
        dt9.Dispose()
        dt9 = New DataTable
        ' One row per bill, holding PCOUNT and that bill's formatted totals.
        dt9 = mdlCommon.pmsFillTable(Tregistercnt, asCon)

        If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
            Exit Sub
        End If

        ' Drops CSNO, which was needed only for grouping and sorting. GROSSAMT becomes the last
        ' column, and dtMain then has exactly four more columns than dt9.
        dtMain.Columns.RemoveAt(dtMain.Columns.Count - 1)

        dtMain.TableName = "HSN DETAIL"
        Dim dtTotIndex As New DataTable
        Dim dr As DataRow
        ' dtTotIndex records the dtMain row index of every TOTAL row and, last, of the GTOTAL row,
        ' and is published as HSN TOTAL.
        dtTotIndex.Columns.Add(New DataColumn("CINDEX", GetType(Object)))

        tcol = 0
        ' tcol is the number of summed columns in dt9, all those after PCOUNT. ReDim gxvat(tcol)
        ' gives slots 0 to tcol.
        tcol = dt9.Columns.Count - 4

        ReDim gxvat(tcol)

        If dt9.Rows.Count > 0 Then
            iin = 0
            j = 0
            ' Walks the bills in dt9's order, while iin tracks the matching position in dtMain as
            ' inserted rows push it down. Take bills with 3, 1 and 2 HSN rows. The first ends at
            ' row 2, so its TOTAL goes in at 3 and iin becomes 4. The single-row bill sits at 4
            ' with no total, and iin becomes 5. The last covers rows 5 and 6, its TOTAL goes in at
            ' 7, and iin ends at 8.
            Do While j <= dt9.Rows.Count - 1
                If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
                    Exit Sub
                End If
                ' Only bills with more than one HSN row get a TOTAL row; a single row already
                ' shows the bill's figures.
                If Val(dt9.Rows(j)("pcount").ToString) > 1 Then

                    iin = iin + Val(dt9.Rows(j)("pcount").ToString)

                    dr1 = dtMain.NewRow()
                    ' InsertAt puts the blank row directly after the bill's last row and shifts
                    ' later bills down by one, which the +1 on iin below accounts for.
                    dtMain.Rows.InsertAt(dr1, iin)

                    dr = dtTotIndex.NewRow
                    dtTotIndex.Rows.Add(dr)
                    dr(0) = iin
                    ' HSNNO shows the number of rows being totalled, for example 'TOTAL:3'.
                    dtMain.Rows(iin)("hsnno") = "TOTAL:" & Val(dt9.Rows(j)("pcount").ToString)
                    ' dt9 column gt5 lands in dtMain column gt5+4, because dt9 has four leading
                    ' columns and dtMain eight. dt9 column 4, [DBT QTY], fills dtMain column 8,
                    ' also [DBT QTY].
                    For gt5 = 4 To dt9.Columns.Count - 1
                        dtMain.Rows(iin)(gt5 + 4) = dt9.Rows(j)(gt5)
                        ' Grand totals add every bill, with or without a TOTAL row, by applying
                        ' Val to the formatted text. The format has no thousands separator, so Val
                        ' reads the whole number; '1234.50' gives 1234.5.
                        gxvat(gt5 - 4) = gxvat(gt5 - 4) + Val(dt9.Rows(j)(gt5).ToString)
                    Next
                    iin = iin + 1

                Else
                    ' Single-row bills still count toward the grand totals, even though they get
                    ' no TOTAL row of their own.
                    For gt5 = 4 To dt9.Columns.Count - 1
                        gxvat(gt5 - 4) = gxvat(gt5 - 4) + Val(dt9.Rows(j)(gt5).ToString)
                    Next
                    iin = iin + 1

                End If

                If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
                    Exit Sub
                End If
                j = j + 1

            Loop
        End If

        ' Added before the spacer and GTOTAL rows. The DataSet holds this same table object, so
        ' rows added afterwards are part of it too.
        gsthsn.Tables.Add(dtMain)

        ' GTOTAL values start at column 8, the first summed column, matching the offset used for
        ' the TOTAL rows.
        gt5 = 8

        ' Two rows are appended: an empty spacer, then the row that becomes GTOTAL at the last
        ' index.
        dr1 = dtMain.NewRow()
        dtMain.Rows.Add(dr1)

        dr1 = dtMain.NewRow()
        dtMain.Rows.Add(dr1)

        iin = dtMain.Rows.Count - 1

        dr = dtTotIndex.NewRow
        dtTotIndex.Rows.Add(dr)
        dr(0) = iin
        dtTotIndex.TableName = "HSN TOTAL"
        gsthsn.Tables.Add(dtTotIndex)

        dtMain.Rows(iin)("hsnno") = "GTOTAL"

        For j = LBound(gxvat) To UBound(gxvat)
            If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
                Exit Sub
            End If
            ' Writes grand-total slot j into the next column as two-decimal text, the same form as
            ' the per-bill values.
            dtMain.Rows(iin)(gt5) = Format(gxvat(j), "########0.00")
            gt5 = gt5 + 1
        Next
        ' One more blank row closes the table after GTOTAL.
        dr1 = dtMain.NewRow()
        dtMain.Rows.Add(dr1)

        ' frm1 is late-bound, so SplitContainer1 and its panels are resolved at run time and must
        ' exist on the form passed in.
        frm1.SplitContainer1.Panel2.Visible = False
        frm1.SplitContainer1.Dock = DockStyle.Fill
        frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
        dg.Tag = "HSNBCPYIN"
        ' The grid is unbound first, because clearing the rows of a bound DataGridView raises an
        ' error.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain
        For j = 0 To dg.Columns.Count - 1
            If JK_Modprogress.JK_ReSetProgressbar("HSN BILL COPY REPORT ", "Preparing...", 0, 0, "", -1) Then
                Exit Sub
            End If

            ' Columns past index 7 are the summed ones and are right-aligned at width 110; the
            ' first eight hold bill, party and HSN details.
            If j > 7 Then

                dg.Columns(j).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                dg.Columns(j).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                dg.Columns(j).Width = 110

            End If

        Next
        ' Fixed widths for the record number, date, invoice number, invoice date, party name and
        ' GST number columns.
        dg.Columns(0).Width = 50
        dg.Columns(1).Width = 60
        dg.Columns(2).Width = 90
        dg.Columns(3).Width = 60
        dg.Columns(4).Width = 98
        dg.Columns(5).Width = 70
        ' Closes the progress display opened at the start, once the grid is bound and laid out.
        JK_Modprogress.JK_CloseProgressbar(True)
    End Sub

End Module
