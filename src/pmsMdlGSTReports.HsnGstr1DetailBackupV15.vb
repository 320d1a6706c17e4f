' Builds an HSN-wise summary of outward supplies for a period: quantity, taxable value and tax
' amounts for each HSN code, net of credit notes when asked. Option flags decide which product
' categories count, and a party dialog decides whether sales, transfers out or both are read. The
' tax ledgers used in the period are read first. Each ledger becomes a summed column expression,
' and these expressions are spliced into one large Access SQL query per document type. The
' combined result is stored in the gsthsn DataSet as "HSN DETAIL". When pflag is set, it is also
' copied, with any "HSN SUMMARY" table, into the caller's dtMain grid.
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' The category flags are read in a fixed order, listed below. The method writes into dtMain
    ''' only when pflag is True, and it can end early from the dialog, from an empty ledger list or
    ''' from any failing step.
    ''' </summary>
    Private Sub MR_GSTHSNREPORT_Backup30102019_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)
        ' A failing step, such as a failed query, ends the method with its message.
        On Error GoTo DataFailed
        Dim dtpercnt As New DataTable
        Dim dtprodtype As New DataTable
        Dim dtStatewise As New DataTable
        Dim dtregisteredparties As New DataTable
        Dim dtacnt As New DataTable
        Dim drn As DataRow
        Dim dtGSTSummarry As New DataTable
        Dim dtsale As New DataTable
        Dim dtgstsale As New DataTable
        Dim dtB2CL As New DataTable
        Dim dtsale2 As New DataTable
        Dim dtsaleonam As New DataTable
        Dim ugross As Double
        Dim ii As Integer
        Dim str, taxingno, joinstr As String
        Dim sgststr1, cstr1, gsttaxable, taxingid, taxouttaxid As String
        Dim invtaxable1, invtax1, invtaxable2, invtaxable3, invtaxable4 As String
        Dim sgststr, cgststr, igststr, cessstr, taxingexp As String
        Dim dttaxplan As New DataTable
        Dim dttaxplanstructure As New DataTable
        Dim dtparty As New DataTable
        Dim dtcompany As New DataTable
        dttaxplan = pmsFillTable("Select * from taxplan", asCon)
        ' Reads the gross threshold that decides when a credit note to an unregistered party in
        ' another state counts. The value comes from the parameter2 row whose field name is
        ' GSTUNREGINVOICEVALUE, compared case-insensitively.
        str = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtacnt = pmsFillTable(str, asCon)
        ' A stored value is used only when Val of it is positive. A missing row, zero, a negative
        ' number or non-numeric text all fall back to 250000. For example, a stored "500000" gives
        ' ugross 500000, while "abc" gives Val 0 and so 250000.
        If dtacnt.Rows.Count > 0 Then
            If Val(dtacnt.Rows(0).Item("ugross")) > 0 Then
                ugross = dtacnt.Rows(0).Item("ugross")
                dtacnt.Dispose()
            Else
                ugross = 250000
            End If
        Else
            ugross = 250000
        End If
        dttaxplanstructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = pmsFillTable("select * from Party", asCon)
        ' Only the first Company row is read later. Its STATECODE decides which credit-note
        ' parties count as out of state, so the table must hold at least one row when that query
        ' is built.
        dtcompany = pmsFillTable("select * from Company", asCon)
        Dim i, k As Integer
        Dim invAllsalecon As String = ""
        ' Every query below uses the period P_Dt1 to P_Dt2. The FromDate and ToDate values passed
        ' in are replaced here.
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim alltaxes As New DataTable
        Dim dsgst As New DataTable
        Dim dsgsttypes As New DataTable
        Dim dsgsttypes1 As New DataTable
        k = 0
        i = 0
        Dim gaAfterServ As String = ""
        Dim gaAfterImp As String = ""
        Dim gaAfterNilrat As String = ""
        Dim gaAfterExemp As String = ""
        Dim gaAfterNongst As String = ""
        Dim gaAfterNongst1 As String = ""
        Dim lcaftercr As String = ""
        Dim lcaftercridas As String = ""
        ' The flags are tested in the order ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn,
        ' NonGstAll, NonGstHsn, NonOpt, and each one overwrites gaAfterExemp. The last true flag
        ' therefore decides the extra categories. For example, ExNilAll plus ExAll adds only
        ' category 3, and any later *Hsn flag or NonOpt that is set removes the extra categories
        ' again. With no flag set, only categories 0 and 1 and a null category pass.
        If ExNilAll = True Then
            ' Each value starts with " or ", so it extends the "(product.gstProdCategory=1 or
            ' product.gstProdCategory=0 ..." test. That test is shared by the HSN list and by the
            ' sale, transfer-out and credit queries.
            gaAfterExemp = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
        End If
        If ExNilHsn = True Then
            gaAfterExemp = ""
            lcaftercr = ""
            gaAfterNilrat = ""
            gaAfterNongst1 = ""
            lcaftercridas = ""
            gaAfterServ = ""
            gaAfterImp = ""
            gaAfterNongst = ""
        End If
        If ExAll = True Then
            gaAfterExemp = " or product.gstProdCategory=3 "
        End If
        If ExHsn = True Then
            gaAfterExemp = ""
            lcaftercr = ""
            gaAfterNilrat = ""
            gaAfterNongst1 = ""
            lcaftercridas = ""
            gaAfterServ = ""
            gaAfterImp = ""
            gaAfterNongst = ""
        End If
        If NilAll = True Then
            gaAfterExemp = " or product.gstProdCategory=2 "
        End If
        If NilHsn = True Then
            gaAfterExemp = ""
            lcaftercr = ""
            gaAfterNilrat = ""
            gaAfterNongst1 = ""
            lcaftercridas = ""
            gaAfterServ = ""
            gaAfterImp = ""
            gaAfterNongst = ""
        End If
        If NonGstAll = True Then
            gaAfterExemp = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            gaAfterExemp = ""
            lcaftercr = ""
            gaAfterNilrat = ""
            gaAfterNongst1 = ""
            lcaftercridas = ""
            gaAfterServ = ""
            gaAfterImp = ""
            gaAfterNongst = ""
        End If
        If NonOpt = True Then
            gaAfterExemp = ""
            lcaftercr = ""
            gaAfterNilrat = ""
            gaAfterNongst1 = ""
            lcaftercridas = ""
            gaAfterServ = ""
            gaAfterImp = ""
            gaAfterNongst = ""
        End If
        Dim Pselstr As Integer
        ' With useCusParty False, or when the dialog ticks neither row, only sales are read.
        Pselstr = 1
        If useCusParty = True Then
            Dim partycodeArr As String
            partycodeArr = "|SL|SALE,TRANSFEROUT"
            ' The dialog's first grid row selects sale documents and its second row selects
            ' transfer-out documents, as the Pselstr branches below show. The state of the form is
            ' read after the call returns.
            JK_LoadCusparty(partycodeArr, 1, "Select All", "1000", "1", 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' When JK_Close is set, the method leaves before any query runs and before gsthsn or
            ' dtMain change.
            If JK_FrmCusparty.JK_Close = True Then
                Exit Sub
            End If
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                Pselstr = 3
            ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                Pselstr = 1
            ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                Pselstr = 2
            End If
            ' Close is called only after both check cells are read, because Pselstr depends on
            ' their values.
            JK_FrmCusparty.Close()
        Else
            Pselstr = 1
        End If
        Dim strAcc As String = ""
        Dim Accns1 As String = ""
        Dim dtptcode As New DataTable
        Dim strtaxplan As String
        ' Pselstr decides which documents supply the tax ledgers, the product list and the totals
        ' below: sales, transfers out or both, with credit notes added as lcr and lcrall set.
        If Pselstr = 1 Then
            ' Lists the distinct tax ledger accounts named by the taxplan rows whose taxname
            ' matches a detail line's tax name inside the period. The \/ in the format string
            ' keeps the slash literal whatever the culture, so Access reads the #MM/dd/yyyy# date
            ' literals as month, day, year.
            strAcc = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                Accns1 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                ' UNION removes duplicates, so an account used by both sales and credit notes is
                ' listed once.
                strAcc = strAcc & " UNION " & Accns1
            End If
        ElseIf Pselstr = 2 Then
            strAcc = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                Accns1 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strAcc = strAcc & " UNION " & Accns1
            End If
        ElseIf Pselstr = 3 Then
            strtaxplan = "select distinct taxplan.account as acc_cd from (sale inner join saledetail on sale.invno=saledetail.invno) inner join taxplan on saledetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            str = "select distinct taxplan.account as acc_cd from (transferout inner join transferoutdetail on transferout.invno=transferoutdetail.invno) inner join taxplan on transferoutdetail.taxper=taxplan.taxname where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ' With both document types ticked, ledgers from sales and transfers out are merged
            ' into one distinct list.
            strAcc = strtaxplan & " UNION " & str
            If lcr = True Or lcrall = True Then
                Accns1 = "select distinct taxplan.account as acc_cd from (credit inner join creditdetail on credit.creditno=creditdetail.creditno) inner join taxplan on creditdetail.taxtype=taxplan.taxname where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                strAcc = strAcc & " UNION " & Accns1
            End If
        End If
        Dim aPartyArr As String = ""
        dtptcode = New DataTable
        ' The fill opens its own connection from asCon's connection string. The Using block closes
        ' that connection and the adapter whatever the outcome, and asCon is not used for this
        ' read.
        Using cn As New OleDb.OleDbConnection(asCon.ConnectionString.ToString), dhadp As New OleDb.OleDbDataAdapter(strAcc, cn)
            dhadp.Fill(dtptcode)
        End Using
        aPartyArr = "0"
        ' The accounts are joined with bare commas, for example accounts 105 and 106 give
        ' "105,106". This string is placed unquoted into the later "party.pcode in (...)" test.
        joinstr = String.Join(",", dtptcode.Rows.Cast(Of Object)().Select(Function(row) row.item("acc_cd")).ToArray())
        aPartyArr = joinstr.ToString
        joinstr = ""
        dtptcode.Dispose()
        ' An empty join means that no detail line in the period matched a tax plan. In that case
        ' nothing is built and gsthsn is left unchanged.
        If aPartyArr = "" Then
            MsgBox("No Transaction Exist")
            Exit Sub
        End If
        Dim j As Long
        Dim dtgstno As New DataTable
        Dim dtgstno1 As New DataTable
        Dim dtgstno2 As New DataTable
        Dim dtcalcon As New DataTable
        Dim dtinvnocon As New DataTable
        Dim dtpno2 As New DataTable
        Dim dtpno1 As New DataTable
        Dim queryst1, querystcon2, strsale, stredit As String
        queryst1 = ""
        querystcon2 = ""
        stredit = ""
        strsale = ""
        ' These are the default column aliases for the four tax kinds. They are replaced by
        ' taxplanstructure names when that table has rows of the matching gsttype.
        sgststr1 = "[CGST]"
        cstr1 = "[SGST]"
        gsttaxable = "[IGST]"
        invtaxable4 = "[CESS]"


        queryst1 = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno  where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
        ' This selects the product codes on the chosen documents in the period, and on credit
        ' notes when lcr or lcrall is set. The codes feed the product-category test below.
        If Pselstr = 1 Then

            queryst1 = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                querystcon2 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                queryst1 = queryst1 & " UNION " & querystcon2
            End If
        ElseIf Pselstr = 2 Then
            queryst1 = "select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                querystcon2 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                queryst1 = queryst1 & " UNION " & querystcon2
            End If
        ElseIf Pselstr = 3 Then
            queryst1 = "select pno1 from sale left join saledetail on sale.invno=saledetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# Union select pno1 from transferout left join transferoutdetail on transferout.invno=transferoutdetail.invno where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            If lcr = True Or lcrall = True Then
                querystcon2 = "select pno1 from credit left join creditdetail on credit.creditno=creditdetail.creditno where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
                queryst1 = queryst1 & " UNION " & querystcon2
            End If
        End If
        Dim pPartyArr As String = ""
        Dim strqry As String = ""
        ' This takes distinct product codes across the union. The len(pno1)>0 test drops null and
        ' empty codes, which come from documents whose left join finds no detail line.
        strqry = "Select distinct pno1 from (" & queryst1 & ")" & " where len(pno1)>0"
        dtgstno = New DataTable
        Using cn As New OleDb.OleDbConnection(asCon.ConnectionString.ToString), dhadp As New OleDb.OleDbDataAdapter(strqry, cn)
            dhadp.Fill(dtgstno)
        End Using
        pPartyArr = "0"
        ' The product codes are joined unquoted, as the ledger list was, and go into "product.pno1
        ' in (...)".
        joinstr = String.Join(",", dtgstno.Rows.Cast(Of Object)().Select(Function(row) row.item("pno1")).ToArray())
        pPartyArr = joinstr.ToString
        joinstr = ""
        dtgstno.Dispose()
        '**************Selection of Product Type According to pno1****************************************************************
        str = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','BLANK',product.ProdPack ) as ProdPack " & " FROM product where product.pno1 in (" & pPartyArr & ") " & "and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gaAfterExemp & " " & lcaftercr & " " & gaAfterNilrat & "  or product.gstProdCategory is null ) " & "order by ProdPack  ) order by prodpack "
        dtgstno = New DataTable
        Using cn As New OleDb.OleDbConnection(asCon.ConnectionString.ToString), dhadp As New OleDb.OleDbDataAdapter(str, cn)
            dhadp.Fill(dtgstno)
        End Using
        pPartyArr = "0"
        ' The codes are quoted for a text IN list. For example, packs 3004 and BLANK become
        ' "'3004','BLANK'". pPartyArr now holds HSN codes, not product codes.
        joinstr = String.Join("','", dtgstno.Rows.Cast(Of Object)().Select(Function(row) row.item("ProdPack")).ToArray())
        pPartyArr = "'" & joinstr.ToString & "'"
        joinstr = ""
        dtgstno.Dispose()
        Dim gt As Long = 0
        Dim gt1 As Long = 0
        Dim tamt As String
        ' Reads each tax ledger (party rows with accounttype 20 from the account list) with its
        ' tax plan percent and the gsttype of its structure. Both joins are left joins, so a
        ' ledger with no plan or no structure still appears, with null fields. A ledger can appear
        ' on several rows, one per distinct percent and structure.
        str = "select pname,pcode,percent,gsttype from" & _
             "(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from " & _
             "( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 and party.pcode in (" & aPartyArr & ")) order by pcode,percent"
        dtacnt = pmsFillTable(str, asCon)

        If dtacnt.Rows.Count > 0 Then
            ' gt counts rows of gsttype 2 with a positive percent, and gt1 counts rows of gsttype
            ' 0 with a positive percent. Both counts are taken over all rows before the loop. They
            ' decide whether gsttype 0 ledgers supply the taxable base.
            gt = dtacnt.Select("gsttype=2 and percent>0").Length
            gt1 = dtacnt.Select("gsttype=0 and percent>0").Length
            For i = 0 To dtacnt.Rows.Count - 1
                If MR_SameLedgerAsRowBefore(dtacnt, i) Then Continue For
                ' Column names are built from the ledger name with "." turned into "@" and spaces
                ' removed. For example, pcode "105" with name "Output Tax 2.5" gives tamt
                ' "OutputTax2@5". The tax column is then [105_OutputTax2@5] and the base column is
                ' [105_ON_AMT_OutputTax2@5], and both names must exist as columns in the tables
                ' joined by the inner queries.
                tamt = dtacnt.Rows(i).Item("pname").ToString
                tamt = tamt.Replace(".", "@").Replace(" ", "")
                ' Val reads the leading number of pcode, so "105" gives 105 and a code with no
                ' leading digits gives 0, which changes the column name.
                j = Val(dtacnt.Rows(i).Item("pcode").ToString)
                ' A ledger with a null gsttype adds to none of the four tax sums, but it still
                ' adds its base column to taxingid further down.
                If Not IsDBNull(dtacnt.Rows(i).Item("gsttype")) Then
                    If dtacnt.Rows(i).Item("gsttype") = 0 Then
                        ' Each ledger of a kind adds one summed column. The iif turns a null SUM
                        ' into 0, so a ledger with no amounts on a line does not make the whole
                        ' total null. For example, two gsttype 0 ledgers give "iif(SUM([a]) is
                        ' null,0,SUM([a]))+iif(SUM([b]) is null,0,SUM([b]))".
                        If sgststr = "" Then
                            sgststr = "iif(SUM([" & j & "_" & tamt & "]) is null,0,SUM([" & j & "_" & tamt & "]))"
                        Else
                            sgststr = sgststr & "+iif(SUM([" & j & "_" & tamt & "]) is null,0,SUM([" & j & "_" & tamt & "]))"
                        End If
                    End If
                    If dtacnt.Rows(i).Item("gsttype") = 2 Then
                        If cgststr = "" Then
                            cgststr = "iif(SUM([" & j & "_" & tamt & "]) is null,0,SUM([" & j & "_" & tamt & "]))"
                        Else
                            cgststr = cgststr & "+iif(SUM([" & j & "_" & tamt & "]) is null,0,SUM([" & j & "_" & tamt & "]))"
                        End If
                    End If
                    If dtacnt.Rows(i).Item("gsttype") = 1 Then
                        If igststr = "" Then
                            igststr = "iif(SUM([" & j & "_" & tamt & "]) is null,0,SUM([" & j & "_" & tamt & "]))"
                        Else
                            igststr = igststr & "+iif(SUM([" & j & "_" & tamt & "]) is null,0,SUM([" & j & "_" & tamt & "]))"
                        End If
                    End If
                    If dtacnt.Rows(i).Item("gsttype") = 4 Then
                        If cessstr = "" Then
                            cessstr = "iif(SUM([" & j & "_" & tamt & "]) is null,0,SUM([" & j & "_" & tamt & "]))"
                        Else
                            cessstr = cessstr & "+iif(SUM([" & j & "_" & tamt & "]) is null,0,SUM([" & j & "_" & tamt & "]))"
                        End If
                    End If
                End If

                ' [ON AMT(T)] is the alias under which the inner query returns each line's taxable
                ' base. The outer queries sum it through taxouttaxid.
                taxingno = "[ON AMT(T)]"
                ' taxingid stays empty until some ledger qualifies for the base. If the first
                ' ledger is a positive-rate gsttype 0 ledger while gt > 0, it adds nothing, and
                ' the next qualifying ledger starts the expression without a leading "+".
                If taxingid = "" Then
                    taxingexp = "iif(SUM([" & j & "_" & tamt & "])is null,0,SUM([" & j & "_" & tamt & "]))"
                    If Not IsDBNull(dtacnt.Rows(i).Item("gsttype")) Then
                        ' Central or integrated ledger, or a state ledger when there is no
                        ' positive-rate central ledger and at least one positive-rate state
                        ' ledger. Only ledgers passing this add their taxable
                        ' column, so a base that appears under both a central and a state ledger
                        ' is counted once.
                        If dtacnt.Rows(i).Item("gsttype") = 2 Or dtacnt.Rows(i).Item("gsttype") = 1 Or (dtacnt.Rows(i).Item("gsttype") = 0 And gt = 0 And gt1 >= 1) Then
                            taxingid = "iif(SUM([" & j & "_ON_AMT_" & tamt & "]) is null,0,SUM([" & j & "_ON_AMT_" & tamt & "]))"
                        Else
                            ' A zero-percent gsttype 0 ledger still adds its base. For example,
                            ' with gt 1, a gsttype 0 ledger at 0 percent counts its base while one
                            ' at 9 percent does not.
                            If Val(dtacnt.Rows(i).Item("gsttype").ToString) = 0 And Val(dtacnt.Rows(i).Item("percent").ToString) = 0 Then
                                taxingid = "iif(SUM([" & j & "_ON_AMT_" & tamt & "]) is null,0,SUM([" & j & "_ON_AMT_" & tamt & "]))"
                            End If
                        End If
                    Else
                        ' A ledger whose structure has no gsttype always adds its base column.
                        taxingid = "iif(SUM([" & j & "_ON_AMT_" & tamt & "]) is null,0,SUM([" & j & "_ON_AMT_" & tamt & "]))"
                    End If
                Else
                    taxingexp = taxingexp & "+iif(SUM([" & j & "_" & tamt & "])is null,0,SUM([" & j & "_" & tamt & "]))"
                    If Not IsDBNull(dtacnt.Rows(i).Item("gsttype")) Then
                        If dtacnt.Rows(i).Item("gsttype") = 2 Or dtacnt.Rows(i).Item("gsttype") = 1 Or (dtacnt.Rows(i).Item("gsttype") = 0 And gt = 0 And gt1 >= 1) Then
                            taxingid = taxingid & "+iif(SUM([" & j & "_ON_AMT_" & tamt & "]) is null,0,SUM([" & j & "_ON_AMT_" & tamt & "]))"
                        Else
                            If Val(dtacnt.Rows(i).Item("gsttype").ToString) = 0 And Val(dtacnt.Rows(i).Item("percent").ToString) = 0 Then
                                taxingid = taxingid & "+iif(SUM([" & j & "_ON_AMT_" & tamt & "]) is null,0,SUM([" & j & "_ON_AMT_" & tamt & "]))"
                            End If
                        End If
                    Else
                        taxingid = taxingid & "+iif(SUM([" & j & "_ON_AMT_" & tamt & "]) is null,0,SUM([" & j & "_ON_AMT_" & tamt & "]))"
                    End If
                End If
            Next
            ' Each tax kind takes its output column name from taxplanstructure. When several
            ' structure names share a gsttype, the last row read for that type wins, and the name
            ' is wrapped in brackets so spaces are allowed.
            str = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            dtacnt = pmsFillTable(str, asCon)
            If dtacnt.Rows.Count > 0 Then
                For i = 0 To dtacnt.Rows.Count - 1
                    If Not IsDBNull(dtacnt.Rows(i).Item("gsttype")) Then
                        If dtacnt.Rows(i).Item("gsttype") = 0 Then
                            cstr1 = "[" & dtacnt.Rows(i).Item("StructureName").ToString & "]"
                        End If
                        If dtacnt.Rows(i).Item("gsttype") = 2 Then
                            sgststr1 = "[" & dtacnt.Rows(i).Item("StructureName").ToString & "]"
                        End If
                        If dtacnt.Rows(i).Item("gsttype") = 1 Then
                            gsttaxable = "[" & dtacnt.Rows(i).Item("StructureName").ToString & "]"
                        End If
                        If dtacnt.Rows(i).Item("gsttype") = 4 Then
                            invtaxable4 = "[" & dtacnt.Rows(i).Item("StructureName").ToString & "]"
                        End If
                    End If
                Next
            End If
            'query for data fetching for GST PRODUCT FINAL
            If cgststr = "" Then
                cgststr = "'0.00' AS " & sgststr1
                invtaxable2 = "'0.00'"
            Else
                ' Naming follows the gsttype, not the variable names. gsttype 2 sums land in
                ' Central Tax Amount, gsttype 0 in State/UT Tax Amount, gsttype 1 in Integrated
                ' Tax Amount and gsttype 4 in Cess Amount.
                cgststr = "(" & cgststr & ") AS " & sgststr1
                invtaxable2 = "SUM(" & sgststr1 & ")"
            End If
            If sgststr = "" Then
                sgststr = "'0.00' AS " & cstr1
                invtaxable1 = "'0.00'"
            Else
                sgststr = "(" & sgststr & ") AS " & cstr1
                invtaxable1 = "SUM(" & cstr1 & ")"
            End If
            If igststr = "" Then
                igststr = "'0.00' AS " & gsttaxable
                invtax1 = "'0.00'"
            Else
                igststr = "(" & igststr & ") AS " & gsttaxable
                invtax1 = "SUM(" & gsttaxable & ")"
            End If
            If cessstr = "" Then
                cessstr = "'0.00' AS " & invtaxable4
                invtaxable3 = "'0.00'"
            Else
                cessstr = "(" & cessstr & ") AS " & invtaxable4
                invtaxable3 = "SUM(" & invtaxable4 & ")"
            End If
            ' taxingid is wrapped in parentheses so that its "+" chain is aliased as one column.
            ' The outer queries then re-sum that alias for each HSN code.
            taxingid = "(" & taxingid & ") AS " & taxingno
            taxouttaxid = "SUM(" & taxingno & ")"
        End If
        ' The inner part of each query (mrsql3) groups the joined document, party, state, detail,
        ' product and unit rows per document line and sums every ledger column over that group.
        ' Tax account rows match detail rows on invno, product, batch and position, with a null
        ' position read as 0. Only lines with quantity above 0 and an allowed product category are
        ' kept.
        str = ""
        ' This is the sale-only query used when only sales are chosen and no credit flag is set.
        ' Total Value is the taxable base plus the integrated, central, state and cess sums,
        ' rounded through Format to two decimals and turned back into a number by Val. Total
        ' Quantity stays formatted text. Description is filled only for the BLANK code, with the
        ' first product name found.
        str = "Select HSNCODE,IIF(HSNCODE='BLANK',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC], Format(sum(quantity),'########0.00') as [Total Quantity],val(Format(" & taxouttaxid & " + " & invtax1 & " + " & invtaxable2 & " + " & invtaxable1 & " + " & invtaxable3 & ",'########0.00')) AS [Total Value] , val(Format(" & taxouttaxid & ",'########0.00')) as [Taxable Value], val(Format(" & invtax1 & ",'########0.00')) as [Integrated Tax Amount], val(Format(" & invtaxable2 & ",'########0.00')) as [Central Tax Amount], val(Format(" & invtaxable1 & ",'########0.00')) as [State/UT Tax Amount], val(Format(" & invtaxable3 & ",'########0.00')) as [Cess Amount] " & _
            " from(  Select 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet, " & _
            taxingid & "," & cgststr & "," & sgststr & "," & igststr & "," & cessstr & _
            " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
            "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gaAfterExemp & " " & lcaftercr & " " & gaAfterNilrat & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) As mrsql3 " & _
            "left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE IN(" & pPartyArr & ") group by HSNCODE"
        ' This is the same sale query with unrounded sums and columns suffixed "2", so that it can
        ' be combined with transfers and credit notes before the final rounding.
        invAllsalecon = ""
        invAllsalecon = "Select HSNCODE,IIF(HSNCODE='BLANK',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC], sum(quantity) as [Total Quantity2],(" & taxouttaxid & " + " & invtax1 & " + " & invtaxable2 & " + " & invtaxable1 & " + " & invtaxable3 & ") AS [Total Value2] , " & taxouttaxid & " as [Taxable Value2], " & invtax1 & " as [Integrated Tax Amount2], " & invtaxable2 & " as [Central Tax Amount2], " & invtaxable1 & " as [State/UT Tax Amount2], " & invtaxable3 & " as [Cess Amount2] " & _
            " from(  Select 'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE,  SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype as StateType, saledetail.quantity ,   saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet, " & _
            taxingid & "," & cgststr & "," & sgststr & "," & igststr & "," & cessstr & _
            " from ((((( sale left join Sale_TaxAc On sale.invno=Sale_TaxAc.invno )left join party On sale.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN SALEDETAIL On (SALE_TAXaC.INVNO=SALEDETAIL.INVNO And SALE_TAXaC.PNO1=SALEDETAIL.PNO1 And SALE_TAXaC.BATCHNO=SALEDETAIL.BATCHNO And iif(sale_taxac.prodpos Is null,0,sale_taxac.prodpos)=iif(saledetail.productpos Is null,0,saledetail.productpos)))   left join product On Saledetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
            "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gaAfterExemp & " " & lcaftercr & " " & gaAfterNilrat & "  or product.gstProdCategory is null ) AND saledetail.quantity > 0  group by SALE.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,SALEDETAIL.TAXPER ,sale_taxac.prodpos,saledetail.productpos, product.producttype,product.gstProdCategory, saledetail.batchno,  sale.invtype, saledetail.quantity ,  saledetail.freequantity , saledetail.repqty, saledetail.tax , saledetail.discountrs, saledetail.DisForNet ) As mrsql3 " & _
            "left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE IN(" & pPartyArr & ") group by HSNCODE"
        ' The same query for transfers out, read from their own detail and tax account tables.
        ' With only transfer out ticked (Pselstr 2) it takes the sales' place; with both ticked
        ' (Pselstr 3) it joins them.
        Dim toutAllcon As String = "Select HSNCODE,IIF(HSNCODE='BLANK',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC], sum(quantity) as [Total Quantity2],(" & taxouttaxid & " + " & invtax1 & " + " & invtaxable2 & " + " & invtaxable1 & " + " & invtaxable3 & ") AS [Total Value2] , " & taxouttaxid & " as [Taxable Value2], " & invtax1 & " as [Integrated Tax Amount2], " & invtaxable2 & " as [Central Tax Amount2], " & invtaxable1 & " as [State/UT Tax Amount2], " & invtaxable3 & " as [Cess Amount2] " & _
            " from(  Select 'T' as doctype,transferout.invno,transferout.seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, transferout.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE,  transferoutdetail.TAXPER ,Tout_TaxAc.prodpos,transferoutdetail.productpos, product.producttype,product.gstProdCategory, transferoutdetail.batchno,  transferout.invtype as StateType, transferoutdetail.quantity ,   transferoutdetail.freequantity , transferoutdetail.repqty, transferoutdetail.tax , transferoutdetail.discountrs, transferoutdetail.DisForNet, " & _
            taxingid & "," & cgststr & "," & sgststr & "," & igststr & "," & cessstr & _
            " from ((((( transferout left join Tout_TaxAc On transferout.invno=Tout_TaxAc.invno )left join party On transferout.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN transferoutdetail On (Tout_TaxAc.INVNO=transferoutdetail.INVNO And Tout_TaxAc.PNO1=transferoutdetail.PNO1 And Tout_TaxAc.BATCHNO=transferoutdetail.BATCHNO And iif(Tout_TaxAc.prodpos Is null,0,Tout_TaxAc.prodpos)=iif(transferoutdetail.productpos Is null,0,transferoutdetail.productpos)))   left join product On transferoutdetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
            "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gaAfterExemp & " " & lcaftercr & " " & gaAfterNilrat & "  or product.gstProdCategory is null ) AND transferoutdetail.quantity > 0  group by transferout.invno,transferout.seriesname,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, transferout.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,transferoutdetail.TAXPER ,Tout_TaxAc.prodpos,transferoutdetail.productpos, product.producttype,product.gstProdCategory, transferoutdetail.batchno,  transferout.invtype, transferoutdetail.quantity ,  transferoutdetail.freequantity , transferoutdetail.repqty, transferoutdetail.tax , transferoutdetail.discountrs, transferoutdetail.DisForNet ) As mrsql3 " & _
            "left join (Select taxname, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE IN(" & pPartyArr & ") group by HSNCODE"
        ' With Pselstr 3, the same HSN code can come back once from sales and once from transfers
        ' out. The outer grouping below adds the two rows together.
        If Pselstr = 2 Then
            invAllsalecon = toutAllcon
        ElseIf Pselstr = 3 Then
            invAllsalecon = invAllsalecon & " union all " & toutAllcon
        End If
        ' Credit notes are negated, so adding them to sales lowers each HSN's quantity and values.
        ' The category test sits in the product join, and a credit line whose product fails it
        ' is dropped by the product.pno1 test in the where clause. An unregistered party
        ' from a state other than the first Company row's counts only when the linked sale's gross
        ' exceeds ugross. With 250000, a 300000 sale counts and a 200000 one does not. Otherwise
        ' only parties with a bstno count. The linked sale matches retinvno as is, or less a "SALE-"
        ' or "TOUT-" prefix, e.g. 'SALE-123' matches invno '123'.
        stredit = "Select HSNCODE,IIF(HSNCODE='BLANK',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC], sum(quantity)*(-1) as [Total Quantity2],(" & taxouttaxid & " + " & invtax1 & " + " & invtaxable2 & " + " & invtaxable1 & " + " & invtaxable3 & ")*(-1) AS [Total Value2] , " & taxouttaxid & "*(-1) as [Taxable Value2], " & invtax1 & "*(-1) as [Integrated Tax Amount2], " & invtaxable2 & "*(-1) as [Central Tax Amount2], " & invtaxable1 & "*(-1) as [State/UT Tax Amount2], " & invtaxable3 & "*(-1) as [Cess Amount2] " & _
            " from(  Select 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " & _
            taxingid & "," & cgststr & "," & sgststr & "," & igststr & "," & cessstr & _
            " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On (Creditdetail.pno1=product.pno1 and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gaAfterExemp & " " & lcaftercr & " " & gaAfterNilrat & _
            "  or product.gstProdCategory is null ))) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
            "# and iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcompany.Rows(0).Item("STATECODE") & "',sale.gross >" & ugross & ",party.bstno <> '') AND Creditdetail.quantity>0 AND product.pno1 is not null " & _
            " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
            " from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE IN(" & pPartyArr & ") group by HSNCODE"
        ' strsale is the credit query without the party and gross test that stredit applies, so it
        ' takes every credit line in the period whose product passes the category test.
        strsale = "Select HSNCODE,IIF(HSNCODE='BLANK',FIRST(ProductName),'') AS [Description],FIRST(unitname) as [UQC], sum(quantity)*(-1) as [Total Quantity2],(" & taxouttaxid & " + " & invtax1 & " + " & invtaxable2 & " + " & invtaxable1 & " + " & invtaxable3 & ")*(-1) AS [Total Value2] , " & taxouttaxid & "*(-1) as [Taxable Value2], " & invtax1 & "*(-1) as [Integrated Tax Amount2], " & invtaxable2 & "*(-1) as [Central Tax Amount2], " & invtaxable1 & "*(-1) as [State/UT Tax Amount2], " & invtaxable3 & "*(-1) as [Cess Amount2] " & _
            " from(  Select 'S' as doctype, Credit.creditno as invno,'' as seriesname,credit.csno ,Credit.creditdate as invdate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " & _
            taxingid & "," & cgststr & "," & sgststr & "," & igststr & "," & cessstr & _
            " from (((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On (Creditdetail.pno1=product.pno1 and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gaAfterExemp & " " & lcaftercr & " " & gaAfterNilrat & _
            "  or product.gstProdCategory is null ))) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & _
            "# AND Creditdetail.quantity>0 AND product.pno1 is not null  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount ) As mrsql3 left join (Select taxname, sum(txpercnt) As taxwprcnt " & _
            " from (  Select distinct  taxplan.*,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname where HSNCODE IN(" & pPartyArr & ") group by HSNCODE"
        ' lcrall takes every credit note in the period, while lcr takes only the filtered ones. If
        ' both are set, lcrall wins. If neither is set, the sale-only query built above is kept
        ' when only sales are chosen, and otherwise invAllsalecon is summed alone.
        ' UNION ALL keeps a credit row equal to a sale row, which plain UNION would drop. Sums are
        ' rounded to two decimals only after sales and credits are combined.
        If lcrall = True Then
            ' The outer select sums the "2" columns for each group. Rows merge only when HSNCODE,
            ' Description and UQC all match, and the result is ordered by HSN code.
            str = "Select HSNCODE,[Description],[UQC], Format(sum([Total Quantity2]),'########0.00') as [Total Quantity],val(Format(sum([Total Value2]),'########0.00')) AS [Total Value] , val(Format(sum([Taxable Value2]),'########0.00')) as [Taxable Value], val(Format(sum([Integrated Tax Amount2]),'########0.00')) as [Integrated Tax Amount], val(Format(sum([Central Tax Amount2]),'########0.00')) as [Central Tax Amount], val(Format(sum([State/UT Tax Amount2]),'########0.00')) as [State/UT Tax Amount], val(Format(sum([Cess Amount2]),'########0.00')) as [Cess Amount]  from( " & invAllsalecon & " union all " & strsale & ") group by HSNCODE,[Description],[UQC] order by HSNCODE"
        ElseIf lcr = True Then
            str = "Select HSNCODE,[Description],[UQC], Format(sum([Total Quantity2]),'########0.00') as [Total Quantity],val(Format(sum([Total Value2]),'########0.00')) AS [Total Value] , val(Format(sum([Taxable Value2]),'########0.00')) as [Taxable Value], val(Format(sum([Integrated Tax Amount2]),'########0.00')) as [Integrated Tax Amount], val(Format(sum([Central Tax Amount2]),'########0.00')) as [Central Tax Amount], val(Format(sum([State/UT Tax Amount2]),'########0.00')) as [State/UT Tax Amount], val(Format(sum([Cess Amount2]),'########0.00')) as [Cess Amount]  from( " & invAllsalecon & " union all " & stredit & ") group by HSNCODE,[Description],[UQC] order by HSNCODE"
        ElseIf Pselstr <> 1 Then
            str = "Select HSNCODE,[Description],[UQC], Format(sum([Total Quantity2]),'########0.00') as [Total Quantity],val(Format(sum([Total Value2]),'########0.00')) AS [Total Value] , val(Format(sum([Taxable Value2]),'########0.00')) as [Taxable Value], val(Format(sum([Integrated Tax Amount2]),'########0.00')) as [Integrated Tax Amount], val(Format(sum([Central Tax Amount2]),'########0.00')) as [Central Tax Amount], val(Format(sum([State/UT Tax Amount2]),'########0.00')) as [State/UT Tax Amount], val(Format(sum([Cess Amount2]),'########0.00')) as [Cess Amount]  from( " & invAllsalecon & ") group by HSNCODE,[Description],[UQC] order by HSNCODE"
        End If
        '****************Final Output of Complete GST Report*************
        dtsale.Clear()
        dtsale.Columns.Clear()
        dtsale.Dispose()
        dtsale = New DataTable
        ' pmsFillTable runs the chosen query on asCon. Any failure jumps to DataFailed before the
        ' table is named or stored.
        dtsale = pmsFillTable(str, asCon)
        dtsale.TableName = "HSN DETAIL"
        ' A table of this name from an earlier run is replaced, since DataSet table names are
        ' unique.
        If gsthsn.Tables.Contains("HSN DETAIL") Then gsthsn.Tables.Remove("HSN DETAIL")
        gsthsn.Tables.Add(dtsale)
        ' pflag copies the stored results into the caller's dtMain grid. Without it, the method
        ' only updates gsthsn.
        If pflag = True Then
            If gsthsn.Tables.Contains("HSN SUMMARY") Then
                ' The first row of HSN SUMMARY is spread along dtMain row 1 with an offset of
                ' four, so summary column 0 lands in dtMain column 4. dtMain must already hold at
                ' least two rows and enough columns for this copy.
                dtsale = gsthsn.Tables("HSN SUMMARY")
                ii = 0
                For i = 0 To dtsale.Columns.Count - 1
                    dtMain.Rows(1)(i + 4) = dtsale.Rows(0)(i)
                    ii = ii + 1
                Next
            End If
            ' One empty row is appended after the summary copy, ahead of the detail rows.
            drn = dtMain.NewRow
            dtMain.Rows.Add(drn)
            dtsale.Dispose()
            dtsale = New DataTable
            If gsthsn.Tables.Contains("HSN DETAIL") Then
                ' Detail columns keep their positions in dtMain. Column 0 is HSNCODE, 1 is
                ' Description, 2 is UQC, 3 is Total Quantity, and the value columns follow.
                dtsale = gsthsn.Tables("HSN DETAIL")
                ' Detail row n goes to dtMain row n+3. Rows are added until that index exists.
                For ii = 0 To dtsale.Rows.Count - 1
                    While dtMain.Rows.Count <= ii + 3
                        drn = dtMain.NewRow
                        dtMain.Rows.Add(drn)
                    End While
                    For i = 0 To dtsale.Columns.Count - 1
                        ' The UQC column alone is passed through findstr, and that function's
                        ' result is what dtMain shows for it.
                        If i = 2 Then
                            str = findstr(dtsale.Rows(ii).Item(i).ToString)
                            dtMain.Rows(ii + 3).Item(i) = str
                        Else
                            If dtsale.Rows(ii).Item(i).ToString = "BLANK" Then
                                dtMain.Rows(ii + 3).Item(i) = ""
                            Else
                                dtMain.Rows(ii + 3).Item(i) = dtsale.Rows(ii).Item(i)
                            End If
                        End If
                    Next
                Next
            End If
        End If
        ' Exit Sub keeps the normal path from running into the error handler below.
        Exit Sub
DataFailed:
        ' The error text is shown as a warning. Steps after the failing one are skipped, so gsthsn
        ' keeps any "HSN DETAIL" table from an earlier run if the failure came before the new
        ' table was added.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
