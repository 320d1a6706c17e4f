' MR_HSNGST2 sums the period's purchase lines by HSN code (the product's ProdPack) into quantity,
' taxable value and central, state/UT, integrated and cess tax. It can also net in debit notes, as
' negative amounts, for parties with or without a bstno. It first collects the tax ledger accounts
' and product codes used in the period. It then turns each tax ledger into summed columns named
' from its code and name, and splices those expressions into SQL strings with date literals in #
' delimiters. The result is added to gsthsn as "HSN DETAIL"; when pflag is set, its rows and
' column totals are also copied into dtMain by column position.
Imports System.Data.OleDb
Imports brimeRa.mdlCommon
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' FromDate and ToDate are overwritten below, so callers set the period through P_Dt1 and
    ''' P_Dt2. Of the category flags, the last True one in the order tested below sets the extra
    ''' product categories, and NonOpt clears them. lcr adds debit notes to parties with a bstno and
    ''' lcrall adds those without one. ssno1 and ssno2 pick which invoice number and date are
    ''' reported and filtered on.
    ''' </summary>
    Friend Sub MR_HSNGST2(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional ByVal useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional lcrall As Boolean = False, Optional pflag As Boolean = False, Optional prjnm As String = "PMS")
        ' Any failing statement is skipped and execution continues with the next one, so a failed
        ' query leaves its DataTable as it was and the later steps still run.
        On Error Resume Next
        Dim dtable As New DataTable
        Dim invTable As New DataTable
        Dim invTable1 As New DataTable
        Dim dtParty As New DataTable
        Dim dtExp As New DataTable
        Dim dtHSN As New DataTable
        Dim dtRowH As DataRow
        Dim dtTable1 As New DataTable
        Dim dtTable2 As New DataTable
        Dim dtTable3local As New DataTable
        Dim dtTable4reg As New DataTable
        Dim dtTable5unreg As New DataTable
        Dim dtExpall As New DataTable
        Dim a As Double
        Dim hi As Integer
        Dim sql As String
        Dim sql1 As String
        ' These accumulators feed the dtMain totals row: iGrossAmount takes the total value and
        ' iReceiverGST the taxable value. iNotUse, iNotUseMaster, iNotUseDetail and iDNCN take the
        ' integrated, central, state/UT and cess sums.
        Dim iGrossAmount As Double = 0
        Dim iPNCDN As Double = 0
        Dim iDNCN As Double = 0
        Dim iReceiverGST As Double = 0
        Dim iUnRegisteredGST As Double = 0
        Dim iNotUseDetail As Double = 0
        Dim iNotUseMaster As Double = 0
        Dim iNotUse As Double = 0
        Dim i As Integer
        Dim k As Integer
        Dim sqlstr As String
        Dim sqlstrA As String
        Dim sqlstrB As String
        Dim sqlstrC As String
        Dim sqlstrD As String
        Dim sqlstrE As String
        Dim sqlstrF As String
        Dim amtstrB As String
        Dim amtstrC As String
        Dim amtstrD As String
        Dim amtstrE As String
        Dim amtstrF As String
        Dim dttemptp As New DataTable
        Dim rec As Integer
        Dim recn As Integer

        dttemptp = pmsFillTable("Select * from taxplan", asCon)

        ' The unregistered invoice value threshold is read from parameter2, matched on an
        ' upper-cased FieldName1 so the case of the stored name does not matter.
        sql = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtable = pmsFillTable(sql, asCon)
        If dtable.Rows.Count > 0 Then
            ' Val turns a missing or non-numeric value into 0, so a stored "0" or text falls back
            ' to the 250000 default just as a missing row does; a FieldValue1 of "300000" gives
            ' 300000.
            If Val(dtable.Rows(0).Item("ugross")) > 0 Then
                iUnRegisteredGST = dtable.Rows(0).Item("ugross")
                dtable.Dispose()
            Else
                iUnRegisteredGST = 250000
            End If
        Else
            iUnRegisteredGST = 250000
        End If

        Dim dtacstr As New DataTable
        Dim dtacp As New DataTable
        Dim dtacc As New DataTable
        ' The first row of dtacc supplies the company STATECODE that the debit-note queries
        ' compare with each party's to label a supply Intra State or Inter State.
        dtacstr = pmsFillTable("select * from taxplanstructure", asCon)
        dtacp = pmsFillTable("select * from Party", asCon)
        dtacc = pmsFillTable("select * from Company", asCon)
        Dim iflag As Integer
        Dim mainstr1 As String
        Dim mainstr2 As String
        Dim mainstr3 As String
        Dim mainstr4 As String
        Dim sqlstr1 As String
        Dim sqlstr2 As String
        Dim sqlstr3 As String
        Dim sqlstr4 As String
        Dim slb As String = ""
        ' Every date filter below uses P_Dt1 and P_Dt2. The format MM\/dd\/yyyy escapes the
        ' slashes so Format writes '/' whatever the culture's date separator is, giving
        ' month-first literals inside # delimiters.
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim dtheader As New DataTable
        Dim dtnetamt As New DataTable
        Dim dtitmName As New DataTable
        Dim dtrate As New DataTable
        Dim ifl As Integer
        Dim igl As Integer
        Dim iExpFlg As Integer
        Dim sExpLdgr As String
        Dim sExpLdgrn As String
        Dim sExpLdgrRR As String
        Dim sExpLdgrQ As String
        Dim spno1s As String
        iExpFlg = 0
        ifl = 0
        spno1s = ""
        sExpLdgr = ""
        sExpLdgrn = ""
        sExpLdgrRR = ""
        sExpLdgrQ = ""
        ' Each flag overwrites sExpLdgr rather than adding to it, so the last True flag in this
        ' order decides; ExAll and NilAll both True give only category 2. The string is spliced
        ' into the purchase queries' product filters, widening categories 0, 1 and null with 2, 3
        ' or 4.
        If ExNilAll = True Then
            sExpLdgr = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn = True Then
            sExpLdgr = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExAll = True Then
            sExpLdgr = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            sExpLdgr = " or product.gstProdCategory=3 "
        End If
        If NilAll = True Then
            sExpLdgr = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            sExpLdgr = " or product.gstProdCategory=2 "
        End If
        If NonGstAll = True Then
            sExpLdgr = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            sExpLdgr = " or product.gstProdCategory=4 "
        End If
        ' NonOpt empties all four category strings, leaving only categories 0, 1 and null in the
        ' filters.
        If NonOpt = True Then
            sExpLdgr = ""
            sExpLdgrn = ""
            sExpLdgrRR = ""
            sExpLdgrQ = ""
        End If
        Dim spart As Integer
        ' With spart fixed at 1, only the purchase branches (plus debit notes when asked) are
        ' taken, and the transferin branches are not reached.
        spart = 1
        spart = 1
        If prjnm = "PMS" Then
            Dim psdcis As String
            Dim psdctr As String

            Dim dtaccs As DataTable
            Dim accs As String
            psdcis = ""
            psdctr = ""
            dtaccs = New DataTable
            If spart = 1 Then
                ' Collects the ledger account of every tax name used on purchase lines dated in
                ' the period; these are the tax ledgers whose columns the queries will sum.
                psdctr = "select distinct taxplan.account as acc_cd from (Purchase inner JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) inner join taxplan on Purchasedetail.taxper=taxplan.taxname where Purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                ' With either debit-note flag, the accounts on debit-note lines are merged in;
                ' UNION also removes duplicates across the two lists.
                If lcr = True Or lcrall = True Then
                    psdcis = "select distinct taxplan.account as acc_cd from (Debit inner join Debitdetail on Debit.creditno=Debitdetail.creditno) inner join taxplan on Debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                    psdctr = psdctr & " UNION " & psdcis
                End If
            ElseIf spart = 2 Then
                psdctr = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                If lcr = True Or lcrall = True Then
                    psdcis = "select distinct taxplan.account as acc_cd from (Debit inner join Debitdetail on Debit.creditno=Debitdetail.creditno) inner join taxplan on Debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    psdctr = psdctr & " UNION " & psdcis
                End If
            ElseIf spart = 3 Then
                sql = "select distinct taxplan.account as acc_cd from (Purchase inner JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) inner join taxplan on Purchasedetail.taxper=taxplan.taxname where Purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                sql1 = "select distinct taxplan.account as acc_cd from (transferin inner join transferindetail on transferin.sno=transferindetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "

                psdctr = sql & " UNION " & sql1

                If lcr = True Or lcrall = True Then
                    psdcis = "select distinct taxplan.account as acc_cd from (Debit inner join Debitdetail on Debit.creditno=Debitdetail.creditno) inner join taxplan on Debitdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                    psdctr = psdctr & " UNION " & psdcis
                End If

            End If
            accs = ""
            Dim ssppn As String
            dtaccs = New DataTable
            ' Filled on a new connection opened from asCon's connection string, which the Using
            ' block closes and disposes, leaving asCon itself open or closed as it was.
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adap As New OleDbDataAdapter(psdctr, cn)
                adap.Fill(dtaccs)
            End Using
            accs = "0"
            ' acc_cd values are joined without quotes for the IN list of the ledger query;
            ' accounts 301, 302 and 305 give "301,302,305".
            accs = String.Join(",", dtaccs.Rows.Cast(Of DataRow)().Select(Function(row) row.Item("acc_cd")).ToArray())
            dtaccs.Dispose()
            ' No tax ledger in the period leaves nothing to report, so the method returns before
            ' gsthsn or dtMain are touched.
            If accs = "" Then
                Exit Sub
            End If
            igl = 1
            Dim dtprodpack1 As New DataTable
            Dim dtprodpack As New DataTable
            Dim dtprodpack22 As New DataTable
            Dim dtprodpack2 As New DataTable
            Dim dtmainstr As New DataTable
            Dim dtmainstrgsttype As New DataTable
            Dim dtmainstr1 As New DataTable
            Dim spphsn As String
            Dim spnodel As String
            spphsn = ""
            spnodel = ""
            sqlstr1 = ""
            sqlstr2 = ""
            sqlstr3 = ""
            sqlstr4 = ""
            mainstr1 = "[CGST]"
            mainstr2 = "[SGST]"
            mainstr3 = "[IGST]"
            mainstr4 = "[CESS]"
            ' Product codes on purchase lines in the period, plus debit-note lines when lcr or
            ' lcrall is set; the spart branches below reassign it.
            spphsn = "select pno1 from Purchase inner JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno  where Purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If spart = 1 Then
                spphsn = "select pno1 from Purchase inner JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno where Purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr = True Or lcrall = True Then
                    spphsn = spphsn & " UNION select pno1 from Debit inner join Debitdetail on Debit.creditno=Debitdetail.creditno where Debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                End If
            ElseIf spart = 2 Then
                spphsn = "select pno1 from transferin inner join transferindetail on transferin.sno=transferindetail.sno where transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr = True Or lcrall = True Then
                    spphsn = spphsn & " UNION select pno1 from Debit inner join Debitdetail on Debit.creditno=Debitdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                End If
            ElseIf spart = 3 Then
                spphsn = "select pno1 from Purchase inner JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno where Purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# Union select pno1 from transferin inner join transferindetail on transferin.sno=transferindetail.sno where transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                If lcr = True Or lcrall = True Then
                    spphsn = spphsn & " UNION select pno1 from Debit inner join Debitdetail on Debit.creditno=Debitdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                End If
            End If
            spnodel = ""
            Dim ssppo As String
            ssppo = ""
            ' Wrapping the union in a derived table lets DISTINCT and the length test drop
            ' duplicate, null and empty codes.
            ssppo = "Select distinct pno1 from (" & spphsn & ") where len(pno1)>0"
            dtprodpack1 = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adap As New OleDbDataAdapter(ssppo, cn)
                adap.Fill(dtprodpack1)
            End Using
            spnodel = "0"
            ' Product codes are joined without quotes for the product.pno1 IN list.
            spnodel = String.Join(",", dtprodpack1.Rows.Cast(Of DataRow)().Select(Function(row) row.Item("pno1")).ToArray())
            dtprodpack1.Dispose()

            ' Reduces those products to their distinct HSN codes, treating a null ProdPack as ''
            ' so products without a code form one blank group, with the same category filter as
            ' the main queries.
            sql = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & spnodel & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & sExpLdgr & " " & sExpLdgrn & " " & sExpLdgrRR & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "
            dtprodpack = New DataTable
            Using cn As New OleDbConnection(asCon.ConnectionString.ToString), adap As New OleDbDataAdapter(sql, cn)
                adap.Fill(dtprodpack)
            End Using
            spnodel = "0"
            ' Builds a quoted IN list with apostrophes doubled: codes 1001 and "" give '1001',''.
            ' With no rows the join yields "", the list becomes '', and only blank codes match.
            spnodel = String.Join("','", dtprodpack.Rows.Cast(Of DataRow)().Select(Function(row) row.Item("ProdPack").ToString().Replace("'", "''")).ToArray())
            spnodel = "'" & spnodel.ToString() & "'"
            dtprodpack.Dispose()
            Dim iic As Long
            Dim iis As Long

            iic = 0
            iis = 0
            ' One row per tax ledger and rate among the period's accounts with accounttype 20,
            ' carrying its structure's gsttype, ordered by pcode and percent.
            sql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" & accs & ")) order by pcode,percent"
            dtmainstr = pmsFillTable(sql, asCon)
            If dtmainstr.Rows.Count > 0 Then
                Dim dcrow() As DataRow
                ' iic counts positive-rate gsttype 2 rows and iis positive-rate gsttype 0 rows;
                ' together they decide below which ledgers contribute their base amount.
                dcrow = dtmainstr.Select("gsttype=2 and percent>0")
                iic = dcrow.Length
                dcrow = dtmainstr.Select("gsttype=0 and percent>0")
                iis = dcrow.Length
                For i = 0 To dtmainstr.Rows.Count - 1
                    ' Rows for which MR_SameLedgerAsRowBefore returns True are skipped and add no
                    ' terms to any expression.
                    If MR_SameLedgerAsRowBefore(dtmainstr, i) Then Continue For

                    ' A column name is pcode, an underscore, and the ledger name with '.' changed
                    ' to '@' and spaces removed: ledger 105 named "Input C.G.S.T" gives
                    ' [105_InputC@G@S@T] for its tax and [105_ON_AMT_InputC@G@S@T] for its base.
                    ' These must resolve to columns of the tables joined in the inner queries.
                    sql = dtmainstr.Rows(i).Item("pname").ToString
                    sql = sql.Replace(".", "@").Replace(" ", "")
                    Dim sn As Long
                    sn = Val(dtmainstr.Rows(i).Item("pcode").ToString)
                    If IsDBNull(dtmainstr.Rows(i).Item("gsttype")) = False Then
                        ' Tax amounts go to one of four sums by gsttype: 0 to sqlstrC, 2 to
                        ' sqlstrD, 1 to sqlstrE and 4 to sqlstrF; other values add no tax term.
                        ' The strings start as Nothing, which = treats as equal to "", so the
                        ' first match starts each sum.
                        If dtmainstr.Rows(i).Item("gsttype") = 0 Then
                            If sqlstrC = "" Then
                                ' Each term is wrapped in iif(... is null, 0, ...), so a ledger
                                ' with no amounts in a group adds 0 instead of making the whole
                                ' sum null.
                                sqlstrC = "iif(SUM([" & sn & "_" & sql & "]) is null,0,SUM([" & sn & "_" & sql & "]))"
                            Else
                                sqlstrC = sqlstrC & "+iif(SUM([" & sn & "_" & sql & "]) is null,0,SUM([" & sn & "_" & sql & "]))"
                            End If
                        End If
                        If dtmainstr.Rows(i).Item("gsttype") = 2 Then
                            If sqlstrD = "" Then
                                sqlstrD = "iif(SUM([" & sn & "_" & sql & "]) is null,0,SUM([" & sn & "_" & sql & "]))"
                            Else
                                sqlstrD = sqlstrD & "+iif(SUM([" & sn & "_" & sql & "]) is null,0,SUM([" & sn & "_" & sql & "]))"
                            End If
                        End If
                        If dtmainstr.Rows(i).Item("gsttype") = 1 Then
                            If sqlstrE = "" Then
                                sqlstrE = "iif(SUM([" & sn & "_" & sql & "]) is null,0,SUM([" & sn & "_" & sql & "]))"
                            Else
                                sqlstrE = sqlstrE & "+iif(SUM([" & sn & "_" & sql & "]) is null,0,SUM([" & sn & "_" & sql & "]))"
                            End If
                        End If
                        If dtmainstr.Rows(i).Item("gsttype") = 4 Then
                            If sqlstrF = "" Then
                                sqlstrF = "iif(SUM([" & sn & "_" & sql & "]) is null,0,SUM([" & sn & "_" & sql & "]))"
                            Else
                                sqlstrF = sqlstrF & "+iif(SUM([" & sn & "_" & sql & "]) is null,0,SUM([" & sn & "_" & sql & "]))"
                            End If
                        End If
                    End If
                    ' sql1 is the alias of the base-amount column, which the outer queries total
                    ' as the taxable value.
                    sql1 = "[ON AMT(T)]"
                    ' sqlstrB gathers each ledger's tax term beside the base terms; whether
                    ' sqlstrA has started decides if a term starts a new sum or is appended.
                    If sqlstrA = "" Then
                        sqlstrB = "iif(SUM([" & sn & "_" & sql & "])is null,0,SUM([" & sn & "_" & sql & "]))"
                        If IsDBNull(dtmainstr.Rows(i).Item("gsttype")) = False Then
                            ' The base is added for gsttype 2 and 1 ledgers, and for type-0 ledgers
                            ' when there is no positive type-2 ledger but at least one positive
                            ' type-0 one. Otherwise a type-0 ledger adds its base only at a zero
                            ' rate. This way a line carrying both type-2 and type-0 tax counts its
                            ' base once, from the type-2 side.
                            If (dtmainstr.Rows(i).Item("gsttype") = 2 Or dtmainstr.Rows(i).Item("gsttype") = 1) Or (dtmainstr.Rows(i).Item("gsttype") = 0 And iic = 0 And iis >= 1) Then
                                ' For example, ledgers 201 (gsttype 2, 9%), 202 (gsttype 0, 9%)
                                ' and 203 (gsttype 1, 18%) give iic = 1 and iis = 1, so the bases
                                ' of 201 and 203 are summed and 202's is left out.
                                sqlstrA = "iif(SUM([" & sn & "_ON_AMT_" & sql & "]) is null,0,SUM([" & sn & "_ON_AMT_" & sql & "]))"
                            Else
                                ' A gsttype 4 ledger, or one of any other type, also lands here
                                ' and fails this test, so cess ledgers never contribute a base.
                                If Val(dtmainstr.Rows(i).Item("gsttype").ToString) = 0 And Val(dtmainstr.Rows(i).Item("percent").ToString) = 0 Then
                                    sqlstrA = "iif(SUM([" & sn & "_ON_AMT_" & sql & "]) is null,0,SUM([" & sn & "_ON_AMT_" & sql & "]))"
                                End If
                            End If
                        Else
                            ' A ledger with no structure gsttype always contributes its base.
                            sqlstrA = "iif(SUM([" & sn & "_ON_AMT_" & sql & "]) is null,0,SUM([" & sn & "_ON_AMT_" & sql & "]))"
                        End If
                    Else
                        sqlstrB = sqlstrB & "+iif(SUM([" & sn & "_" & sql & "])is null,0,SUM([" & sn & "_" & sql & "]))"
                        If IsDBNull(dtmainstr.Rows(i).Item("gsttype")) = False Then
                            If (dtmainstr.Rows(i).Item("gsttype") = 2 Or dtmainstr.Rows(i).Item("gsttype") = 1) Or (dtmainstr.Rows(i).Item("gsttype") = 0 And iic = 0 And iis >= 1) Then
                                sqlstrA = sqlstrA & "+iif(SUM([" & sn & "_ON_AMT_" & sql & "]) is null,0,SUM([" & sn & "_ON_AMT_" & sql & "]))"
                            Else
                                If Val(dtmainstr.Rows(i).Item("gsttype").ToString) = 0 And Val(dtmainstr.Rows(i).Item("percent").ToString) = 0 Then
                                    sqlstrA = sqlstrA & "+iif(SUM([" & sn & "_ON_AMT_" & sql & "]) is null,0,SUM([" & sn & "_ON_AMT_" & sql & "]))"
                                End If
                            End If
                        Else
                            sqlstrA = sqlstrA & "+iif(SUM([" & sn & "_ON_AMT_" & sql & "]) is null,0,SUM([" & sn & "_ON_AMT_" & sql & "]))"
                        End If
                    End If
                Next
                ' Column aliases are renamed after the structures. Each gsttype takes the
                ' StructureName of its last row in this list, in brackets; types with no structure
                ' keep [CGST], [SGST], [IGST] or [CESS].
                sql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
                dtmainstr = pmsFillTable(sql, asCon)
                If dtmainstr.Rows.Count > 0 Then
                    For i = 0 To dtmainstr.Rows.Count - 1
                        If IsDBNull(dtmainstr.Rows(i).Item("gsttype")) = False Then
                            If dtmainstr.Rows(i).Item("gsttype") = 0 Then
                                mainstr2 = "[" & dtmainstr.Rows(i).Item("StructureName").ToString & "]"
                            End If
                            If dtmainstr.Rows(i).Item("gsttype") = 2 Then
                                mainstr1 = "[" & dtmainstr.Rows(i).Item("StructureName").ToString & "]"
                            End If
                            If dtmainstr.Rows(i).Item("gsttype") = 1 Then
                                mainstr3 = "[" & dtmainstr.Rows(i).Item("StructureName").ToString & "]"
                            End If
                            If dtmainstr.Rows(i).Item("gsttype") = 4 Then
                                mainstr4 = "[" & dtmainstr.Rows(i).Item("StructureName").ToString & "]"
                            End If
                        End If
                    Next
                End If
                ' The outer SELECT sums each inner column by its alias: gsttype 2 becomes amtstrC,
                ' reported as Central Tax; gsttype 0 becomes amtstrD, State/UT Tax; gsttype 1
                ' becomes amtstrE, Integrated Tax; gsttype 4 becomes amtstrF, Cess. A type with no
                ' ledgers gives a constant 0 column, and its amtstr, assigned the Integer 0,
                ' becomes the text "0", so the column layout stays fixed.
                If sqlstrD = "" Then
                    sqlstrD = "0 AS " & mainstr1
                    amtstrC = 0
                Else
                    sqlstrD = "(" & sqlstrD & ") AS " & mainstr1
                    amtstrC = "SUM(" & mainstr1 & ")"
                End If
                If sqlstrC = "" Then
                    sqlstrC = "0 AS " & mainstr2
                    amtstrD = 0
                Else
                    sqlstrC = "(" & sqlstrC & ") AS " & mainstr2
                    amtstrD = "SUM(" & mainstr2 & ")"
                End If
                If sqlstrE = "" Then
                    sqlstrE = "0 AS " & mainstr3
                    amtstrE = 0
                Else
                    sqlstrE = "(" & sqlstrE & ") AS " & mainstr3
                    amtstrE = "SUM(" & mainstr3 & ")"
                End If
                If sqlstrF = "" Then
                    sqlstrF = "0 AS " & mainstr4
                    amtstrF = 0
                Else
                    sqlstrF = "(" & sqlstrF & ") AS " & mainstr4
                    amtstrF = "SUM(" & mainstr4 & ")"
                End If
                ' The base terms are aliased [ON AMT(T)], and amtstrB sums that alias as the
                ' taxable value.
                sqlstrA = "(" & sqlstrA & ") AS " & sql1
                amtstrB = "SUM(" & sql1 & ")"
            End If
            Dim spphno As String
            Dim sphsnf1 As String
            Dim sphsnf2 As String
            Dim sphsnf3 As String
            spphno = ""
            sphsnf1 = ""
            sphsnf2 = ""
            sphsnf3 = ""
            ' ssno1 reports purchase.Sno with invdate, ssno2 reports purchase.invno with invdate,
            ' and neither reports sno with sdate; ssno1 wins when both are set. sphsnf2 is the
            ' column tested against the period, so these flags also change which purchases fall
            ' inside it.
            If ssno1 = 1 Then
                spphno = "purchase.Sno AS invno, purchase.invdate,"
                sphsnf1 = "transferin.Sno AS invno, transferin.invdate,"
                sphsnf2 = "purchase.invdate"
                sphsnf3 = "transferin.invdate"

            ElseIf ssno2 = 1 Then
                spphno = "purchase.invno, purchase.invdate,"
                sphsnf1 = "transferin.Invno, transferin.invdate,"
                sphsnf2 = "purchase.invdate"
                sphsnf3 = "transferin.invdate"
            Else
                spphno = "purchase.sno AS invno, purchase.sdate AS invdate,"
                sphsnf1 = "transferin.sno AS invno, transferin.sdate AS invdate,"
                sphsnf2 = "purchase.sdate"
                sphsnf3 = "transferin.sdate"

            End If
            Dim sphsno As String
            Dim sphsnf12 As String
            sphsno = ""
            sphsnf12 = ""
            ' Group-by columns matching the selected invoice columns; they are only set when spart
            ' is 1.
            If spart = 1 Then
                If ssno1 = 1 Then
                    sphsno = "purchase.Sno, purchase.invdate,"
                    sphsnf12 = "transferin.Sno, transferin.invdate,"
                ElseIf ssno2 = 1 Then
                    sphsno = "purchase.invno, purchase.invdate,"
                    sphsnf12 = "transferin.Invno, transferin.invdate,"
                Else
                    sphsno = "purchase.sno, purchase.sdate,"
                    sphsnf12 = "transferin.sno, transferin.sdate"

                End If
            End If
            sqlstr = ""
            ' Purchase-only summary, kept as the final query when neither lcr nor lcrall is set.
            ' The inner SELECT gives one row per purchase line and tax-account row, with
            ' per-ledger base and tax columns. The outer SELECT groups those rows by HSN code and
            ' description, and Total Value is the taxable value plus all four taxes. A blank code
            ' reads BLANK and takes its Description from the first product name.
            sqlstr = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC], sum(quantity) as [Total Quantity]," & amtstrB & " + " & amtstrE & " + " & amtstrC & " + " & amtstrD & " + " & amtstrF & " AS [Total Value] , " & amtstrB & " as [Taxable Value], " & amtstrE & " as [Integrated Tax Amount], " & amtstrC & " as [Central Tax Amount], " & amtstrD & " as [State/UT Tax Amount], " & amtstrF & " as [Cess Amount]  from(  Select distinct 'S' as doctype," & spphno & " purchase.AutoInc as csno, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " & _
                " StateMaster.StateName, Purchase.gross,product.pno1 as ProductCode, " & _
                " product.pname as ProductName,unit.unitname,IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " & _
                " purchasedetail.TAXPER,Pur_taxac.prodpos,purchasedetail.productpos,product.gstProdCategory, purchasedetail.batchno, " & _
                " purchasedetail.qtybilled as quantity," & sqlstrA & "," & sqlstrD & "," & sqlstrC & "," & sqlstrE & "," & sqlstrF & " " & _
                "from (((((( Purchase left join Pur_TaxAc on Purchase.sno=Pur_TaxAc.invno )left join party on Purchase.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                " left JOIN PurchaseDETAIL ON (Pur_TAXaC.INVNO=PurchaseDETAIL.SNO AND Pur_TAXaC.PNO1=PurchaseDETAIL.PNO1 AND Pur_TAXaC.BATCHNO=PurchaseDETAIL.BATCHNO and iif(Pur_taxac.prodpos is null,0,Pur_taxac.prodpos)=iif(Purchasedetail.productpos is null,0,Purchasedetail.productpos))) " & _
                " left join product on Purchasedetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & spnodel & ") and " & sphsnf2 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & sExpLdgr & " " & sExpLdgrn & " " & sExpLdgrRR & "  or product.gstProdCategory is null ) and Product.itc<>2 AND purchasedetail.qtybilled > 0  group by " & sphsno & " purchase.AutoInc, purchase.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE, " & _
                " StateMaster.StateName, purchase.gross,product.pno1,Product.prodpack,HSNMASTER.description, " & _
                " Product.pname ,purchasedetail.TAXPER,Pur_taxac.prodpos,purchasedetail.productpos,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled,unit.unitname  ) As mrsql3" & _
                " left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
                " from ( " & _
                " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
                " ,party.pname As tx,  taxplanstructure.GSTTYPE from ( " & _
                " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " & _
                " group by HSNCODE,hsndesc ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

            sqlstr1 = ""
            ' Same purchase summary with aliases suffixed 2 and UQC_1, so its columns line up with
            ' the debit-note queries in a UNION ALL. Tax-account rows meet detail lines on
            ' invoice, product, batch and line position, with a null position taken as 0 on both
            ' sides. The mrsql4 join adds each tax name's combined rate over gsttype 0, 1 and 2
            ' ledgers; being grouped by taxname, it keeps each inner row once.
            sqlstr1 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),iif(hsndesc is null or hsndesc='','',hsndesc)) AS [Description],FIRST(unitname) as [UQC_1], sum(quantity) as [Total Quantity2],(" & amtstrB & " + " & amtstrE & " + " & amtstrC & " + " & amtstrD & " + " & amtstrF & ") AS [Total Value2] , " & amtstrB & " as [Taxable Value2], " & amtstrE & " as [Integrated Tax Amount2], " & amtstrC & " as [Central Tax Amount2], " & amtstrD & " as [State/UT Tax Amount2], " & amtstrF & " as [Cess Amount2]  from(  Select distinct 'S' as doctype," & spphno & " purchase.AutoInc as csno, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE, " & _
                " StateMaster.StateName, Purchase.gross,product.pno1 as ProductCode, " & _
                " product.pname as ProductName,unit.unitname,IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,HSNMASTER.description as hsndesc, " & _
                " purchasedetail.TAXPER,Pur_taxac.prodpos,purchasedetail.productpos,product.gstProdCategory, purchasedetail.batchno, " & _
                " purchasedetail.qtybilled as quantity," & sqlstrA & "," & sqlstrD & "," & sqlstrC & "," & sqlstrE & "," & sqlstrF & " " & _
                "from (((((( Purchase left join Pur_TaxAc on Purchase.sno=Pur_TaxAc.invno )left join party on Purchase.pcode=party.pcode)left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                " left JOIN PurchaseDETAIL ON (Pur_TAXaC.INVNO=PurchaseDETAIL.SNO AND Pur_TAXaC.PNO1=PurchaseDETAIL.PNO1 AND Pur_TAXaC.BATCHNO=PurchaseDETAIL.BATCHNO and iif(Pur_taxac.prodpos is null,0,Pur_taxac.prodpos)=iif(Purchasedetail.productpos is null,0,Purchasedetail.productpos))) " & _
                " left join product on Purchasedetail.pno1=product.pno1)left join HSNMASTER on Product.prodpack=HSNMASTER.hsnno)left join [unit] on product.unit=[unit].unitno where IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & spnodel & ") and " & sphsnf2 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & sExpLdgr & " " & sExpLdgrn & " " & sExpLdgrRR & "  or product.gstProdCategory is null ) and Product.itc<>2 AND purchasedetail.qtybilled > 0  group by " & sphsno & " purchase.AutoInc, purchase.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE, " & _
                " StateMaster.StateName, purchase.gross,product.pno1,Product.prodpack,HSNMASTER.description, " & _
                " Product.pname ,purchasedetail.TAXPER,Pur_taxac.prodpos,purchasedetail.productpos,product.gstProdCategory, purchasedetail.batchno, purchasedetail.qtybilled,unit.unitname  ) As mrsql3" & _
                " left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
                " from ( " & _
                " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
                " ,party.pname As tx,  taxplanstructure.GSTTYPE from ( " & _
                " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " & _
                " group by HSNCODE,hsndesc ORDER BY IIF(HSNCODE='','BLANK',HSNCODE)"

            ' Debit notes to parties with a non-empty bstno, used when lcr is set. Quantity and
            ' every amount are multiplied by -1 so that, unioned with the purchases, they reduce
            ' the HSN totals. Description is '' except for blank codes, and the category filter
            ' ignores the optional categories. The original purchase is found by matching retinvno
            ' and retinvdate, concatenated, against invno and invdate.
            sqlstr2 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC_1], sum(quantity)*(-1) as [Total Quantity2],(" & amtstrB & " + " & amtstrE & " + " & amtstrC & " + " & amtstrD & " + " & amtstrF & ")*(-1) AS [Total Value2] , " & amtstrB & "*(-1) as [Taxable Value2], " & amtstrE & "*(-1) as [Integrated Tax Amount2], " & amtstrC & "*(-1) as [Central Tax Amount2], " & amtstrD & "*(-1) as [State/UT Tax Amount2], " & amtstrF & "*(-1) as [Cess Amount2]  from( " & _
                " Select distinct 'S' as doctype, Debit.creditno as invno,'' as seriesname,Debit.csno ,Debit.creditdate as invdate, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                " StateMaster.StateName, Debit.gross,product.pno1 as ProductCode, " & _
                " product.pname as ProductName,unit.unitname,iif((Party.STATECODE = '" & dtacc.Rows(0).Item("STATECODE").ToString().Replace("'", "''") & "'),'Intra State','Inter State') as [Supply Type], " & _
                " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
                " DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, " & _
                " '' as StateType, Debitdetail.quantity ,  " & _
                " Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , Debitdetail.discount as discountrs,purchase.sno as RetInvno,purchase.sdate as RetInvDate, '0.00' as DisForNet, " & sqlstrA & "," & sqlstrD & "," & sqlstrC & "," & sqlstrE & "," & sqlstrF & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                " left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))  " & _
                " left join product On Debitdetail.pno1=product.pno1) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where party.bstno<>'' AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & spnodel & ") and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and Product.itc<>2 AND Debitdetail.quantity>0 " & _
                " group by Debit.creditno,Debit.csno ,Debit.creditdate, Debit.pcode , party.pname , party.bstno, party.STATECODE, " & _
                " StateMaster.StateName, Debit.gross,product.pno1, " & _
                " Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos,purchase.sno,purchase.sdate, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity , " & _
                " Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount ) As mrsql3" & _
                " left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
                " from ( " & _
                " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
                " ,party.pname As tx,  taxplanstructure.GSTTYPE from ( " & _
                " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname" & _
                " group by HSNCODE"

            ' The same debit-note query for parties whose bstno is null or empty, used when lcrall
            ' is set; the two bstno tests split debit notes without overlap.
            sqlstr3 = "Select IIF(HSNCODE='','BLANK',HSNCODE) AS HSNNO,IIF(HSNCODE='',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC_1], sum(quantity)*(-1) as [Total Quantity2],(" & amtstrB & " + " & amtstrE & " + " & amtstrC & " + " & amtstrD & " + " & amtstrF & ")*(-1) AS [Total Value2] , " & amtstrB & "*(-1) as [Taxable Value2], " & amtstrE & "*(-1) as [Integrated Tax Amount2], " & amtstrC & "*(-1) as [Central Tax Amount2], " & amtstrD & "*(-1) as [State/UT Tax Amount2], " & amtstrF & "*(-1) as [Cess Amount2]  from( " & _
                " Select distinct 'S' as doctype, Debit.creditno as invno,'' as seriesname,Debit.csno ,Debit.creditdate as invdate, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                " StateMaster.StateName, Debit.gross,product.pno1 as ProductCode, " & _
                " product.pname as ProductName,unit.unitname,iif((Party.STATECODE = '" & dtacc.Rows(0).Item("STATECODE").ToString().Replace("'", "''") & "'),'Intra State','Inter State') as [Supply Type], " & _
                " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
                " DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, " & _
                " '' as StateType, Debitdetail.quantity ,  " & _
                " Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , Debitdetail.discount as discountrs,purchase.sno as RetInvno,purchase.sdate as RetInvDate, '0.00' as DisForNet, " & sqlstrA & "," & sqlstrD & "," & sqlstrC & "," & sqlstrE & "," & sqlstrF & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                " left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))  " & _
                " left join product On Debitdetail.pno1=product.pno1) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where (party.bstno IS NULL OR  party.bstno = '') AND IIF(Product.prodpack IS NULL OR Product.prodpack ='','',Product.prodpack ) IN(" & spnodel & ") and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and Product.itc<>2 AND Debitdetail.quantity>0 " & _
                " group by Debit.creditno,Debit.csno ,Debit.creditdate, Debit.pcode , party.pname , party.bstno, party.STATECODE, " & _
                " StateMaster.StateName, Debit.gross,product.pno1, " & _
                " Product.pname,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos,purchase.sno,purchase.sdate, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity , " & _
                " Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount ) As mrsql3" & _
                " left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
                " from ( " & _
                " Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " & _
                " ,party.pname As tx,  taxplanstructure.GSTTYPE from ( " & _
                " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname" & _
                " group by HSNCODE"

            ' The final query unions the purchase rows with the chosen debit-note sets and groups
            ' them again by HSNNO and Description. Both flags take both kinds of notes, lcrall
            ' alone takes the unregistered ones and lcr alone the registered ones. HSN 1001 bought
            ' at 10000 taxable with a 1000 registered debit note gives 9000 under lcr.
            If lcr = True And lcrall = True Then
                sqlstr = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount]  from( " & sqlstr1 & " union all " & sqlstr2 & " union all " & sqlstr3 & ") group by HSNNO,[Description] order by HSNNO"
            ElseIf lcrall = True Then
                sqlstr = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount]  from( " & sqlstr1 & " union all " & sqlstr3 & ") group by HSNNO,[Description] order by HSNNO"
            ElseIf lcr = True Then
                sqlstr = "Select HSNNO,[Description],FIRST([UQC_1]) AS [UQC], sum([Total Quantity2]) as [Total Quantity],sum([Total Value2]) AS [Total Value] , sum([Taxable Value2]) as [Taxable Value], sum([Integrated Tax Amount2]) as [Integrated Tax Amount], sum([Central Tax Amount2]) as [Central Tax Amount], sum([State/UT Tax Amount2]) as [State/UT Tax Amount], sum([Cess Amount2]) as [Cess Amount]  from( " & sqlstr1 & " union all " & sqlstr2 & ") group by HSNNO,[Description] order by HSNNO"
            End If
        End If
        ' invTable is rebuilt from whichever sqlstr was chosen above.
        invTable.Clear()
        invTable.Columns.Clear()
        invTable.Dispose()
        invTable = New DataTable
        invTable = pmsFillTable(sqlstr, asCon)
        ' Null string cells become empty strings, so readers of HSN DETAIL and the copy below get
        ' "" instead of DBNull.
        For Each dr As DataRow In invTable.Rows
            For Each dc As DataColumn In invTable.Columns
                If dc.DataType Is GetType(System.String) Then
                    If IsDBNull(dr(dc)) = True Then
                        dr(dc) = String.Empty
                    End If
                End If
            Next
        Next
        invTable.TableName = "HSN DETAIL"
        ' DataTableCollection.Add rejects a second table with the same name, so gsthsn must not
        ' already hold an HSN DETAIL table when this runs.
        gsthsn.Tables.Add(invTable)
        ' dtMain must arrive with at least two rows: row 1 receives the totals and HSN rows are
        ' written from index 3. One blank row is added first, and more are added until each HSN
        ' row's index exists.
        If pflag Then
            dtRowH = dtMain.NewRow
            dtMain.Rows.Add(dtRowH)
            invTable.Dispose()
            invTable = New DataTable
            If gsthsn.Tables.Contains("HSN DETAIL") Then
                invTable = gsthsn.Tables("HSN DETAIL")
                dtHSN.Dispose()
                dtHSN = New DataTable
                ' ToTable with distinct set and only HSNNO counts each code once; codes 1001, 2002
                ' and BLANK give igl = 3.
                dtHSN = invTable.DefaultView.ToTable(True, "HSNNO") ' to remove redundant rows
                igl = dtHSN.Rows.Count
                ' Column totals for the header row; Val over ToString turns the null sum of an
                ' empty table into 0.
                iGrossAmount = Val(invTable.Compute("sum([Total Value])", "").ToString)
                iReceiverGST = Val(invTable.Compute("sum([Taxable Value])", "").ToString)
                iNotUse = Val(invTable.Compute("sum([Integrated Tax Amount])", "").ToString)
                iNotUseMaster = Val(invTable.Compute("sum([Central Tax Amount])", "").ToString)
                iNotUseDetail = Val(invTable.Compute("sum([State/UT Tax Amount])", "").ToString)
                iDNCN = Val(invTable.Compute("sum([Cess Amount])", "").ToString)
                For i = 0 To invTable.Rows.Count - 1
                    ' With three rows after the first add, i = 0 adds one row so index 3 exists,
                    ' and each later i adds one more.
                    While dtMain.Rows.Count <= i + 3
                        dtRowH = dtMain.NewRow
                        dtMain.Rows.Add(dtRowH)
                    End While
                    ' Columns are copied by position, so dtMain needs at least as many columns, in
                    ' the query's order: HSNNO, Description, UQC, quantity, total, taxable,
                    ' integrated, central, state/UT, cess.
                    For k = 0 To invTable.Columns.Count - 1
                        If k = 2 Then
                            Dim handle As String
                            ' The UQC cell is passed through findstr, and the returned text is
                            ' stored.
                            handle = findstr(invTable.Rows(i).Item(k).ToString)
                            dtMain.Rows(i + 3).Item(k) = handle
                        ElseIf invTable.Rows(i).Item(k).ToString = "BLANK" Then
                            dtMain.Rows(i + 3).Item(k) = ""
                            igl = igl - 1
                        Else
                            dtMain.Rows(i + 3).Item(k) = invTable.Rows(i).Item(k)
                        End If
                        ' Columns 4 to 9 are rewritten as two-decimal text, so 1234.5 becomes
                        ' "1234.50"; quantity in column 3 stays as copied.
                        If k = 4 Or k = 5 Or k = 6 Or k = 7 Or k = 8 Or k = 9 Then
                            dtMain.Rows(i + 3).Item(k) = Format(Val(dtMain.Rows(i + 3).Item(k).ToString), "########0.00")
                        End If
                    Next
                Next
                ' Row 1 carries the HSN count in column 0 and the column totals in 4 to 9, in the
                ' same two-decimal form as the detail rows, summed from the unformatted query
                ' values.
                dtMain.Rows(1).Item(0) = igl
                dtMain.Rows(1).Item(4) = Format(iGrossAmount, "#########0.00")
                dtMain.Rows(1).Item(5) = Format(iReceiverGST, "#########0.00")
                dtMain.Rows(1).Item(6) = Format(iNotUse, "#########0.00")
                dtMain.Rows(1).Item(7) = Format(iNotUseMaster, "#########0.00")
                dtMain.Rows(1).Item(8) = Format(iNotUseDetail, "#########0.00")
                dtMain.Rows(1).Item(9) = Format(iDNCN, "#########0.00")
            End If
        End If
    End Sub


End Module
