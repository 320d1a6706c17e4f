' Builds an HSN-wise summary of outward supplies for a GST return from the tables behind an OLE DB
' connection, written in Jet SQL. The single method first finds which tax ledger accounts and
' which products were used on sales, transfers out and, if asked, credit notes in the period. It
' then turns each tax ledger into a summed column expression and splices those expressions into
' one query per document kind. The branches are joined with UNION ALL, with credit notes negated,
' and summed per HSN code into a table stored in the shared gsthsn data set as "HSN DETAIL"; when
' pflag is set that table is also copied into dtMain with formatted totals. The column expressions
' must exist before any query string is built, and the dates always come from the module-wide
' P_Dt1 and P_Dt2.
Imports System.Data.OleDb
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Takes the grid table dtMain and an open connection whose connection string is reused for
    ''' separate adapters. The category flags widen the product filter, and useCusParty asks through
    ''' a form whether sales, transfers out or both are read. lcr adds credit notes of parties with
    ''' a non-empty bstno, lcrall adds those of parties without one, and pflag copies the result
    ''' into dtMain. With every optional argument at its default, the form is shown, credit notes
    ''' are left out and dtMain is not touched.
    ''' </summary>
    Private Sub MR_HSNGSTREPORT_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)

        ' A failing step, such as a failed query, ends the method with its message.
        On Error GoTo DataFailed
        Dim dtRateDif As New DataTable  '24.11.2017
        Dim dtSts As New DataTable
        Dim dtState As New DataTable
        Dim dtunregunit As New DataTable
        Dim dtunregl1 As New DataTable
        Dim dtunregl2 As New DataTable
        Dim dtgstdtl As New DataTable
        Dim dtgstdtlC As New DataTable
        Dim dtgstdtlC2 As New DataTable
        Dim dtOthState As New DataTable
        Dim dtOthStatehsn As New DataTable
        Dim rs2 As New DataTable
        Dim mR As DataRow
        Dim gTotVal As Double
        Dim hsncont As Integer
        Dim i As Integer
        Dim j As Integer
        Dim qryStr As String
        Dim hsndtl As String

        Dim dtgsthsn As New DataTable

        ' Summary totals for row 1 of dtMain, whatever their names suggest: tot_val takes the
        ' taxable value, temp_cent the integrated tax, temp_tax the central tax, temp_inte the
        ' state/UT tax and temp_cist the cess.
        Dim tot_val As Double = 0
        Dim temp_tax As Double = 0
        Dim temp_inte As Double = 0
        Dim temp_cent As Double = 0
        Dim temp_spcl As Double = 0
        Dim temp_cist As Double = 0

        ' Gross invoice amount above which a credit note of a party without bstno in another state
        ' is counted by the unreg3 branch. It is read from the parameter2 table, or set to 250000.
        Dim limval As Double

        Dim cgstp As String
        Dim sgstp As String
        Dim igstp As String
        Dim cessp As String
        Dim strsql As String
        Dim distinctval As String = ""

        Dim cgst, sgst, igst, cess As String

        Dim POSOfIndividual As String

        Dim taxright As New DataTable
        Dim dt_party As New DataTable
        Dim dt_comp As New DataTable
        Dim dtrd As New DataTable


        dtrd = pmsFillTable("Select * from taxplan", asCon)

        ' FieldName1 is compared in upper case, so the setting is found however its name was
        ' stored, and only the first matching row is read.
        strsql = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtgstdtl = pmsFillTable(strsql, asCon)
        ' A missing row, or a value that Val reads as zero or less, falls back to 250000. For
        ' example a stored "300000" gives 300000, while "0" or text that does not start with a
        ' digit gives 250000.
        If dtgstdtl.Rows.Count > 0 Then
            If Val(dtgstdtl.Rows(0).Item("ugross")) > 0 Then
                limval = CDbl(dtgstdtl.Rows(0).Item("ugross"))
                dtgstdtl.Dispose()
            Else
                limval = 250000
            End If
        Else
            limval = 250000
        End If


        ' dt_comp must hold at least one row, because the STATECODE of its first row is spliced
        ' into the unreg3 filter. dtunregunit is filled again from a narrower query before any of
        ' its rows are read.
        dt_party = pmsFillTable("select * from taxplanstructure", asCon)
        dtunregunit = pmsFillTable("select * from Party", asCon)
        dt_comp = pmsFillTable("select * from Company", asCon)

        Dim strInQry As String = ""
        ' The FromDate and ToDate arguments are overwritten here by P_Dt1 and P_Dt2, so every
        ' query below uses those dates, and CDate needs both to hold values it can convert.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)

        Dim dtbillwise As New DataTable
        Dim dtGroupVal As New DataTable
        Dim rschk As New DataTable
        Dim INCLEXCL As New DataTable
        Dim k As Integer
        Dim i1 As Integer
        Dim cnt As Integer
        cnt = 0
        k = 0
        Dim var_f As String = ""
        Dim var_s As String = ""
        Dim var_t As String = ""
        Dim var_fo As String = ""
        Dim var_w As String = ""
        Dim var_x As String = ""
        Dim structurename As String = ""
        Dim structurename2 As String = ""

        ' Only var_f is ever given text here. Each *All flag replaces it with an extra OR term
        ' that lets category 3, 2 or 4 products into the filter, while each *Hsn flag and NonOpt
        ' clear it. The checks run in order and the last one set wins: ExNilAll with NonGstAll
        ' admits only category 4 besides the base, and adding NonOpt admits none. Categories 0, 1
        ' and null always pass.
        If ExNilAll Then        'exclude all
            var_f = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn Then      'exclude nil hsn wise
            var_f = ""
            var_s = ""
            var_t = ""
            var_fo = ""
            var_w = ""
            var_x = ""
            structurename = ""
            structurename2 = ""
        End If
        If ExAll Then        'exclude all
            var_f = " or product.gstProdCategory=3 "
        End If
        If ExHsn Then      'exclude nil hsn wise
            var_f = ""
            var_s = ""
            var_t = ""
            var_fo = ""
            var_w = ""
            var_x = ""
            structurename = ""
            structurename2 = ""
        End If

        If NilAll Then        'Nil all
            var_f = " or product.gstProdCategory=2 "
        End If
        If NilHsn Then      'Nil hsn wise
            var_f = ""
            var_s = ""
            var_t = ""
            var_fo = ""
            var_w = ""
            var_x = ""
            structurename = ""
            structurename2 = ""
        End If

        If NonGstAll Then        'Exclude Non-gst all
            var_f = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn Then      'exclude nil hsn wise
            var_f = ""
            var_s = ""
            var_t = ""
            var_fo = ""
            var_w = ""
            var_x = ""
            structurename = ""
            structurename2 = ""
        End If
        If NonOpt Then      'Exclude Non-Opt
            var_f = ""
            var_s = ""
            var_t = ""
            var_fo = ""
            var_w = ""
            var_x = ""
            structurename = ""
            structurename2 = ""
        End If


        Dim ans As Integer = 1
        Dim pvSls As String = ""
        ' JK_LoadCusparty shows a selection form whose first two grid rows are check boxes, the
        ' first for sales and the second for transfers out; the type string passed in names SALE
        ' and TRANSFEROUT.
        If useCusParty Then
            pvSls = "|SL|SALE,TRANSFEROUT"
            JK_LoadCusparty(pvSls, 1, "Select All", "1000", "1", 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' When the form reports JK_Close as True, the method ends here before any query runs,
            ' and gsthsn and dtMain keep their earlier contents.
            If JK_FrmCusparty.JK_Close = True Then Exit Sub

            ' Both boxes ticked gives 3 (sales and transfers out), only the first gives 1 and only
            ' the second gives 2. With neither ticked, ans keeps its start value of 1, so sales
            ' are read.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                ans = 3
            ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then ' sale
                ans = 1
            ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                ans = 2
            End If
            ' The form is closed only after its grid cells have been read, because the choice
            ' comes from them.
            JK_FrmCusparty.Close()
        Else
            ans = 1
        End If
        Dim rtstr As String = ""
        Dim rtstr2 As String = ""
        Dim dt2 As New DataTable

        ' rtstr collects the distinct tax ledger accounts (taxplan.account) named by the tax plan
        ' of each document line dated in the period, for the kinds ans selects. Credit lines carry
        ' their plan in taxtype rather than taxper and their date in creditdate. UNION drops
        ' accounts that appear in more than one kind.
        If ans = 1 Then

            rtstr = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

            If lcr = True Or lcrall = True Then
                rtstr2 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                rtstr = rtstr & " UNION " & rtstr2
            End If

        ElseIf ans = 2 Then
            rtstr = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

            If lcr = True Or lcrall = True Then
                rtstr2 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                rtstr = rtstr & " UNION " & rtstr2

            End If
        ElseIf ans = 3 Then
            rtstr = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            rtstr2 = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            rtstr = rtstr & " UNION " & rtstr2

            If lcr = True Or lcrall = True Then
                rtstr2 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                rtstr = rtstr & " UNION " & rtstr2
            End If

        End If

        Dim accStr As String = ""
        dt2 = New DataTable
        ' A new connection is opened from the connection string of asCon for this one fill, and it
        ' is closed when the Using block ends.
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adpt As New OleDbDataAdapter(rtstr, cn)
            adpt.Fill(dt2)
        End Using
        accStr = "0"
        ' The account codes are joined with commas and no quotes to form an IN list; for example
        ' accounts 105, 106 and 210 give "105,106,210". The late-bound Item call on Object needs
        ' Option Strict off.
        accStr = String.Join(",", dt2.Rows.Cast(Of Object).Select(Function(row) row.item("acc_cd")).ToArray())
        strInQry = accStr.ToString
        accStr = ""
        dt2.Dispose()
        ' When no tax account is used in the period, the joined string is empty and the method
        ' returns without building any report table.
        If strInQry = "" Then Exit Sub


        Dim m_gst_col As Integer
        m_gst_col = 1

        Dim mdr As DataRow
        Dim mWk As Integer

        Dim dtch As New DataTable
        Dim dtPCODE As New DataTable
        Dim dtden As New DataTable
        Dim dtDts As New DataTable

        Dim J1 As Integer
        Dim cessc As String = ""
        Dim cessr As String = ""
        Dim dtstsp As New DataTable
        Dim ck As Integer
        Dim gop As String
        Dim gok As String
        Dim ep As String
        Dim strsqlp As String = ""
        Dim mintIDX As Integer
        Dim strActulFld As String
        Dim Flag As Boolean

        Dim cgst2, sgst2, igst2, cess2 As String

        Dim unregcgst2, unregsgst2, unregigst2, unregcess2 As String
        Dim unregcgst, unregsgst, unregigst, unregcess As String

        Dim TotInGST0 As Double = 0
        Dim TotInGST5 As Double = 0
        Dim TotInGSTNONGST0 As Double = 0

        Dim CntInGST0 As Long = 0
        Dim CntInGST5 As Long = 0
        Dim CntInGSTNONGST0 As Long = 0

        ' Labels for the inner tax columns before taxplanstructure is read: unreg_p_c_sgst labels
        ' gsttype 2 and starts as [CGST], unreg_p_c_scess labels gsttype 0 and starts as [SGST],
        ' unreg_p_c_igst labels gsttype 1 and unreg_p_c_cess labels gsttype 4.
        Dim unreg_p_c_sgst As String = "[CGST]"
        Dim unreg_p_c_scess As String = "[SGST]"
        Dim unreg_p_c_igst As String = "[IGST]"
        Dim unreg_p_c_cess As String = "[CESS]"

        Dim strunreg As String = ""
        Dim strunreg1 As String = ""

        strunreg = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno  where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

        ' Gathers the product codes of every line dated in the period for the same document kinds.
        ' The LEFT JOINs keep headers that have no lines, and their pno1 is null.
        If ans = 1 Then
            strunreg = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                strunreg1 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strunreg = strunreg & " UNION " & strunreg1
            End If

        ElseIf ans = 2 Then
            strunreg = "select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                strunreg1 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strunreg = strunreg & " UNION " & strunreg1
            End If
        ElseIf ans = 3 Then
            strunreg = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# Union select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                strunreg1 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strunreg = strunreg & " UNION " & strunreg1
            End If
        End If

        Dim dtunreg As New DataTable
        Dim accunreg As String = ""

        Dim unregl As String = ""
        strunreg1 = ""
        ' The outer query keeps each product code once and drops empty ones; len of a null pno1 is
        ' null, so header-only rows drop out as well.
        strunreg1 = "Select distinct pno1 from (" & strunreg & ") where len(pno1)>0"
        dtunreg = New DataTable
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adpt As New OleDbDataAdapter(strunreg1, cn)
            adpt.Fill(dtunreg)
        End Using
        accunreg = "0"
        ' The codes are joined with commas, unquoted, and become the IN list of the next query.
        accunreg = String.Join(",", dtunreg.Rows.Cast(Of Object).Select(Function(row) row.item("pno1")).ToArray())
        unregl = accunreg.ToString
        accunreg = ""
        dtunreg.Dispose()

        ' Finds the distinct HSN codes (ProdPack) of those products whose GST category passes the
        ' filter. A null or empty ProdPack becomes '', the same mapping the report queries apply
        ' in their own WHERE clauses, so products without a code are matched there by ''.
        strunreg1 = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & unregl & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & var_f & " " & var_s & " " & var_t & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "

        dtunreg = New DataTable
        Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adpt As New OleDbDataAdapter(strunreg1, cn)
            adpt.Fill(dtunreg)
        End Using
        accunreg = "0"
        ' Each code is quoted and any single quote inside it is doubled, giving a text IN list.
        ' For example codes 3004, O'X and an empty code give '3004','O''X',''.
        accunreg = String.Join("','", dtunreg.Rows.Cast(Of Object).Select(Function(row) row.item("ProdPack").ToString.Replace("'", "''")).ToArray())
        unregl = "'" & accunreg.ToString & "'"
        accunreg = ""
        dtunreg.Dispose()


        Dim unreg_p_on_amt As String = ""
        Dim unreg_p_on_amt_s As String = ""
        Dim unreg_p_c_on_amt As String = ""
        Dim pname As String
        Dim unreg_sgst As String = ""
        Dim unreg_cgst As String = ""
        Dim unreg_igst As String = ""
        Dim unreg_cess As String = ""
        Dim unreg_sgst_s As String = ""
        Dim unreg_cgst_s As String = ""
        Dim unreg_igst_s As String = ""
        Dim unreg_cess_s As String = ""

        'new code
        Dim strunregG As String = ""
        Dim strunregGG As String = ""
        Dim strunregGG_1 As String = ""
        Dim unregstructurefull As String = ""

        Dim dtunregg As New DataTable

        Dim unregG As Long = 0
        Dim nunregG As Long = 0

        Dim unregG_amt As Double = 0
        Dim nunregG_amt As Double = 0


        ' Reads those accounts among the ones found above that have accounttype 20, with each rate
        ' from taxplan and the gsttype from taxplanstructure. Sorting by pcode and then percent
        ' puts all rows of one ledger next to each other.
        strunreg1 = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" & strInQry & ")) order by pcode,percent"

        dtunregunit = pmsFillTable(strunreg1, asCon)
        ' The column expressions are built only when at least one such ledger exists.
        If dtunregunit.Rows.Count > 0 Then      ' unreg sales

            Dim foundRows() As DataRow

            ' unregG counts rows of gsttype 2 with a rate above zero, and nunregG counts rows of
            ' gsttype 0 with a rate above zero. Both are row counts rather than ledger counts, and
            ' together they decide below whether the on-amount of a gsttype 0 ledger is used.
            foundRows = dtunregunit.Select("gsttype=2 and percent>0")
            unregG = foundRows.Length

            foundRows = dtunregunit.Select("gsttype=0 and percent>0")
            nunregG = foundRows.Length

            ' Each ledger row adds the term iif(SUM([code_name]) is null,0,SUM(...)) to the tax
            ' sum of its gsttype, and it may add the matching [code_ON_AMT_name] term to the
            ' taxable value. The sums run inside the per-line grouping of the report queries, so a
            ' ledger with no amount on a line counts as 0 and the whole expression does not become
            ' null.
            For i1 = 0 To dtunregunit.Rows.Count - 1
                ' Rows for which MR_SameLedgerAsRowBefore returns True add no terms to any
                ' expression.
                If MR_SameLedgerAsRowBefore(dtunregunit, i1) Then Continue For
                pname = dtunregunit.Rows(i1).Item("pname").ToString
                ' The column name is the ledger code plus the ledger name, with dots turned into @
                ' and spaces removed. For example code 105 named "Output CGST 2.5" gives
                ' [105_OutputCGST2@5] and [105_ON_AMT_OutputCGST2@5], and these names must match
                ' columns of the sale, transfer and credit tax-account tables.
                pname = pname.Replace(".", "@").Replace(" ", "")
                ' Val reads the leading number of the code and CLng makes it whole, so a code
                ' stored as "0105" becomes 105 in the column name; the result is then held as text
                ' in gop.
                gop = CLng(Val(dtunregunit.Rows(i1).Item("pcode").ToString))

                ' The gsttype picks the bucket: 0, 2, 1 and 4 each have their own expression, and
                ' a null or any other gsttype adds no tax term.
                If IsDBNull(dtunregunit.Rows(i1).Item("gsttype")) = False Then

                    If dtunregunit.Rows(i1).Item("gsttype") = 0 Then
                        If unreg_cgst_s = "" Then
                            unreg_cgst_s = "iif(SUM([" & gop & "_" & pname & "]) is null,0,SUM([" & gop & "_" & pname & "]))"
                        Else
                            unreg_cgst_s = unreg_cgst_s & "+" & "iif(SUM([" & gop & "_" & pname & "]) is null,0,SUM([" & gop & "_" & pname & "]))"
                        End If
                    End If
                    If dtunregunit.Rows(i1).Item("gsttype") = 2 Then
                        If unreg_sgst_s = "" Then
                            unreg_sgst_s = "iif(SUM([" & gop & "_" & pname & "]) is null,0,SUM([" & gop & "_" & pname & "]))"
                        Else
                            unreg_sgst_s = unreg_sgst_s & "+" & "iif(SUM([" & gop & "_" & pname & "]) is null,0,SUM([" & gop & "_" & pname & "]))"
                        End If
                    End If
                    If dtunregunit.Rows(i1).Item("gsttype") = 1 Then
                        If unreg_igst_s = "" Then
                            unreg_igst_s = "iif(SUM([" & gop & "_" & pname & "]) is null,0,SUM([" & gop & "_" & pname & "]))"
                        Else
                            unreg_igst_s = unreg_igst_s & "+" & "iif(SUM([" & gop & "_" & pname & "]) is null,0,SUM([" & gop & "_" & pname & "]))"
                        End If
                    End If

                    If dtunregunit.Rows(i1).Item("gsttype") = 4 Then
                        If unreg_cess_s = "" Then
                            unreg_cess_s = "iif(SUM([" & gop & "_" & pname & "]) is null,0,SUM([" & gop & "_" & pname & "]))"
                        Else
                            unreg_cess_s = unreg_cess_s & "+" & "iif(SUM([" & gop & "_" & pname & "]) is null,0,SUM([" & gop & "_" & pname & "]))"
                        End If
                    End If

                End If

                unreg_p_c_on_amt = "[ON AMT(T)]"
                ' An empty unreg_p_on_amt marks the first term, which starts the expression, and
                ' later terms are appended with +. A row that adds no on-amount term leaves it
                ' empty, so the next row starts it again.
                If unreg_p_on_amt = "" Then
                    unreg_p_on_amt_s = "iif(SUM([" & gop & "_" & pname & "])is null,0,SUM([" & gop & "_" & pname & "]))"
                    If IsDBNull(dtunregunit.Rows(i1).Item("gsttype")) = False Then
                        ' The on-amount of a gsttype 2 or 1 ledger is always taken. A gsttype 0
                        ' ledger's on-amount is taken when no gsttype 2 row has a rate above zero
                        ' and at least one gsttype 0 row does, or, failing that, when its own rate
                        ' is zero. For example, ledgers of type 2 at 2.5 and type 0 at 2.5 give
                        ' unregG 1, so only the type 2 on-amount enters the taxable value. Gsttype
                        ' 4 never adds one.
                        If dtunregunit.Rows(i1).Item("gsttype") = 2 Or dtunregunit.Rows(i1).Item("gsttype") = 1 Or (dtunregunit.Rows(i1).Item("gsttype") = 0 And unregG = 0 And nunregG >= 1) Then
                            unreg_p_on_amt = "iif(SUM([" & gop & "_ON_AMT_" & pname & "]) is null,0,SUM([" & gop & "_ON_AMT_" & pname & "]))"
                        Else
                            If Val(dtunregunit.Rows(i1).Item("gsttype").ToString) = 0 And Val(dtunregunit.Rows(i1).Item("percent").ToString) = 0 Then
                                unreg_p_on_amt = "iif(SUM([" & gop & "_ON_AMT_" & pname & "]) is null,0,SUM([" & gop & "_ON_AMT_" & pname & "]))"
                            End If
                        End If
                    Else
                        ' A ledger without a gsttype always has its on-amount taken.
                        unreg_p_on_amt = "iif(SUM([" & gop & "_ON_AMT_" & pname & "]) is null,0,SUM([" & gop & "_ON_AMT_" & pname & "]))"
                    End If
                Else
                    ' Later rows follow the same rules as the first and append their terms with +.
                    unreg_p_on_amt_s = unreg_p_on_amt_s & "+" & "iif(SUM([" & gop & "_" & pname & "])is null,0,SUM([" & gop & "_" & pname & "]))"
                    If IsDBNull(dtunregunit.Rows(i1).Item("gsttype")) = False Then
                        If dtunregunit.Rows(i1).Item("gsttype") = 2 Or dtunregunit.Rows(i1).Item("gsttype") = 1 Or (dtunregunit.Rows(i1).Item("gsttype") = 0 And unregG = 0 And nunregG >= 1) Then
                            unreg_p_on_amt = unreg_p_on_amt & "+" & "iif(SUM([" & gop & "_ON_AMT_" & pname & "]) is null,0,SUM([" & gop & "_ON_AMT_" & pname & "]))"
                        Else
                            If Val(dtunregunit.Rows(i1).Item("gsttype").ToString) = 0 And Val(dtunregunit.Rows(i1).Item("percent").ToString) = 0 Then
                                unreg_p_on_amt = unreg_p_on_amt & "+" & "iif(SUM([" & gop & "_ON_AMT_" & pname & "]) is null,0,SUM([" & gop & "_ON_AMT_" & pname & "]))"
                            End If
                        End If
                    Else
                        unreg_p_on_amt = unreg_p_on_amt & "+" & "iif(SUM([" & gop & "_ON_AMT_" & pname & "]) is null,0,SUM([" & gop & "_ON_AMT_" & pname & "]))"
                    End If
                End If

            Next
            ' The labels come from every structure name in taxplanstructure, not only from the
            ' ledgers used. When a gsttype has several names, the last row read wins, and a type
            ' with no row keeps its start label.
            strunreg = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            dtunregunit = pmsFillTable(strunreg, asCon)
            If dtunregunit.Rows.Count > 0 Then
                For i1 = 0 To dtunregunit.Rows.Count - 1
                    If IsDBNull(dtunregunit.Rows(i1).Item("gsttype")) = False Then
                        If dtunregunit.Rows(i1).Item("gsttype") = 0 Then
                            unreg_p_c_scess = "[" & dtunregunit.Rows(i1).Item("StructureName").ToString & "]"
                        End If
                        If dtunregunit.Rows(i1).Item("gsttype") = 2 Then
                            unreg_p_c_sgst = "[" & dtunregunit.Rows(i1).Item("StructureName").ToString & "]"
                        End If
                        If dtunregunit.Rows(i1).Item("gsttype") = 1 Then
                            unreg_p_c_igst = "[" & dtunregunit.Rows(i1).Item("StructureName").ToString & "]"
                        End If
                        If dtunregunit.Rows(i1).Item("gsttype") = 4 Then
                            unreg_p_c_cess = "[" & dtunregunit.Rows(i1).Item("StructureName").ToString & "]"
                        End If

                    End If
                Next
            End If

            ' Each bucket becomes an aliased column of the inner query, with a matching SUM of
            ' that alias for the outer one. Gsttype 2 feeds Central Tax Amount, gsttype 0 feeds
            ' State/UT Tax Amount, gsttype 1 feeds Integrated Tax Amount and gsttype 4 feeds Cess
            ' Amount. An empty bucket becomes 0 AS its label and 0 outside, so the column still
            ' exists and adds nothing.
            If unreg_sgst_s = "" Then
                unreg_sgst_s = "0" & " AS " & unreg_p_c_sgst
                unregcgst2 = CStr(0)
            Else
                unreg_sgst_s = "(" & unreg_sgst_s & ")" & " AS " & unreg_p_c_sgst
                unregcgst2 = "SUM(" & unreg_p_c_sgst & ")"
            End If

            If unreg_cgst_s = "" Then
                unreg_cgst_s = "0" & " AS " & unreg_p_c_scess
                unregsgst2 = CStr(0)
            Else
                unreg_cgst_s = "(" & unreg_cgst_s & ")" & " AS " & unreg_p_c_scess
                unregsgst2 = "SUM(" & unreg_p_c_scess & ")"
            End If

            If unreg_igst_s = "" Then
                unreg_igst_s = "0" & " AS " & unreg_p_c_igst
                unregigst2 = CStr(0)
            Else
                unreg_igst_s = "(" & unreg_igst_s & ")" & " AS " & unreg_p_c_igst
                unregigst2 = "SUM(" & unreg_p_c_igst & ")"
            End If

            If unreg_cess_s = "" Then
                unreg_cess_s = "0" & " AS " & unreg_p_c_cess
                unregcess2 = CStr(0)
            Else
                unreg_cess_s = "(" & unreg_cess_s & ")" & " AS " & unreg_p_c_cess
                unregcess2 = "SUM(" & unreg_p_c_cess & ")"
            End If

            ' The on-amount terms become the inner column [ON AMT(T)], and unreg_p_on_amt_s is
            ' replaced by its outer SUM, which is the taxable value.
            unreg_p_on_amt = "(" & unreg_p_on_amt & ")" & " AS " & unreg_p_c_on_amt
            unreg_p_on_amt_s = "SUM(" & unreg_p_c_on_amt & ")"
        End If

        Dim gstb2b As String = ""
        ' Sale-only query. The inner SELECT groups the joined sale, tax-account and detail rows by
        ' every column that identifies a line and sums the ledger columns per line, and the outer
        ' SELECT sums those lines per HSN code. Total Value is the taxable value plus all four tax
        ' sums, e.g. taxable 1000 with central 25 and state/UT 25 gives 1050. A blank code shows
        ' as BLANK with the first product name as its description, and coded rows get an empty
        ' description.
        gstb2b = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC], sum(quantity) as [Total Quantity]," & unreg_p_on_amt_s & " + " & unregigst2 & " + " & unregcgst2 & " + " & unregsgst2 & " + " & unregcess2 & " AS [Total Value] , " & unreg_p_on_amt_s & " as [Taxable Value], " & unregigst2 & " as [Integrated Tax Amount], " & unregcgst2 & " as [Central Tax Amount], " & unregsgst2 & " as [State/UT Tax Amount], " & unregcess2 & " as [Cess Amount] " & _
             " from( " & _
             " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
             " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & _
             " product.pname as ProductName,unit.unitname, " & _
             " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
             " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
             " sale.invtype as StateType, saledetail.quantity ,  " & _
             " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet, " & _
             unreg_p_on_amt & "," & unreg_sgst_s & "," & unreg_cgst_s & "," & unreg_igst_s & "," & unreg_cess_s & "" & _
             " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
             " left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))) " & _
             "  left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno" & _
             " where  IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & unregl & ")" & _
             " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & _
             " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & var_f & " " & var_s & " " & var_t & "  or product.gstProdCategory is null )" & _
             " AND saledetail.quantity > 0 " & _
             " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
             " StateMaster.StateName, sale.gross,product.pno1, " & _
             " Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
             " sale.invtype, saledetail.quantity , " & _
             " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet )" & _
             " As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
             " from ( " & _
             " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
             " ,party.pname As tx, " & _
             " taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
             " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " & _
             " group by HSNCODE ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

        Dim unreg1 As String = ""

        ' The same sale query with suffixed column names and no ORDER BY, so it can sit in a UNION
        ' ALL under an outer query that sums it again and restores the names. A tax-account row
        ' meets its detail line when invoice, product, batch and position agree, and a missing
        ' position counts as 0 on both sides. Lines with a quantity of 0 or less are left out, and
        ' only quantity is summed, not free or replacement quantity.
        unreg1 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC_1], sum(quantity) as [Total Quantity2]," & _
        "(" & unreg_p_on_amt_s & " + " & unregigst2 & " + " & unregcgst2 & " + " & unregsgst2 & " + " & unregcess2 & ") AS [Total Value2] , " & unreg_p_on_amt_s & " as [Taxable Value2], " & unregigst2 & " as [Integrated Tax Amount2], " & unregcgst2 & " as [Central Tax Amount2], " & unregsgst2 & " as [State/UT Tax Amount2], " & unregcess2 & " as [Cess Amount2] " & _
        " from( " & _
        " Select distinct 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
        " StateMaster.StateName, sale.gross,product.pno1 as ProductCode, " & _
        " product.pname as ProductName,unit.unitname, " & _
        " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
        " SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
        " sale.invtype as StateType, saledetail.quantity ,  " & _
        " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet, " & _
        unreg_p_on_amt & "," & unreg_sgst_s & "," & unreg_cgst_s & "," & unreg_igst_s & "," & unreg_cess_s & _
        " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
        " left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos))) " & _
        "  left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno" & _
        " where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & unregl & ")" & _
        " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & _
        " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & var_f & " " & var_s & " " & var_t & "  or product.gstProdCategory is null )" & _
        " AND saledetail.quantity > 0 " & _
        " group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE, " & _
        " StateMaster.StateName, sale.gross,product.pno1, " & _
        " Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno, " & _
        " sale.invtype, saledetail.quantity , " & _
        " saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet )" & _
        " As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
        " from ( " & _
        " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
        " ,party.pname As tx, " & _
        " taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
        " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " & _
        " group by HSNCODE"

        ' The same branch for transfers out, read from their own detail and tax account tables.
        ' With only transfer out ticked (ans 2) it takes the sales' place; with both ticked (ans 3)
        ' it joins them.
        Dim tout1 As String = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC_1], sum(quantity) as [Total Quantity2]," & _
        "(" & unreg_p_on_amt_s & " + " & unregigst2 & " + " & unregcgst2 & " + " & unregsgst2 & " + " & unregcess2 & ") AS [Total Value2] , " & unreg_p_on_amt_s & " as [Taxable Value2], " & unregigst2 & " as [Integrated Tax Amount2], " & unregcgst2 & " as [Central Tax Amount2], " & unregsgst2 & " as [State/UT Tax Amount2], " & unregcess2 & " as [Cess Amount2] " & _
        " from( " & _
        " Select distinct 'T' as doctype,transferout.invno,transferout.seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
        " StateMaster.StateName, transferout.gross,product.pno1 as ProductCode, " & _
        " product.pname as ProductName,unit.unitname, " & _
        " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
        " transferoutdetail.TAXPER ,Tout_TaxAc.prodpos,transferoutdetail.productpos, product.producttype,product.gstProdCategory, transferoutdetail.batchno, " & _
        " transferout.invtype as StateType, transferoutdetail.quantity ,  " & _
        " transferoutdetail.freequantity , transferoutdetail.repqty, transferoutdetail.tax , transferoutdetail.discountrs, transferoutdetail.DisForNet, " & _
        unreg_p_on_amt & "," & unreg_sgst_s & "," & unreg_cgst_s & "," & unreg_igst_s & "," & unreg_cess_s & _
        " from ((((( transferout left join Tout_TaxAc On transferout.invno=Tout_TaxAc.invno )left join party On transferout.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
        " left JOIN transferoutdetail On (Tout_TaxAc.INVNO=transferoutdetail.INVNO And Tout_TaxAc.PNO1=transferoutdetail.PNO1 And Tout_TaxAc.BATCHNO=transferoutdetail.BATCHNO And iif(Tout_TaxAc.prodpos Is null,0,Tout_TaxAc.prodpos)=iif(transferoutdetail.productpos Is null,0,transferoutdetail.productpos))) " & _
        "  left join product On transferoutdetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno" & _
        " where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & unregl & ")" & _
        " and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & _
        " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & var_f & " " & var_s & " " & var_t & "  or product.gstProdCategory is null )" & _
        " AND transferoutdetail.quantity > 0 " & _
        " group by transferout.invno,transferout.seriesname,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, party.STATECODE, " & _
        " StateMaster.StateName, transferout.gross,product.pno1, " & _
        " Product.pname,unit.unitname,product.prodpack ,transferoutdetail.TAXPER ,Tout_TaxAc.prodpos,transferoutdetail.productpos, product.producttype,product.gstProdCategory, transferoutdetail.batchno, " & _
        " transferout.invtype, transferoutdetail.quantity , " & _
        " transferoutdetail.freequantity , transferoutdetail.repqty, transferoutdetail.tax , transferoutdetail.discountrs, transferoutdetail.DisForNet )" & _
        " As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
        " from ( " & _
        " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
        " ,party.pname As tx, " & _
        " taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
        " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " & _
        " group by HSNCODE"
        ' This choice is made before the credit branches are appended below, so credit notes join
        ' whichever document set ans selected.
        If ans = 2 Then
            unreg1 = tout1
        ElseIf ans = 3 Then
            unreg1 = unreg1 & " union all " & tout1
        End If


        Dim unreg2 As String = ""

        ' Credit notes of parties whose bstno is not empty, with every amount and the quantity
        ' multiplied by -1, so that summing them with the sales lowers each HSN code's figures. A
        ' credit line reaches its sale through retinvno, either directly or after a SALE- or TOUT-
        ' prefix, checked in upper case, is cut off; "sale-1234" matches invoice 1234. A credit
        ' has no series or state type, and DisForNet is fixed at 0.00.
        unreg2 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC_1], sum(quantity)*(-1) as [Total Quantity2]," & _
        "(" & unreg_p_on_amt_s & " + " & unregigst2 & " + " & unregcgst2 & " + " & unregsgst2 & " + " & unregcess2 & ")*(-1) AS [Total Value2] , " & unreg_p_on_amt_s & "*(-1) as [Taxable Value2], " & unregigst2 & "*(-1) as [Integrated Tax Amount2], " & unregcgst2 & "*(-1) as [Central Tax Amount2], " & unregsgst2 & "*(-1) as [State/UT Tax Amount2], " & unregcess2 & "*(-1) as [Cess Amount2] " & _
        " from( " & _
        " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
        " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & _
        " product.pname as ProductName,unit.unitname, " & _
        " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
        " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & _
        " '' as StateType, Creditdetail.quantity ,  " & _
        " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " & _
        unreg_p_on_amt & "," & unreg_sgst_s & "," & unreg_cgst_s & "," & unreg_igst_s & "," & unreg_cess_s & _
        " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
        " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))) " & _
        "  left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno" & _
        " where party.bstno <> '' AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & unregl & ")" & _
         " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & var_f & " " & var_s & " " & var_t & "  or product.gstProdCategory is null )" & _
        " AND Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and Creditdetail.quantity>0 " & _
        " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " & _
        " StateMaster.StateName, Credit.gross,product.pno1, " & _
        " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity , " & _
        " Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount )" & _
        " As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
        " from ( " & _
        " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
        " ,party.pname As tx, " & _
        " taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
        " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname" & _
        " group by HSNCODE"

        Dim gstb2b_1 As String

        Dim unreg3 As String

        ' Credit notes of parties with no bstno, negated in the same way as unreg2. For such a
        ' party in a state other than the one in the first Company row, a note counts only when
        ' the linked sale's gross is above limval, and in the company's own state every note
        ' counts. With limval 250000, a note against a 300000 sale to an out-of-state party is
        ' counted, and one against a 200000 sale is not.
        unreg3 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC_1], sum(quantity)*(-1) as [Total Quantity2]," & _
        "(" & unreg_p_on_amt_s & " + " & unregigst2 & " + " & unregcgst2 & " + " & unregsgst2 & " + " & unregcess2 & ")*(-1) AS [Total Value2] , " & unreg_p_on_amt_s & "*(-1) as [Taxable Value2], " & unregigst2 & "*(-1) as [Integrated Tax Amount2], " & unregcgst2 & "*(-1) as [Central Tax Amount2], " & unregsgst2 & "*(-1) as [State/UT Tax Amount2], " & unregcess2 & "*(-1) as [Cess Amount2] " & _
        " from( " & _
        " Select distinct 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
        " StateMaster.StateName, Credit.gross,product.pno1 as ProductCode, " & _
        " product.pname as ProductName,unit.unitname, " & _
        " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
        " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & _
        " '' as StateType, Creditdetail.quantity ,  " & _
        " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " & _
        unreg_p_on_amt & "," & unreg_sgst_s & "," & unreg_cgst_s & "," & unreg_igst_s & "," & unreg_cess_s & _
        " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
        " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos))) " & _
        "  left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno" & _
        " where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dt_comp.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "',sale.gross >" & limval & ",(party.bstno IS NULL OR  party.bstno = '')) AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & unregl & ")" & _
        " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & var_f & " " & var_s & " " & var_t & "  or product.gstProdCategory is null )" & _
        " AND Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND Creditdetail.quantity>0 " & _
        " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " & _
        " StateMaster.StateName, Credit.gross,product.pno1, " & _
        " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity , " & _
        " Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount )" & _
        " As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
        " from ( " & _
        " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
        " ,party.pname As tx, " & _
        " taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
        " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname" & _
        " group by HSNCODE"

        Dim strExdt As String
        Dim strVSCOM As String '03-07-2018

        ' Credit notes are added as UNION ALL branches and re-summed per HSNNO and Description.
        ' lcr adds unreg2, lcrall adds unreg3, and both together add both. With neither flag, the
        ' sale-only gstb2b is used unchanged when only sales are chosen, and otherwise unreg1 is
        ' re-summed alone.
        If lcr = True And lcrall = True Then
            ' Whatever branches are combined, the outer query sums each column per HSNNO and
            ' Description. For code 3004, a sales row with taxable value 1000 and a credit row of
            ' -200 give 800. Coded rows all have an empty description and merge into one row,
            ' while BLANK rows from different branches merge only when their first product names
            ' agree.
            gstb2b = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount] " & _
             " from( " & unreg1 & " union all " & unreg2 & " union all " & unreg3 & ") group by HSNNO,[Description] order by HSNNO"
        ElseIf lcrall = True Then
            gstb2b = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount] " & _
             " from( " & unreg1 & " union all " & unreg3 & ") group by HSNNO,[Description] order by HSNNO"
        ElseIf lcr = True Then
            gstb2b = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount] " & _
             " from( " & unreg1 & " union all " & unreg2 & ") group by HSNNO,[Description] order by HSNNO"
        ElseIf ans <> 1 Then
            ' Transfers out, alone or with sales, are summed again in the same way even without
            ' credit notes, since ans 3 puts two branches into unreg1. With ans 1 and no credit
            ' flag, the earlier gstb2b stays as built, ordered by its HSNNO expression.
            gstb2b = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount] " & _
             " from( " & unreg1 & ") group by HSNNO,[Description] order by HSNNO"
        End If

        '========= gst hsn========================

        rs2.Clear()
        ' rs2 is emptied and then replaced by the table that pmsFillTable returns for the chosen
        ' query.
        rs2.Columns.Clear()
        rs2.Dispose()
        rs2 = New DataTable
        rs2 = pmsFillTable(gstb2b, asCon)
        ' Null text cells become empty strings and null Double cells become 0, so the later
        ' ToString, Val and Compute calls see values; columns of other types keep their nulls.
        For Each row As DataRow In rs2.Rows
            For Each column As DataColumn In rs2.Columns
                If column.DataType Is GetType(String) Then
                    If IsDBNull(row(column)) Then
                        row(column) = String.Empty
                    End If
                End If
                If column.DataType Is GetType(Double) Then
                    If IsDBNull(row(column)) Then
                        row(column) = 0
                    End If
                End If
            Next
        Next
        rs2.TableName = "HSN DETAIL"
        ' A table of this name from an earlier run is replaced, since DataSet table names are
        ' unique.
        If gsthsn.Tables.Contains("HSN DETAIL") Then gsthsn.Tables.Remove("HSN DETAIL")
        ' The table is added to the shared gsthsn data set whether or not pflag is set.
        gsthsn.Tables.Add(rs2)
        ' Only with pflag is the result written into dtMain, whose columns are filled by position:
        ' HSN code, description, UQC, quantity, total value, taxable value, integrated tax,
        ' central tax, state/UT tax and cess.
        If pflag Then
            mR = dtMain.NewRow
            ' This row is appended before any data row, on top of whatever rows dtMain already
            ' held.
            dtMain.Rows.Add(mR)

            rs2.Dispose()
            rs2 = New DataTable
            If gsthsn.Tables.Contains("HSN DETAIL") Then
                ' rs2 is read back from gsthsn, which is the same table that was just added.
                rs2 = gsthsn.Tables("HSN DETAIL")
                dtDts.Dispose()
                dtDts = New DataTable
                ' The distinct HSNNO count starts the summary count. A "BLANK" code is taken off
                ' it once, however many rows carry it.
                dtDts = rs2.DefaultView.ToTable(True, "HSNNO")
                hsncont = dtDts.Rows.Count
                ' Compute sums each column over all rows. An empty table gives DBNull, whose
                ' ToString is empty, and Val turns that into 0.
                gTotVal = Val(rs2.Compute("sum([Total Value])", "").ToString)
                tot_val = Val(rs2.Compute("sum([Taxable Value])", "").ToString)
                temp_cent = Val(rs2.Compute("sum([Integrated Tax Amount])", "").ToString)
                temp_tax = Val(rs2.Compute("sum([Central Tax Amount])", "").ToString)
                temp_inte = Val(rs2.Compute("sum([State/UT Tax Amount])", "").ToString)
                temp_cist = Val(rs2.Compute("sum([Cess Amount])", "").ToString)
                ' Row i of the result goes to row i + 3 of dtMain, so the first HSN row lands at
                ' index 3.
                For i = 0 To rs2.Rows.Count - 1
                    While dtMain.Rows.Count <= i + 3
                        mR = dtMain.NewRow
                        dtMain.Rows.Add(mR)
                    End While
                    For j = 0 To rs2.Columns.Count - 1
                        ' The UQC column at index 2 is written as the text that findstr returns
                        ' for the unit name.
                        If j = 2 Then
                            strsql = findstr(rs2.Rows(i).Item(j).ToString)
                            ' Data rows start at index 3 and the summary sits in row 1, so dtMain
                            ' must already hold its leading rows before this call. Rows are
                            ' appended until index i + 3 exists.
                            dtMain.Rows(i + 3).Item(j) = strsql
                        ElseIf rs2.Rows(i).Item(j).ToString = "BLANK" Then
                            dtMain.Rows(i + 3).Item(j) = ""
                            ' For example, result codes BLANK, 3004 and 8471 give three distinct
                            ' values and a count of 2.
                            hsncont = dtDts.Rows.Count - 1
                        Else

                            dtMain.Rows(i + 3).Item(j) = rs2.Rows(i).Item(j)
                        End If
                        ' Columns 4 to 9, the value and tax amounts, are read back with Val and
                        ' written as text with two decimals and no grouping, so 1234.5 becomes
                        ' 1234.50. The quantity in column 3 is left as the query returned it.
                        If j = 4 Or j = 5 Or j = 6 Or j = 7 Or j = 8 Or j = 9 Then
                            dtMain.Rows(i + 3).Item(j) = Format(Val(dtMain.Rows(i + 3).Item(j).ToString), "########0.00")
                        End If
                    Next
                Next
                ' Row 1 holds the summary: the HSN count in column 0 and the column totals in
                ' columns 4 to 9, formatted the same way as the data rows.
                dtMain.Rows(1).Item(0) = hsncont
                dtMain.Rows(1).Item(4) = Format(gTotVal, "#########0.00")
                dtMain.Rows(1).Item(5) = Format(tot_val, "#########0.00")
                dtMain.Rows(1).Item(6) = Format(temp_cent, "#########0.00")
                dtMain.Rows(1).Item(7) = Format(temp_tax, "#########0.00")
                dtMain.Rows(1).Item(8) = Format(temp_inte, "#########0.00")
                dtMain.Rows(1).Item(9) = Format(temp_cist, "#########0.00")
            End If
        End If
        ' Exit Sub keeps normal completion from running on into the error handler.
        Exit Sub
DataFailed:
        ' The failure message is shown and the method ends. Rows already added to dtMain and a
        ' table already placed in gsthsn stay as they are.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Module
