' Builds an HSN-wise summary of inward supplies for a GSTR-9 style report. For each product pack
' code used on purchase and/or transfer-in lines in the period, it appends one row to the caller's
' table with quantity, taxable value, IGST, CGST, SGST and cess, then writes the period totals
' into that table's second row. Tax is not read from stored line totals. It is recomputed line by
' line by walking each line's tax plan components in their set order, with running variables
' carrying tax from earlier components into later ones. When notes are included, their lines go
' through the same walk, and their tax and taxable value are subtracted from the pack's sums.
' Every query is built as a string with #MM/dd/yyyy# date literals and run through pmsFillTable on
' the given connection.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' dtMain must already hold at least two rows, because row 1 receives the totals at the end. It
    ''' also needs columns 0 to 8, one of them named "Summary For HSN(12)". Pack rows are appended
    ''' after any rows it already has. exemptrate, nilrate and nongstrate widen the product category
    ''' filter. useCusParty lets the user choose purchases, transfers-in or both. lcrall nets every
    ''' note of the period, and lcr nets only notes that pass the registration and limit test. The
    ''' FromDate and ToDate arguments are overwritten from shared fields below.
    ''' </summary>
    Private Sub MR_PrepairDataTableForGSTR9_Original(dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection,
                             ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, ByVal oninvdt As Boolean _
                             , Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False _
                            , Optional ByVal lcrall As Boolean = False)
        ' Under On Error Resume Next, any failing statement is skipped and execution continues
        ' with the next line. This covers a query error, a CDbl on DBNull, or a row index past the
        ' end of a table. A failure therefore shows up as an absent or partial row or total rather
        ' than an exception. Variables keep whatever value they held before the failed statement,
        ' which can be a value left from the previous line or pack.
        On Error Resume Next
        Dim dtUnregLimit As New DataTable
        Dim dtPurSum As New DataTable
        Dim dr As DataRow
        Dim dblTaxPrev As Double, dblUnregLimit As Double, srate As Double, dblorgrate As Double, dblSchemeAmt As Double
        Dim gSelectionOption As Integer, cnt As Integer, i As Integer
        Dim str1 As String, str2 As String, strBtnCaption As String, strBtnWidth As String, strHideField As String
        Dim dtAllTaxplan As New DataTable
        Dim dtAllTaxplanStructure As New DataTable
        Dim dtAllParty As New DataTable
        Dim dtCompany As New DataTable
        dtAllTaxplan = pmsFillTable("Select * from taxplan", asCon)
        ' Reads the configured invoice value limit for unregistered parties from parameter2. The
        ' limit is used only by the lcr note filters, where a note of an unregistered party from
        ' another state counts only when the linked invoice's gross exceeds it.
        str1 = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtUnregLimit = pmsFillTable(str1, asCon)
        ' The limit falls back to 250000 when parameter2 has no matching row or when the stored
        ' value is not positive. For example, a stored "0" or a non-numeric text gives Val 0, so
        ' 250000 is used. Only a positive stored value, such as 300000, replaces the default.
        If dtUnregLimit.Rows.Count > 0 Then
            If Val(dtUnregLimit.Rows(0)("ugross")) > 0 Then
                dblUnregLimit = CDbl(dtUnregLimit.Rows(0)("ugross"))
                dtUnregLimit.Dispose()
            Else
                dblUnregLimit = 250000
            End If
        Else
            dblUnregLimit = 250000
        End If
        dtAllTaxplanStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtAllParty = pmsFillTable("select * from Party", asCon)
        ' Only row 0 of Company is read, for its STATECODE. The lcr filters compare each note
        ' party's state with this code to tell out-of-state unregistered parties apart.
        dtCompany = pmsFillTable("select * from Company", asCon)
        Dim schemeStr As Object, plusPos As Object, schemeLen As Object, schemeQty As Object, schemeFree As Object, schemeTotal As Object
        Dim blnSkipTaxOnFree As Boolean
        Dim dblGrandTotal As Double, dblTotalTaxable As Double, dblTotalTaxable2 As Double, dblTotalOther As Double
        Dim dblTaxableBase As Double, dblTaxAmt As Double, dblCalcAmt As Double, addrate As Double
        Dim asTaxSur As Double, asBeforeAfterSur As Double, asLessPerOnAmt As Double, asCalculateOn As Double, asTaxonFree As Double, asTaxonRate As Double
        Dim dblFixedDiscount As Double, sumamount As Double, sumdiscount As Double, sumfreeamount As Double
        Dim qty As Double, dblRunAmt As Double, totaltax As Double, asTaxp1 As Double, asTaxBasic As Double, asAftertaxp1 As Double
        Dim asSurTotal As Double, asSur3 As Double, AsDiscount As Double, dsprcnt As Double, Asmrp As Double, dblDisForNet As Double, dblGross As Double
        Dim sumr1 As Double, sumr2 As Double, asEditTaxAmt As Double, asEditTax As Double, dblcalamt As Double, dblTotAmount As Double, dblTotDiscount As Double
        Dim AsAmount As Double, frqty As Double, dblDisPer As Double, qtsum As Double, qygst As Double, freeqtsum As Double, replqtsum As Double, cqtsum As Double
        Dim dbcess As Double, totalgst As Double, cgst As Double, sgst As Double, igst As Double, qgross As Double, ugross As Double
        Dim iarrcounter As Integer, rowno As Integer, colidx As Integer, asTaxInQty As Integer, colno As Integer, colstart As Integer
        Dim colcur As Integer, colbase As Integer, cnt1 As Integer, cnt2 As Integer, totrow1 As Integer, totrow As Integer
        Dim strExempt As String, strNil As String, strNonGst As String, qrstr As String, qrstr1 As String
        Dim accCodes As String, strProdQuery As String, strPnoQuery As String, taxpName As String
        Dim arrTax() As Object, arrTaxTotal() As Object, arrTaxable() As Object, arrTaxableTotal() As Object, arrGross() As Object, arrGrossTotal() As Object
        ' The period always comes from JK_ModCommonForAll.P_Dt1 and P_Dt2, whatever dates the
        ' caller passed. Every query below formats these two values as #MM/dd/yyyy#. The escaped
        ' slash keeps a literal "/" as the separator whatever the culture's date separator is.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2
        Dim dblOtherAmt As Double, dblTaxable As Double, dblIgst As Double, dblCgst As Double, dblSgst As Double
        Dim totIgst As Double, totCgst As Double, totSgst As Double, totCess As Double
        Dim strProdPack As String
        Dim totalQty As Double, totalFreeQty As Double
        Dim dtPurDetail As New DataTable
        Dim dtCrDetail As New DataTable
        Dim dtperwise As New DataTable
        Dim AStaxplanstr As New DataTable
        totrow = 0
        totrow1 = 0
        cqtsum = 0
        strExempt = ""
        strNil = ""
        strNonGst = ""
        ' Each flag appends an OR term to the product category filter that every product subquery
        ' below uses. The base filter accepts categories 0, 1 and null. With all three flags set,
        ' categories 2, 3 and 4 are accepted as well. With none set, products in those three
        ' categories are left out of every sum and every row.
        If exemptrate = True Then
            strExempt = " or product.gstProdCategory=3 "
        End If
        If nilrate = True Then
            strNil = " or product.gstProdCategory=2 "
        End If
        If nongstrate = True Then
            strNonGst = " or product.gstProdCategory=4 "
        End If

        ' 1 selects purchases only, 2 transfer-in only, and 3 both. The value 1 is also kept when
        ' the form comes back with neither of its first two grid rows ticked.
        gSelectionOption = 1
        If useCusParty = True Then
            str2 = "|SL|PURCHASE,TRANSFERIN"
            strBtnCaption = "Select All"
            strBtnWidth = "1000"
            strHideField = "1"
            JK_LoadCusparty(str2, 1, strBtnCaption, strBtnWidth, strHideField, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' If the form reports JK_Close as True, the routine leaves before any query runs, so
            ' dtMain gets neither pack rows nor totals.
            If JK_FrmCusparty.JK_Close = True Then
                Exit Sub
            End If

            ' Grid rows 0 and 1 are read as the purchase and transfer-in choices. Both ticked
            ' gives 3, only row 0 gives 1, and only row 1 gives 2. The form is closed only after
            ' both rows have been read, so the reads must stay before the Close call.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And
                       JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                gSelectionOption = 3
            Else
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    gSelectionOption = 1
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        gSelectionOption = 2
                    End If
                End If
            End If
            JK_FrmCusparty.Close()
        Else
            gSelectionOption = 1
        End If
        qrstr = ""
        qrstr1 = ""
        Dim resetIdx As Integer, detIdx As Integer, taxIdx As Integer, partyIdx As Integer
        Dim dtTaxplan As New DataTable


        If gSelectionOption = 1 Then
            ' Collects the distinct tax accounts (taxplan.account) referenced by purchase lines in
            ' the period, matching each line's taxper to taxplan.taxname. BETWEEN includes both
            ' ends, so lines dated on the first and on the last day both count. With lcr or
            ' lcrall, debit-note lines are added through UNION, which also drops duplicate
            ' accounts across the parts.
            qrstr = "select distinct taxplan.account as acc_cd from (PURCHASE inner join PURCHASEdetail on PURCHASE.Sno=PURCHASEdetail.Sno) inner join taxplan on PURCHASEdetail.taxper=taxplan.taxname where Sdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# "
            If lcr = True Or lcrall = True Then
                qrstr1 = "select distinct taxplan.account as acc_cd from (DEBIT inner join DEBITdetail on DEBIT.creditno=DEBITdetail.creditno) inner join taxplan on DEBITdetail.taxtype=taxplan.taxname where creditdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# "
                qrstr = qrstr + " UNION " + qrstr1
            End If
        Else
            If gSelectionOption = 2 Then
                qrstr = "select distinct taxplan.account as acc_cd from (transferIN inner join transferINdetail on transferIN.Sno=transferINdetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where sdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# "
                If lcr = True Or lcrall = True Then
                    qrstr1 = "select distinct taxplan.account as acc_cd from (DEBIT inner join DEBITdetail on DEBIT.creditno=DEBITdetail.creditno) inner join taxplan on DEBITdetail.taxtype=taxplan.taxname where creditdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# "
                    qrstr = qrstr + " UNION " + qrstr1
                End If
            Else
                ' With both sources, the purchase and transfer-in account queries are joined by
                ' UNION, so an account used by both appears once. The debit-note part is appended
                ' the same way when notes are on.
                If gSelectionOption = 3 Then
                    str1 = "select distinct taxplan.account as acc_cd from (PURCHASE inner join PURCHASEdetail on PURCHASE.Sno=PURCHASEdetail.Sno) inner join taxplan on PURCHASEdetail.taxper=taxplan.taxname where Sdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# "
                    str2 = "select distinct taxplan.account as acc_cd from (transferIN inner join transferINdetail on transferIN.Sno=transferINdetail.sno) inner join taxplan on transferindetail.taxper=taxplan.taxname where sdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# "
                    qrstr = str1 + " UNION " + str2
                    If lcr = True Or lcrall = True Then
                        qrstr1 = "select distinct taxplan.account as acc_cd from (DEBIT inner join DEBITdetail on DEBIT.creditno=DEBITdetail.creditno) inner join taxplan on DEBITdetail.taxtype=taxplan.taxname where creditdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# "
                        qrstr = qrstr + " UNION " + qrstr1
                    End If
                End If
            End If
        End If


        dtTaxplan = pmsFillTable(qrstr, asCon)
        accCodes = ""
        Dim dtPno As DataTable
        Dim pnoList As String
        Dim dtProdPack As DataTable, dtTrnSum As DataTable, dtCrSum As DataTable, dtTemp As DataTable, dtProdName As DataTable, dtGross As DataTable
        Dim strDebitPno As String
        Dim dtDistinct As DataTable
        ' Joins the account codes into a comma list for the IN clauses below. The codes are
        ' inserted without quotes, so the clauses only work for numeric pcode values.
        For i = 0 To dtTaxplan.Rows.Count - 1
            If accCodes = "" Then
                accCodes = CStr(dtTaxplan.Rows(i).Item("acc_cd"))
            Else
                accCodes = accCodes & "," & CStr(dtTaxplan.Rows(i).Item("acc_cd"))
            End If
        Next

        ' An empty list means no line in the period carries a tax plan. The routine stops after
        ' the message, and dtMain receives neither rows nor the totals in row 1.
        If accCodes = "" Then
            MsgBox("No Transaction Exist")
            Exit Sub
        End If
        ' Counts how many of these accounts are parties of accounttype 20 and sizes the per-party
        ' arrays at three times that count. For example, 4 such accounts give arrays indexed 0 to
        ' 12. Only slots 1 up to the party count are written below.
        dtperwise = pmsFillTable("select count(*) as qq from party where accounttype=20 and pcode in (" & accCodes & ")", asCon)
        totrow1 = CInt(dtperwise.Rows(0)("qq"))
        totrow1 = totrow1 * 3
        dtperwise.Dispose()
        ' dtperwise becomes the pcode-ordered list of tax-account parties. A tax component is
        ' posted only when its account's party name equals one of these names. A component whose
        ' account is not of type 20 therefore adds neither tax nor taxable value to any row.
        dtperwise = pmsFillTable("select party.* from party where accounttype=20 and pcode in (" & accCodes & ") order by pcode", asCon)
        totalQty = 0
        totalFreeQty = 0
        totalgst = 0
        cgst = 0
        sgst = 0
        igst = 0
        qgross = 0
        ugross = 0
        ' ReDim leaves every slot as Nothing, which Val reads as 0 when the slots are first
        ' accumulated. The *Total arrays rely on this because they are never cleared per pack.
        ReDim arrTax(totrow1)
        ReDim arrTaxTotal(totrow1)
        ReDim arrTaxable(totrow1)
        ReDim arrTaxableTotal(totrow1)
        ReDim arrGross(totrow1)
        ReDim arrGrossTotal(totrow1)
        rowno = 1
        totSgst = 0
        totCess = 0
        totIgst = 0
        totCgst = 0
        ' Period-wide totals kept across all packs. dblTotalTaxable and the totIgst, totCgst,
        ' totSgst and totCess sums are what end up in row 1 of dtMain.
        dblGrandTotal = 0
        dblTotalTaxable = 0
        dblIgst = 0
        dblCgst = 0
        dblSgst = 0
        dbcess = 0
        dtPno = New DataTable
        dtProdPack = New DataTable
        dtTrnSum = New DataTable
        dtCrSum = New DataTable
        dtTemp = New DataTable
        dtProdName = New DataTable
        dtGross = New DataTable
        strDebitPno = ""
        ' This invdate form of the product query is replaced in each of the three selection
        ' branches below, which all filter on sdate. The product list therefore always follows the
        ' same date column as the quantity and tax sums.
        strPnoQuery = "select pno1 from purchasedetail where sno in (select sno from purchase where invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
        If gSelectionOption = 1 Then
            strPnoQuery = "select pno1 from purchasedetail where sno in (select sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            ' With notes on, debit-note products join the list. A pack that appears only on debit
            ' notes still gets a pass in the main loop and can get a row built from those note
            ' lines alone.
            If lcr = True Or lcrall = True Then
                strDebitPno = "select pno1 from debitdetail where creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                strPnoQuery = strPnoQuery & " UNION " & strDebitPno
            End If
        ElseIf gSelectionOption = 2 Then
            strPnoQuery = "select pno1 from transferindetail where sno in (select sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            If lcr = True Or lcrall = True Then
                strDebitPno = "select pno1 from debitdetail where creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                strPnoQuery = strPnoQuery & " UNION " & strDebitPno
            End If
        ElseIf gSelectionOption = 3 Then
            ' For both sources, the purchase and transfer-in product queries are combined with
            ' UNION, so a product bought and also transferred in is listed once.
            strPnoQuery = " select pno1 from purchasedetail where sno in (select sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) Union  select pno1 from transferindetail where sno in (select sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            If lcr = True Or lcrall = True Then
                strDebitPno = "select pno1 from debitdetail where creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
                strPnoQuery = strPnoQuery & " UNION " & strDebitPno
            End If
        End If
        pnoList = ""
        strProdQuery = ""
        ' Wrapping the union in an outer DISTINCT select keeps each product number once, even when
        ' it appears on several lines and sources.
        strProdQuery = "Select distinct pno1 from (" & strPnoQuery & ")"
        dtPno = pmsFillTable(strProdQuery, asCon)
        If dtPno.Rows.Count > 0 Then
            For i = 0 To dtPno.Rows.Count - 1
                If pnoList = "" Then
                    pnoList = CStr(dtPno.Rows(i)("pno1"))
                Else
                    pnoList = pnoList & "," & dtPno.Rows(i)("pno1")
                End If
            Next
        Else
            ' With no product lines at all, the list is "0", so the IN clause below is still valid
            ' SQL instead of an empty "in ()".
            pnoList = "0"
        End If
        ' Takes the distinct pack codes of the listed products that pass the category filter. Null
        ' and empty packs are both mapped to the word "Blank" so that they form one group. For
        ' example, packs null, "" and "3004" give two groups: "Blank" and "3004".
        str1 = "select distinct prodpack from (SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','Blank',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & pnoList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null ) order by ProdPack  ) order by prodpack "
        dtProdPack = pmsFillTable(str1, asCon)
        str1 = ""
        ' The packs are passed through the temp table and read back distinct and sorted by
        ' dstring1. temp is emptied first, so any rows kept there by other code are removed. The
        ' delete and the inserts are issued through pmsFillTable like the queries.
        str1 = "delete * from temp"
        dtTemp = pmsFillTable(str1, asCon)
        For i = 0 To dtProdPack.Rows.Count - 1
            ' Single quotes in the pack text are doubled so the value can sit inside the SQL
            ' string literal. For example, a pack 12'A is written as 12''A.
            str1 = "insert into temp(dstring1) values('" & Replace(dtProdPack.Rows(i)("ProdPack").ToString(), "'", "''") & "')"
            dtTemp = pmsFillTable(str1, asCon)
        Next
        str1 = "select distinct dstring1 as ProdPack from temp order by dstring1"
        dtProdPack = pmsFillTable(str1, asCon)
        sumr1 = 0
        ' Makes one pass per pack, in sorted pack order. The pack's tax sums are cleared, then its
        ' quantities are summed from the chosen sources. A row follows when billed, free or
        ' replacement quantity is positive. Otherwise, with notes on, the pack can still get a row
        ' from debit notes alone.
        For i = 0 To dtProdPack.Rows.Count - 1
            dblIgst = 0
            dblCgst = 0
            dblSgst = 0
            dbcess = 0
            ' 'Blank' is turned back into an empty string so the per-pack queries compare prodpack,
            ' read as '' when null or stored as Blank, with ''. The quotes are doubled at the next step because the value is placed inside
            ' SQL string literals.
            strProdPack = CStr(IIf(dtProdPack.Rows(i)("ProdPack") = "Blank", "", dtProdPack.Rows(i)("ProdPack")))
            strProdPack = Replace(strProdPack, "'", "''")
            ' Quantity and amount accumulators start at zero for each pack, so a row never
            ' includes the previous pack's figures. dblTaxable is not cleared here; it is reset
            ' right after each row is written.
            qtsum = 0
            cqtsum = 0
            freeqtsum = 0
            replqtsum = 0
            sumamount = 0
            sumdiscount = 0
            sumfreeamount = 0
            ' Clears slots 1 up to the party count of the per-pack tax, taxable and gross arrays.
            ' The matching *Total arrays are not cleared and keep accumulating over all packs.
            iarrcounter = 1
            If dtperwise.Rows.Count > 0 Then
                For resetIdx = 0 To dtperwise.Rows.Count - 1
                    arrTax(iarrcounter) = 0
                    arrTaxable(iarrcounter) = 0
                    arrGross(iarrcounter) = 0
                    qygst = 0
                    iarrcounter = iarrcounter + 1
                Next
            End If
            ' With both sources, the purchase sums and then the transfer-in sums are added into
            ' the same accumulators. A SUM over no rows returns null, whose string form is empty,
            ' and Val of that is 0. A pack absent from one source therefore adds nothing from it.
            ' esssfree is free quantity valued at purchase rate.
            If gSelectionOption = 3 Then
                dtPurSum = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null ))", asCon)
                If Not IsDBNull(dtPurSum.Rows(0)("ss").ToString()) Then
                    qtsum += Val(dtPurSum.Rows(0)("ss").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("ssfree").ToString()) Then
                    freeqtsum += Val(dtPurSum.Rows(0)("ssfree").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("ssrepl").ToString()) Then
                    replqtsum += Val(dtPurSum.Rows(0)("ssrepl").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("SSS").ToString()) Then
                    sumamount += Val(dtPurSum.Rows(0)("SSS").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("sssdis").ToString()) Then
                    sumdiscount += Val(dtPurSum.Rows(0)("sssdis").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("esssfree").ToString()) Then
                    sumfreeamount += Val(dtPurSum.Rows(0)("esssfree").ToString())
                End If
                dtTrnSum = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null ))", asCon)
                If Not IsDBNull(dtTrnSum.Rows(0)("ss").ToString()) Then
                    qtsum += Val(dtTrnSum.Rows(0)("ss").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("ssfree").ToString()) Then
                    freeqtsum += Val(dtTrnSum.Rows(0)("ssfree").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("ssrepl").ToString()) Then
                    replqtsum += Val(dtTrnSum.Rows(0)("ssrepl").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("SSS").ToString()) Then
                    sumamount += Val(dtTrnSum.Rows(0)("SSS").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("sssdis").ToString()) Then
                    sumdiscount += Val(dtTrnSum.Rows(0)("sssdis").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("esssfree").ToString()) Then
                    sumfreeamount += Val(dtTrnSum.Rows(0)("esssfree").ToString())
                End If
            ElseIf gSelectionOption = 1 Then
                ' Purchases only: the same six sums are taken from purchasedetail alone,
                ' restricted to lines of this pack in the period.
                dtPurSum = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*purchaserate) as esssfree from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null ))", asCon)
                If Not IsDBNull(dtPurSum.Rows(0)("ss").ToString()) Then
                    qtsum += Val(dtPurSum.Rows(0)("ss").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("ssfree").ToString()) Then
                    freeqtsum += Val(dtPurSum.Rows(0)("ssfree").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("ssrepl").ToString()) Then
                    replqtsum += Val(dtPurSum.Rows(0)("ssrepl").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("SSS").ToString()) Then
                    sumamount += Val(dtPurSum.Rows(0)("SSS").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("sssdis").ToString()) Then
                    sumdiscount += Val(dtPurSum.Rows(0)("sssdis").ToString())
                End If
                If Not IsDBNull(dtPurSum.Rows(0)("esssfree").ToString()) Then
                    sumfreeamount += Val(dtPurSum.Rows(0)("esssfree").ToString())
                End If
            ElseIf gSelectionOption = 2 Then
                ' Transfer-in only: the same six sums are taken from transferindetail alone,
                ' restricted to lines of this pack in the period.
                dtTrnSum = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis, sum(qtyfree*purchaserate) as esssfree from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) ", asCon)
                If Not IsDBNull(dtTrnSum.Rows(0)("ss").ToString()) Then
                    qtsum += Val(dtTrnSum.Rows(0)("ss").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("ssfree").ToString()) Then
                    freeqtsum += Val(dtTrnSum.Rows(0)("ssfree").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("ssrepl").ToString()) Then
                    replqtsum += Val(dtTrnSum.Rows(0)("ssrepl").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("SSS").ToString()) Then
                    sumamount += Val(dtTrnSum.Rows(0)("SSS").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("sssdis").ToString()) Then
                    sumdiscount += Val(dtTrnSum.Rows(0)("sssdis").ToString())
                End If
                If Not IsDBNull(dtTrnSum.Rows(0)("esssfree").ToString()) Then
                    sumfreeamount += Val(dtTrnSum.Rows(0)("esssfree").ToString())
                End If
            End If
            ' A pack counts when any of billed, free or replacement quantity is positive. A pack
            ' with only free or replacement goods still gets a row, with 0 in the quantity column.
            If qtsum > 0 Or freeqtsum > 0 Or replqtsum > 0 Then
                dr = dtMain.NewRow
                ' Column 0 gets the pack code, with the "Blank" group shown as an empty string.
                dr(0) = If(dtProdPack.Rows(i)("ProdPack").ToString() = "Blank", "", dtProdPack.Rows(i)("ProdPack"))
                If gSelectionOption = 3 Then
                    ' last() takes one product name and one unit name among the pack's lines. With
                    ' both sources, the UNION ALL yields one row per source. Only the first row
                    ' returned is read below.
                    str1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and purchasedetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    str2 = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferindetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    str1 = str1 & " UNION ALL " & str2
                ElseIf gSelectionOption = 1 Then
                    str1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and purchasedetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                ElseIf gSelectionOption = 2 Then
                    str1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferindetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                End If
                dtProdName = pmsFillTable(str1, asCon)
                If gSelectionOption = 3 Then
                    ' Sums the netamount of the pack's lines in the period. With both sources, the
                    ' outer select adds the purchase and transfer-in sums into one gross figure.
                    str1 = "SELECT  sum(purchasedetail.netamount) AS gross from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    str2 = "SELECT  sum(transferindetail.netamount) AS gross from (transferin left join transferindetail on transferin.sno=transferindetail.sno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    str1 = "Select sum(gross) as gross from ( " & str1 & " UNION ALL " & str2 & " )"
                ElseIf gSelectionOption = 1 Then
                    str1 = "SELECT  sum(purchasedetail.netamount) AS gross from (purchase left join purchasedetail on purchase.sno=purchasedetail.sno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                ElseIf gSelectionOption = 2 Then
                    str1 = "SELECT  sum(transferindetail.netamount) AS gross from (transferin left join transferindetail on transferin.sno=transferindetail.sno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                End If
                dtGross = pmsFillTable(str1, asCon)
                ' For the Blank group, the product name with "*", "(", ")" and "/" removed goes to
                ' column 1, and other packs get an empty string. The next statement then assigns
                ' column 1 again, from findstr applied to the unit name, so that value is what the
                ' row keeps.
                If dtProdPack.Rows(i)("ProdPack").ToString() = "Blank" Then
                    dr(1) = dtProdName.Rows(0)("ProductName").ToString().Replace("*", "").Replace("(", "").Replace(")", "").Replace("/", "")
                Else
                    dr(1) = ""
                End If
                dr(1) = findstr(dtProdName.Rows(0)("unitname").ToString())
                ' The billed quantity is written with one decimal, for example 12.5 or 40.0, and
                ' added to totalQty. When only free or replacement goods exist, column 2 gets 0.
                If qtsum > 0 Then
                    If Int(qtsum) - qtsum <> 0 Then
                        qtsum = Val(qtsum)
                    End If
                    dr(2) = Format(qtsum, "########0.0")
                    totalQty += qtsum
                Else
                    dr(2) = 0
                End If
                ' lcrall sums all credit-note quantities of the pack in the period. When any
                ' exist, column 2 shows the difference from the billed quantity as a positive
                ' number. For example, 100 billed with 30 on notes gives 70.0, and 100 billed with
                ' 130 on notes gives 30.0. The signed difference is also added to totalQty.
                If lcrall = True Then
                    dtCrSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select credit.creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) ", asCon)
                    If Not IsDBNull(dtCrSum.Rows(0)("ss").ToString()) Then
                        cqtsum += Val(dtCrSum.Rows(0)("ss").ToString())
                    End If
                    ' When the credit notes carry no quantity, column 2 keeps the billed quantity
                    ' written above.
                    If cqtsum > 0 Then
                        If qtsum - cqtsum > 0 Then
                            dr(2) = Format(qtsum - cqtsum, "########0.0")
                        Else
                            dr(2) = Format(-(qtsum - cqtsum), "########0.0")
                        End If
                        totalQty += qtsum - cqtsum
                    End If
                ElseIf lcr = True Then
                    ' lcr counts only credit notes that pass the iif test. Notes of parties with a
                    ' bstno always pass. Notes of a party without a bstno from another state pass
                    ' only when the matched sale's gross exceeds the limit. A same-state party
                    ' without a bstno fails both arms. With the limit at 250000, a 300000 sale
                    ' qualifies and a 200000 one does not.
                    dtCrSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',sale.gross >" & dblUnregLimit & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) ", asCon)
                    If Not IsDBNull(dtCrSum.Rows(0)("ss").ToString()) Then
                        cqtsum += Val(dtCrSum.Rows(0)("ss").ToString())
                    End If
                    If cqtsum > 0 Then
                        If qtsum - cqtsum > 0 Then
                            dr(2) = Format(qtsum - cqtsum, "########0.0")
                        Else
                            dr(2) = Format(-(qtsum - cqtsum), "########0.0")
                        End If
                        totalQty += qtsum - cqtsum
                    End If
                End If
                cnt1 = 0
                cnt2 = 0
                colbase = 7
                dblcalamt = 0
                qygst = 0
                ' Loads the pack's individual lines with the columns the tax walk reads.
                ' disfornet2, discountrs2 and orgrate are selected as constant 0, so purchase and
                ' transfer-in lines share one set of column names. With both sources, UNION ALL
                ' keeps every line, including identical ones.
                If gSelectionOption = 3 Then
                    str1 = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    str2 = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    str1 = str1 & " UNION ALL " & str2
                ElseIf gSelectionOption = 1 Then
                    str1 = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from purchasedetail where sno in (select purchase.sno from purchase where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                ElseIf gSelectionOption = 2 Then
                    str1 = "select 0 as disfornet2,0 as discountrs2,total as amount2,discountamount as discount2,taxper,qtybilled as quantity2,qtyfree as freequantity2,purchaserate as rate,discountper,mrp,0 as orgrate from transferindetail where sno in (select transferin.sno from transferin where sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                End If
                dtPurDetail = pmsFillTable(str1, asCon)
                ' Credit-note lines of the pack are loaded now, using the same lcrall or lcr
                ' choice as the quantity sums above. They are walked after all purchase lines of
                ' the pack.
                If lcrall = True Then
                    str1 = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select creditno from credit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    dtCrDetail = pmsFillTable(str1, asCon)
                ElseIf lcr = True Then
                    ' The sale is matched either on the whole retinvno or on retinvno less a
                    ' "SALE-" or "TOUT-" prefix. For example, "SALE-123" matches invoice "123".
                    str1 = "select 0 as disfornet2,0 as discountrs2,amount as amount2,discount as discount2,taxtype,quantity as quantity2,quantityfree as quantityfree2,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from creditdetail where creditno in (select distinct credit.creditno from ((credit left join creditdetail on credit.creditno=creditdetail.creditno) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join party on credit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',sale.gross >" & dblUnregLimit & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                    dtCrDetail = pmsFillTable(str1, asCon)
                End If
                dblTotAmount = 0
                dblTotDiscount = 0
                detIdx = 0
                ' Walks every purchase or transfer-in line of the pack and recomputes its tax from
                ' the tax plan instead of reading stored tax columns. The stored total minus
                ' discount is used only for the gross arrays.
                For detIdx = 0 To dtPurDetail.Rows.Count - 1
                    AsAmount = CDbl(dtPurDetail.Rows(detIdx)("amount2"))
                    ' AsDiscount starts as the stored line discount. It keeps that value only for
                    ' a component whose taxonrate is none of 1, 2 or 3; those three recompute the
                    ' discount or set it to 0.
                    AsDiscount = CDbl(dtPurDetail.Rows(detIdx)("discount2"))
                    totaltax = 0
                    ' taxper holds the name of the line's tax plan. It is matched against
                    ' taxplan.taxname after trimming spaces and doubling quotes.
                    taxpName = CStr(dtPurDetail.Rows(detIdx)("taxper"))
                    ' A null in any of these columns makes CDbl fail. Under On Error Resume Next
                    ' the statement is skipped, and the variable keeps the value from the previous
                    ' line.
                    qty = CDbl(dtPurDetail.Rows(detIdx)("quantity2"))
                    frqty = CDbl(dtPurDetail.Rows(detIdx)("freequantity2"))
                    srate = CDbl(dtPurDetail.Rows(detIdx)("rate"))
                    dblDisPer = CDbl(dtPurDetail.Rows(detIdx)("discountper"))
                    Asmrp = CDbl(dtPurDetail.Rows(detIdx)("mrp"))
                    ' For these lines both addends are the constant 0 from the query, so
                    ' dblDisForNet is 0 and adds nothing to the discount below.
                    dblDisForNet = CDbl(dtPurDetail.Rows(detIdx)("disfornet2") + dtPurDetail.Rows(detIdx)("discountrs2"))
                    ' Fetches the line's tax components: one row per taxplan entry with that name,
                    ' joined to its account party (pname as tx) and to taxplanstructure for
                    ' GSTTYPE. Rows come in orderby order, which matters because later components
                    ' can be charged on the tax of earlier ones. An entry without a
                    ' taxplanstructure row is dropped by the inner join and so is never charged.
                    AStaxplanstr = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxpName)), "'", "''") & "' order by orderby", asCon)
                    dblorgrate = 0
                    If Not IsDBNull(dtPurDetail.Rows(detIdx)("orgrate")) Then
                        dblorgrate = Val(dtPurDetail.Rows(detIdx)("orgrate"))
                    End If
                    ' RG_GetSaleRate receives the connection, orgrate (0 for these lines, from the
                    ' query), the stored purchase rate and the component rows. Its result is the
                    ' rate that every component multiplies by quantity.
                    srate = RG_GetSaleRate(asCon, dblorgrate, CDbl(dtPurDetail.Rows(detIdx)("rate")), AStaxplanstr)
                    ' Per-line reset. asTaxp1 and totaltax carry the tax of earlier components
                    ' into later ones, and asAftertaxp1 holds the first nonzero tax. They must
                    ' start at 0 for each line, or one line's tax would leak into the next line's
                    ' base. asSur3 and asSurTotal are not reset and carry over between lines and
                    ' packs.
                    dblcalamt = 0
                    dblTaxableBase = 0
                    asEditTax = 0
                    asEditTaxAmt = 0
                    asTaxBasic = 0
                    asTaxp1 = 0
                    totaltax = 0
                    dblCalcAmt = 0
                    dblTaxPrev = 0
                    taxIdx = 0
                    dblTaxableBase = 0
                    asEditTax = 0
                    asEditTaxAmt = 0
                    asTaxBasic = 0
                    asTaxp1 = 0
                    asAftertaxp1 = 0
                    totaltax = 0
                    dblCalcAmt = 0
                    dblTaxPrev = 0
                    sumr2 = 0
                    ' Walks the components in plan order. For an empty plan, Val of Count - 1 is
                    ' -1, so the loop does not run and the line adds neither tax nor taxable
                    ' value.
                    For taxIdx = 0 To Val(AStaxplanstr.Rows.Count - 1)
                        sumr1 = 0
                        dblTaxPrev += asTaxp1
                        asTaxSur = CDbl(AStaxplanstr.Rows(taxIdx)("taxsur"))
                        asBeforeAfterSur = CDbl(AStaxplanstr.Rows(taxIdx)("afterbefore"))
                        asTaxonRate = CDbl(AStaxplanstr.Rows(taxIdx)("taxonrate"))
                        asTaxonFree = CDbl(AStaxplanstr.Rows(taxIdx)("taxonfree"))
                        asCalculateOn = CDbl(AStaxplanstr.Rows(taxIdx)("calculateon"))
                        asLessPerOnAmt = CDbl(AStaxplanstr.Rows(taxIdx)("lessperonamt"))
                        ' taxonrate chooses the base. 1 uses rate times quantity, with a
                        ' percentage discount on that gross rounded to two decimals. 2 uses MRP
                        ' times quantity with no discount. 3 treats MRP as tax-inclusive and
                        ' strips this component's percent. For rate 100, quantity 10 and 5%
                        ' discount, the base is 1000 with a 50.00 discount. Under 3, MRP 118 at
                        ' 18% for quantity 2 gives 100/118*118*2 = 200.
                        If asTaxonRate = 1 Then
                            ' When taxonfree is set, free quantity is taxed too, because
                            ' blnSkipTaxOnFree keeps its default False in this routine. For
                            ' example, 10 billed plus 2 free at rate 50 gives a base of 600
                            ' instead of 500.
                            If asTaxonFree = 0 Then
                                dblCalcAmt = srate * qty
                                dblGross = srate * qty
                            Else
                                If Not blnSkipTaxOnFree Then
                                    dblCalcAmt = srate * (qty + frqty)
                                    dblGross = srate * (qty + frqty)
                                Else
                                    dblCalcAmt = srate * qty
                                    dblGross = srate * qty
                                End If
                            End If
                            If dblFixedDiscount > 0 Then
                                AsDiscount = dblFixedDiscount
                            Else
                                AsDiscount = CDbl(Format(dblGross * dblDisPer / 100, "##########0.00"))
                            End If
                            If dblDisForNet > 0 Then
                                AsDiscount += dblDisForNet
                            End If
                        ElseIf asTaxonRate = 2 Then
                            If asTaxonFree = 0 Then
                                dblCalcAmt = Asmrp * qty
                            ElseIf blnSkipTaxOnFree Then
                                dblCalcAmt = Asmrp * qty
                            Else
                                dblCalcAmt = Asmrp * (qty + frqty)
                            End If
                            AsDiscount = 0
                        ElseIf asTaxonRate = 3 Then
                            If asTaxonFree = 0 Then
                                dblCalcAmt = 100 / (100 + Val(AStaxplanstr.Rows(taxIdx)("percent"))) * Asmrp * qty
                            ElseIf blnSkipTaxOnFree Then
                                dblCalcAmt = 100 / (100 + Val(AStaxplanstr.Rows(taxIdx)("percent"))) * Asmrp * qty
                            Else
                                dblCalcAmt = 100 / (100 + Val(AStaxplanstr.Rows(taxIdx)("percent"))) * Asmrp * (qty + frqty)
                            End If
                            AsDiscount = 0
                        End If
                        ' A calculateon value other than 2 adds asTaxp1, the tax of this line's
                        ' earlier components, to the base, so the component is charged on amount
                        ' plus tax. For example, a 1000 base after 50 of earlier tax becomes 1050.
                        ' With 2, the base stays the plain amount.
                        If asCalculateOn = 2 Then
                            dblCalcAmt = dblCalcAmt
                        Else
                            dblCalcAmt += asTaxp1
                        End If
                        ' lessperonamt reduces the base by that percentage. For example, 10 turns
                        ' 1000 into 900, and a negative value raises the base instead.
                        If asLessPerOnAmt <> 0 Then
                            dblCalcAmt -= dblCalcAmt * asLessPerOnAmt / 100
                        End If
                        If addrate <> 0 Then
                            dblCalcAmt += addrate * qty
                        End If
                        If dsprcnt > 0 Then
                            AsDiscount -= AsDiscount * dsprcnt / 100
                        End If
                        ' dblTaxAmt starts at 0 for every component. dblRunAmt starts at the base,
                        ' and asTaxBasic is the amount this component's percent applies to unless
                        ' taxsur changes it below.
                        dblTaxAmt = 0
                        dblRunAmt = dblCalcAmt
                        asTaxBasic = dblRunAmt
                        ' A component with a negative percent is skipped entirely. It adds no tax,
                        ' no taxable value and no posting to any bucket or array.
                        If Val(AStaxplanstr.Rows(taxIdx)("percent")) >= 0 Then
                            ' taxsur 2 marks a tax charged on tax. Its basis becomes asAftertaxp1,
                            ' the first nonzero tax of this line, when calculateon is 2, and
                            ' totaltax, the tax accumulated so far, otherwise. For example, a 10%
                            ' component after 90 of tax yields 9.
                            If AStaxplanstr.Rows(taxIdx)("taxsur") = 2 Then
                                If asCalculateOn = 2 Then
                                    asTaxBasic = asAftertaxp1
                                Else
                                    asTaxBasic = totaltax
                                End If
                            End If
                            ' afterbefore 1 applies the percent after deducting the discount; any
                            ' other value applies it to the undiscounted basis. For a 1000 base
                            ' with a 50 discount at 9%, this gives 950 taxable and 85.50 tax,
                            ' against 1000 and 90 without the deduction.
                            If AStaxplanstr.Rows(taxIdx)("afterbefore") = 1 Then
                                ' taxsur 3 amounts are tracked in asSur3 and asSurTotal and taken
                                ' off the running amount. dblTaxAmt stays 0, so such a component
                                ' posts no tax to any GST bucket.
                                If AStaxplanstr.Rows(taxIdx)("taxsur") = 3 Then
                                    asSur3 = totaltax - asSur3 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    asSurTotal = asSurTotal + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    dblRunAmt = dblRunAmt - (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                Else
                                    ' For ordinary components, totaltax is reduced by asSur3 and
                                    ' increased by this tax. asTaxp1 also grows by this tax, and
                                    ' both feed the bases of later components. dblTaxAmt is this
                                    ' component's own tax, and dblTaxableBase is the amount it was
                                    ' charged on.
                                    totaltax = totaltax - asSur3 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    asTaxp1 = asTaxp1 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    dblTaxAmt = (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    dblRunAmt = dblRunAmt + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    dblTaxableBase = asTaxBasic - AsDiscount
                                End If
                            Else
                                If AStaxplanstr.Rows(taxIdx)("taxsur") = 3 Then
                                    asSur3 = totaltax - asSur3 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    asSurTotal = asSurTotal + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    dblRunAmt = dblRunAmt - (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                Else
                                    totaltax = totaltax - asSur3 + asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    asTaxp1 = asTaxp1 + asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    dblTaxAmt = asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    dblRunAmt = dblRunAmt + asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    dblTaxableBase = asTaxBasic
                                End If
                            End If
                            ' asAftertaxp1 is set to the running tax the first time that tax is
                            ' nonzero, and is then kept for the rest of the line. A later taxsur 2
                            ' component with calculateon 2 uses it as its basis.
                            If asAftertaxp1 = 0 Then
                                asAftertaxp1 = asTaxp1
                            End If
                            If AStaxplanstr.Rows(taxIdx)("taxsur") = 1 Then
                                asTaxBasic = dblRunAmt
                            ElseIf AStaxplanstr.Rows(taxIdx)("taxsur") = 3 Then
                                asTaxBasic = dblRunAmt
                            End If
                            asTaxInQty = 0
                            ' A null TAXINQTY counts as 0. A positive value makes the tax a fixed
                            ' amount per billed unit instead of a percentage: quantity 10 with
                            ' TAXINQTY 2 gives 20. The test uses CInt, which rounds, so a value of
                            ' 0.5 or less gives 0 and the percentage tax stands. The amount itself
                            ' uses the unrounded value.
                            asTaxInQty = CInt(IIf(IsDBNull(AStaxplanstr.Rows(taxIdx)("TAXINQTY")), 0, AStaxplanstr.Rows(taxIdx)("TAXINQTY")))
                            If asTaxInQty > 0 Then
                                dblTaxAmt = 0
                                dblTaxAmt = qty * AStaxplanstr.Rows(taxIdx)("TAXINQTY")
                            End If
                            colidx = 0
                            iarrcounter = 1
                            partyIdx = 0
                            ' Looks up the component's account among the ordered parties by name;
                            ' a match at position partyIdx fills array slot partyIdx + 1. If two
                            ' listed parties share the name, the component is posted once for each
                            ' match.
                            For partyIdx = 0 To dtperwise.Rows.Count - 1
                                If AStaxplanstr.Rows(taxIdx)("tx") = dtperwise.Rows(partyIdx)("pname") Then
                                    ' The tax, rounded to two decimals (12.3456 becomes 12.35),
                                    ' goes to the pack sum and the period total chosen by GSTTYPE:
                                    ' 0 is CGST, 1 SGST, 2 IGST and 4 cess. A blank GSTTYPE also
                                    ' has Val 0, so the <> "" test keeps it out of CGST, and it
                                    ' reaches no bucket.
                                    If Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 0 And AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString() <> "" Then
                                        dblCgst += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        totCgst += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                    ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 1 Then
                                        dblSgst += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        totSgst += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                    ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 2 Then
                                        dblIgst += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        totIgst += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                    ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 4 Then
                                        dbcess += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        totCess += CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                    End If
                                    arrTax(iarrcounter) = Val(arrTax(iarrcounter)) + CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                    ' Taxable value is added for every component except CGST (0)
                                    ' and cess (4), so an intra-state pair counts its base once.
                                    ' For 950 at CGST 9% and SGST 9%, dblTaxable rises by 950, not
                                    ' 1900, while CGST and SGST each get 85.50. A blank or other
                                    ' GSTTYPE, such as 3, adds taxable value without adding tax to
                                    ' any bucket.
                                    If Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 0 And AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString() <> "" Then
                                        dblTaxable += 0
                                    ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 2 Then
                                        dblTaxable += Val(dblTaxableBase)
                                    ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 4 Then
                                        dblTaxable += 0
                                    Else
                                        dblTaxable += Val(dblTaxableBase)
                                    End If
                                    ' The per-party arrays receive the same rounded tax and
                                    ' taxable figures. Their gross figure is the line's stored
                                    ' amount2 minus discount2, not the computed base. Each figure
                                    ' goes both to the per-pack array and to the running *Total
                                    ' array.
                                    arrTaxable(iarrcounter) = Val(arrTaxable(iarrcounter)) + CDbl(Format(Val(dblTaxableBase), "########0.00"))
                                    arrGross(iarrcounter) = Val(arrGross(iarrcounter)) + (dtPurDetail.Rows(detIdx)("amount2") - dtPurDetail.Rows(detIdx)("discount2"))
                                    arrTaxTotal(iarrcounter) = Val(arrTaxTotal(iarrcounter)) + CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                    arrTaxableTotal(iarrcounter) = Val(arrTaxableTotal(iarrcounter)) + CDbl(Format(Val(dblTaxableBase), "########0.00"))
                                    arrGrossTotal(iarrcounter) = Val(arrGrossTotal(iarrcounter)) + (dtPurDetail.Rows(detIdx)("amount2") - dtPurDetail.Rows(detIdx)("discount2"))
                                End If
                                ' The slot counter advances for every listed party, matched or
                                ' not, so slot n always belongs to the n-th party in pcode order.
                                iarrcounter = iarrcounter + 1
                            Next
                        End If
                    Next
                Next
                colno = colbase
                colstart = 1
                colcur = colstart
                ' Credit notes are netted only when lcr or lcrall is set. Their tax and taxable
                ' value are subtracted from the pack's sums, so the row shows the billed figures
                ' net of these notes.
                If lcr = True Or lcrall = True Then
                    dblTotAmount = 0
                    dblTotDiscount = 0
                    detIdx = 0
                    ' Each credit-note line goes through the same steps as a purchase line. The
                    ' differences are the rate source, the status override and the subtraction
                    ' when posting.
                    For detIdx = 0 To dtCrDetail.Rows.Count - 1
                        AsAmount = CDbl(dtCrDetail.Rows(detIdx)("amount2"))
                        AsDiscount = CDbl(dtCrDetail.Rows(detIdx)("discount2"))
                        totaltax = 0
                        taxpName = CStr(dtCrDetail.Rows(detIdx)("taxtype"))
                        qty = CDbl(dtCrDetail.Rows(detIdx)("quantity2"))
                        frqty = CDbl(dtCrDetail.Rows(detIdx)("quantityfree2"))
                        srate = CDbl(dtCrDetail.Rows(detIdx)("rate1"))
                        dblDisPer = CDbl(dtCrDetail.Rows(detIdx)("discountper"))
                        Asmrp = CDbl(dtCrDetail.Rows(detIdx)("mrp"))
                        ' The note query also selects both extra discount columns as 0, so
                        ' dblDisForNet is 0 for note lines too.
                        dblDisForNet = CDbl(dtCrDetail.Rows(detIdx)("disfornet2") + dtCrDetail.Rows(detIdx)("discountrs2"))
                        AStaxplanstr = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxpName)), "'", "''") & "' order by orderby", asCon)
                        dblorgrate = 0
                        If Not IsDBNull(dtCrDetail.Rows(detIdx)("orgrate")) Then
                            dblorgrate = Val(dtCrDetail.Rows(detIdx)("orgrate"))
                        End If
                        ' Note lines take their base rate from MR_GetSaleRate, which receives the
                        ' stored orgrate, the rate and the component rows. The status code can
                        ' then replace that rate.
                        srate = MR_GetSaleRate(dblorgrate, CDbl(dtCrDetail.Rows(detIdx)("rate")), AStaxplanstr)
                        ' Status F, B or E prices the line by its scheme "paid+free", so the rate
                        ' becomes the paid share of rate1. Scheme "10+2" with rate1 120 and
                        ' quantity 5 gives 10*120/12*5 = 500, so srate is 100. An empty scheme, or
                        ' one without "+", keeps rate1. A scheme whose parts add up to 0 gives a
                        ' rate of 0.
                        If dtCrDetail.Rows(detIdx)("status") = "F" Or dtCrDetail.Rows(detIdx)("status") = "B" Or dtCrDetail.Rows(detIdx)("status") = "E" Then
                            schemeStr = dtCrDetail.Rows(detIdx)("scheme")
                            If schemeStr = "" Or InStr(CStr(schemeStr), "+") = 0 Then
                                dblSchemeAmt = dtCrDetail.Rows(detIdx)("rate1") * dtCrDetail.Rows(detIdx)("quantity2")
                            Else
                                plusPos = InStr(CStr(schemeStr), "+")
                                schemeLen = Len(LTrim(RTrim(CStr(schemeStr))))
                                schemeQty = Val(Mid(CStr(schemeStr), 1, CInt(plusPos - 1)))
                                schemeFree = Val(Mid(CStr(schemeStr), CInt(plusPos + 1), CInt(schemeLen)))
                                schemeTotal = schemeQty + schemeFree
                                dblSchemeAmt = 0
                                If schemeTotal > 0 Then
                                    dblSchemeAmt = schemeQty * dtCrDetail.Rows(detIdx)("rate1") / schemeTotal * dtCrDetail.Rows(detIdx)("quantity2")
                                End If
                            End If
                            srate = dblSchemeAmt / dtCrDetail.Rows(detIdx)("quantity2")
                        ElseIf dtCrDetail.Rows(detIdx)("status") = "P" Then
                            srate = dtCrDetail.Rows(detIdx)("rate2") - dtCrDetail.Rows(detIdx)("rate1")
                        End If
                        ' Same per-line reset as for purchase lines. It has to come before the
                        ' component loop, since each component reads the tax of the previous ones.
                        dblcalamt = 0
                        dblTaxableBase = 0
                        asEditTax = 0
                        asEditTaxAmt = 0
                        asTaxBasic = 0
                        asTaxp1 = 0
                        totaltax = 0
                        dblCalcAmt = 0
                        dblTaxPrev = 0
                        taxIdx = 0
                        dblTaxableBase = 0
                        asEditTax = 0
                        asEditTaxAmt = 0
                        asTaxBasic = 0
                        asTaxp1 = 0
                        asAftertaxp1 = 0
                        totaltax = 0
                        dblCalcAmt = 0
                        dblTaxPrev = 0
                        sumr2 = 0
                        ' The component walk is the same as for purchase lines, using the note's
                        ' own quantity, free quantity, MRP and discount percent. Only the posting
                        ' below differs.
                        For taxIdx = 0 To Val(AStaxplanstr.Rows.Count - 1)
                            sumr1 = 0
                            dblTaxPrev += asTaxp1
                            asTaxSur = CDbl(AStaxplanstr.Rows(taxIdx)("taxsur"))
                            asBeforeAfterSur = CDbl(AStaxplanstr.Rows(taxIdx)("afterbefore"))
                            asTaxonRate = CDbl(AStaxplanstr.Rows(taxIdx)("taxonrate"))
                            asTaxonFree = CDbl(AStaxplanstr.Rows(taxIdx)("taxonfree"))
                            asCalculateOn = CDbl(AStaxplanstr.Rows(taxIdx)("calculateon"))
                            asLessPerOnAmt = CDbl(AStaxplanstr.Rows(taxIdx)("lessperonamt"))
                            If asTaxonRate = 1 Then
                                If asTaxonFree = 0 Then
                                    dblCalcAmt = srate * qty
                                    dblGross = srate * qty
                                Else
                                    If Not blnSkipTaxOnFree Then
                                        dblCalcAmt = srate * (qty + frqty)
                                        dblGross = srate * (qty + frqty)
                                    Else
                                        dblCalcAmt = srate * qty
                                        dblGross = srate * qty
                                    End If
                                End If
                                If dblFixedDiscount > 0 Then
                                    AsDiscount = dblFixedDiscount
                                Else
                                    AsDiscount = CDbl(Format(dblGross * dblDisPer / 100, "##########0.00"))
                                End If
                                If dblDisForNet > 0 Then
                                    AsDiscount += dblDisForNet
                                End If
                            ElseIf asTaxonRate = 2 Then
                                If asTaxonFree = 0 Then
                                    dblCalcAmt = Asmrp * qty
                                ElseIf blnSkipTaxOnFree Then
                                    dblCalcAmt = Asmrp * qty
                                Else
                                    dblCalcAmt = Asmrp * (qty + frqty)
                                End If
                                AsDiscount = 0
                            ElseIf asTaxonRate = 3 Then
                                If asTaxonFree = 0 Then
                                    dblCalcAmt = 100 / (100 + Val(AStaxplanstr.Rows(taxIdx)("percent"))) * Asmrp * qty
                                ElseIf blnSkipTaxOnFree Then
                                    dblCalcAmt = 100 / (100 + Val(AStaxplanstr.Rows(taxIdx)("percent"))) * Asmrp * qty
                                Else
                                    dblCalcAmt = 100 / (100 + Val(AStaxplanstr.Rows(taxIdx)("percent"))) * Asmrp * (qty + frqty)
                                End If
                                AsDiscount = 0
                            End If
                            If asCalculateOn = 2 Then
                                dblCalcAmt = dblCalcAmt
                            Else
                                dblCalcAmt += asTaxp1
                            End If
                            If asLessPerOnAmt <> 0 Then
                                dblCalcAmt -= dblCalcAmt * asLessPerOnAmt / 100
                            End If
                            If addrate <> 0 Then
                                dblCalcAmt += addrate * qty
                            End If
                            If dsprcnt > 0 Then
                                AsDiscount -= AsDiscount * dsprcnt / 100
                            End If
                            dblTaxAmt = 0
                            dblRunAmt = dblCalcAmt
                            asTaxBasic = dblRunAmt
                            If Val(AStaxplanstr.Rows(taxIdx)("percent")) >= 0 Then
                                If AStaxplanstr.Rows(taxIdx)("taxsur") = 2 Then
                                    If asCalculateOn = 2 Then
                                        asTaxBasic = asAftertaxp1
                                    Else
                                        asTaxBasic = totaltax
                                    End If
                                End If
                                If AStaxplanstr.Rows(taxIdx)("afterbefore") = 1 Then
                                    If AStaxplanstr.Rows(taxIdx)("taxsur") = 3 Then
                                        asSur3 = totaltax - asSur3 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        asSurTotal = asSurTotal + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        dblRunAmt = dblRunAmt - (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    Else
                                        totaltax = totaltax - asSur3 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        asTaxp1 = asTaxp1 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        dblTaxAmt = (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        dblRunAmt = dblRunAmt + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        dblTaxableBase = asTaxBasic - AsDiscount
                                    End If
                                Else
                                    If AStaxplanstr.Rows(taxIdx)("taxsur") = 3 Then
                                        asSur3 = totaltax - asSur3 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        asSurTotal = asSurTotal + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        dblRunAmt = dblRunAmt - (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                    Else
                                        totaltax = totaltax - asSur3 + asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        asTaxp1 = asTaxp1 + asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        dblTaxAmt = asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        dblRunAmt = dblRunAmt + asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                        dblTaxableBase = asTaxBasic
                                    End If
                                End If
                                If asAftertaxp1 = 0 Then
                                    asAftertaxp1 = asTaxp1
                                End If
                                If AStaxplanstr.Rows(taxIdx)("taxsur") = 1 Then
                                    asTaxBasic = dblRunAmt
                                ElseIf AStaxplanstr.Rows(taxIdx)("taxsur") = 3 Then
                                    asTaxBasic = dblRunAmt
                                End If
                                asTaxInQty = 0
                                asTaxInQty = CInt(IIf(IsDBNull(AStaxplanstr.Rows(taxIdx)("TAXINQTY")), 0, AStaxplanstr.Rows(taxIdx)("TAXINQTY")))
                                If asTaxInQty > 0 Then
                                    dblTaxAmt = 0
                                    dblTaxAmt = qty * AStaxplanstr.Rows(taxIdx)("TAXINQTY")
                                End If
                                colidx = 0
                                iarrcounter = 1
                                partyIdx = 0
                                ' The rounded tax is subtracted from the pack's GST sums and the
                                ' period totals. The taxable base is subtracted in the same
                                ' GSTTYPE cases that add it for purchase lines. For example, a
                                ' note line of 200 at CGST 9% and SGST 9% lowers CGST and SGST by
                                ' 18 each and dblTaxable by 200.
                                For partyIdx = 0 To dtperwise.Rows.Count - 1
                                    If AStaxplanstr.Rows(taxIdx)("tx") = dtperwise.Rows(partyIdx)("pname") Then
                                        If Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 0 And AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString() <> "" Then
                                            dblCgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            totCgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 1 Then
                                            dblSgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            totSgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 2 Then
                                            dblIgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            totIgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 4 Then
                                            dbcess -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                            totCess -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        End If
                                        arrTax(iarrcounter) = Val(arrTax(iarrcounter)) + CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                        If Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 0 And AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString() <> "" Then
                                            dblTaxable -= 0
                                        ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 2 Then
                                            dblTaxable -= Val(dblTaxableBase)
                                        ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 4 Then
                                            dblTaxable -= 0
                                        Else
                                            dblTaxable -= Val(dblTaxableBase)
                                        End If
                                    End If
                                    iarrcounter = iarrcounter + 1
                                Next
                            End If
                        Next
                    Next
                End If
                ' The row takes the net figures: IGST in column 5, CGST in 6, SGST in 7, cess in 8
                ' and taxable value in 3, all with two decimals. Column 4 is not assigned.
                dr(5) = Format(Val(dblIgst), "########0.00")
                dr(6) = Format(Val(dblCgst), "########0.00")
                dr(8) = Format(Val(dbcess), "########0.00")
                dr(7) = Format(Val(dblSgst), "########0.00")
                dr(3) = Format(Val(dblTaxable), "########0.00")
                dblTotalTaxable += Val(dblTaxable)
                ' The grand total adds taxable value and all four taxes for the pack. dblTaxable
                ' is reset only after being written, because, unlike the tax sums, it is not
                ' cleared at the start of a pack.
                dblGrandTotal += Val(dblTaxable) + Val(dblIgst) + Val(dblCgst) + Val(dblSgst) + Val(dbcess)
                dblTotalTaxable2 += dblTaxable
                dblTotalOther += dblOtherAmt
                dblTaxable = 0
                dblOtherAmt = 0
                dtMain.Rows.Add(dr)
                rowno = rowno + 1
            Else
                ' The pack has no positive purchase or transfer-in quantity. With notes on, it can
                ' still get a row built from debit notes alone; without notes, no row is added for
                ' it.
                If lcr = True Or lcrall = True Then
                    ' lcrall sums every debit-note line of the pack in the period. lcr uses the
                    ' filtered form below.
                    If lcrall = True Then
                        dtTrnSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from debitdetail where creditno in (select debit.creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) ", asCon)
                    ElseIf lcr = True Then
                        ' For lcr, the debit line's retinvno is matched to purchase.sno, and the
                        ' same iif test is applied with purchase.gross against the limit. Parties
                        ' with a bstno always qualify. Unregistered out-of-state parties qualify
                        ' only above the limit, and same-state parties without a bstno do not.
                        dtTrnSum = pmsFillTable("select sum(quantity) as ss,sum(quantityfree) as ssfree,0 as ssrepl,sum(amount) as sss,sum(discount) as sssdis, sum(quantityfree*rate1) as esssfree from debitdetail where creditno in (select distinct debit.creditno from ((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join purchase on debitdetail.retinvno=purchase.sno )left join party on debit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',purchase.gross >" & dblUnregLimit & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) ", asCon)
                    End If
                    ' These sums are added to the pack's accumulators, which hold no positive
                    ' quantity at this point. The row test below is therefore decided by the
                    ' debit-note quantities.
                    If Not IsDBNull(dtTrnSum.Rows(0)("ss").ToString()) Then
                        qtsum += Val(dtTrnSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtTrnSum.Rows(0)("ssfree").ToString()) Then
                        freeqtsum += Val(dtTrnSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtTrnSum.Rows(0)("ssrepl").ToString()) Then
                        replqtsum += Val(dtTrnSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtTrnSum.Rows(0)("SSS").ToString()) Then
                        sumamount += Val(dtTrnSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtTrnSum.Rows(0)("sssdis").ToString()) Then
                        sumdiscount += Val(dtTrnSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtTrnSum.Rows(0)("esssfree").ToString()) Then
                        sumfreeamount += Val(dtTrnSum.Rows(0)("esssfree").ToString())
                    End If
                    ' The row is built only when the debit notes carry a positive quantity. Name
                    ' and unit come from debit lines. Column 2 shows the debit quantity itself,
                    ' not a difference.
                    If qtsum > 0 Or freeqtsum > 0 Or replqtsum > 0 Then
                        dr = dtMain.NewRow
                        dr(0) = If(dtProdPack.Rows(i)("ProdPack").ToString() = "Blank", "", dtProdPack.Rows(i)("ProdPack"))
                        str1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN product ON debitdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and debitdetail.pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                        dtProdName = pmsFillTable(str1, asCon)
                        str1 = "SELECT  sum(debitdetail.amount) AS gross from (debit left join debitdetail on debit.creditno=debitdetail.creditno) where pno1 in (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) and debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        dtGross = pmsFillTable(str1, asCon)
                        ' Column 1 gets only what findstr returns for the unit name; the
                        ' product-name step used for purchase rows is not applied here.
                        dr(1) = findstr(dtProdName.Rows(0)("unitname").ToString())
                        If qtsum > 0 Then
                            If Int(qtsum) - qtsum <> 0 Then
                                qtsum = Val(qtsum)
                            End If
                            dr(2) = Format(qtsum, "########0.0")
                            totalQty += qtsum
                        Else
                            dr(2) = 0
                        End If
                        cnt1 = 0
                        cnt2 = 0
                        colbase = 7
                        dblcalamt = 0
                        qygst = 0
                        ' These queries keep debitdetail's own column names (amount, discount,
                        ' quantity, quantityfree, disfornet, discountrs). The walk below therefore
                        ' reads them without the "2" suffix used in the credit-note walk.
                        If lcrall = True Then
                            str1 = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from debitdetail where creditno in (select creditno from debit where creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                            dtCrDetail = pmsFillTable(str1, asCon)
                        ElseIf lcr = True Then
                            str1 = "select 0 as disfornet,0 as discountrs,amount,discount,taxtype,quantity,quantityfree,rate1 as rate,rate1,rate2,discountper,mrp,orgrate,status,scheme from debitdetail where creditno in (select distinct debit.creditno from ((debit left join debitdetail on debit.creditno=debitdetail.creditno) left join purchase on debitdetail.retinvno=purchase.sno)left join party on debit.pcode=party.pcode  where iif((party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',purchase.gross >" & dblUnregLimit & ",party.bstno <> '') and   creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 IN (select pno1 from product where iif(isnull(prodpack) or prodpack='Blank','',prodpack)='" & strProdPack & "' and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strExempt & " " & strNil & " " & strNonGst & "  or product.gstProdCategory is null )) "
                            dtCrDetail = pmsFillTable(str1, asCon)
                        End If
                        colno = colbase
                        colstart = 1
                        colcur = colstart
                        If lcr = True Or lcrall = True Then
                            dblTotAmount = 0
                            dblTotDiscount = 0
                            detIdx = 0
                            ' Debit-note lines go through the same rate override and component
                            ' walk as credit-note lines and are also subtracted. Because no
                            ' purchase lines were added for this pack, its tax and taxable values
                            ' come out negative. For example, one 18% IGST debit line on 500
                            ' leaves IGST at -90.00 and taxable value at -500.00.
                            For detIdx = 0 To dtCrDetail.Rows.Count - 1
                                AsAmount = CDbl(dtCrDetail.Rows(detIdx)("amount"))
                                AsDiscount = CDbl(dtCrDetail.Rows(detIdx)("discount"))
                                totaltax = 0
                                taxpName = CStr(dtCrDetail.Rows(detIdx)("taxtype"))
                                qty = CDbl(dtCrDetail.Rows(detIdx)("quantity"))
                                frqty = CDbl(dtCrDetail.Rows(detIdx)("quantityfree"))
                                srate = CDbl(dtCrDetail.Rows(detIdx)("rate1"))
                                dblDisPer = CDbl(dtCrDetail.Rows(detIdx)("discountper"))
                                Asmrp = CDbl(dtCrDetail.Rows(detIdx)("mrp"))
                                ' disfornet and discountrs are selected as constant 0, so no extra
                                ' discount is added for debit lines.
                                dblDisForNet = CDbl(dtCrDetail.Rows(detIdx)("disfornet") + dtCrDetail.Rows(detIdx)("discountrs"))
                                AStaxplanstr = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxpName)), "'", "''") & "' order by orderby", asCon)
                                dblorgrate = 0
                                If Not IsDBNull(dtCrDetail.Rows(detIdx)("orgrate")) Then
                                    dblorgrate = Val(dtCrDetail.Rows(detIdx)("orgrate"))
                                End If
                                srate = MR_GetSaleRate(dblorgrate, CDbl(dtCrDetail.Rows(detIdx)("rate")), AStaxplanstr)
                                If dtCrDetail.Rows(detIdx)("status") = "F" Or dtCrDetail.Rows(detIdx)("status") = "B" Or dtCrDetail.Rows(detIdx)("status") = "E" Then
                                    schemeStr = dtCrDetail.Rows(detIdx)("scheme")
                                    If schemeStr = "" Or InStr(CStr(schemeStr), "+") = 0 Then
                                        dblSchemeAmt = dtCrDetail.Rows(detIdx)("rate1") * dtCrDetail.Rows(detIdx)("quantity")
                                    Else
                                        plusPos = InStr(CStr(schemeStr), "+")
                                        schemeLen = Len(LTrim(RTrim(CStr(schemeStr))))
                                        schemeQty = Val(Mid(CStr(schemeStr), 1, CInt(plusPos - 1)))
                                        schemeFree = Val(Mid(CStr(schemeStr), CInt(plusPos + 1), CInt(schemeLen)))
                                        schemeTotal = schemeQty + schemeFree
                                        dblSchemeAmt = 0
                                        If schemeTotal > 0 Then
                                            dblSchemeAmt = schemeQty * dtCrDetail.Rows(detIdx)("rate1") / schemeTotal * dtCrDetail.Rows(detIdx)("quantity")
                                        End If
                                    End If
                                    srate = dblSchemeAmt / dtCrDetail.Rows(detIdx)("quantity")
                                ElseIf dtCrDetail.Rows(detIdx)("status") = "P" Then
                                    srate = dtCrDetail.Rows(detIdx)("rate2") - dtCrDetail.Rows(detIdx)("rate1")
                                End If
                                dblcalamt = 0
                                dblTaxableBase = 0
                                asEditTax = 0
                                asEditTaxAmt = 0
                                asTaxBasic = 0
                                asTaxp1 = 0
                                totaltax = 0
                                dblCalcAmt = 0
                                dblTaxPrev = 0
                                taxIdx = 0
                                dblTaxableBase = 0
                                asEditTax = 0
                                asEditTaxAmt = 0
                                asTaxBasic = 0
                                asTaxp1 = 0
                                asAftertaxp1 = 0
                                totaltax = 0
                                dblCalcAmt = 0
                                dblTaxPrev = 0
                                sumr2 = 0
                                For taxIdx = 0 To Val(AStaxplanstr.Rows.Count - 1)
                                    sumr1 = 0
                                    dblTaxPrev += asTaxp1
                                    asTaxSur = CDbl(AStaxplanstr.Rows(taxIdx)("taxsur"))
                                    asBeforeAfterSur = CDbl(AStaxplanstr.Rows(taxIdx)("afterbefore"))
                                    asTaxonRate = CDbl(AStaxplanstr.Rows(taxIdx)("taxonrate"))
                                    asTaxonFree = CDbl(AStaxplanstr.Rows(taxIdx)("taxonfree"))
                                    asCalculateOn = CDbl(AStaxplanstr.Rows(taxIdx)("calculateon"))
                                    asLessPerOnAmt = CDbl(AStaxplanstr.Rows(taxIdx)("lessperonamt"))
                                    If asTaxonRate = 1 Then
                                        If asTaxonFree = 0 Then
                                            dblCalcAmt = srate * qty
                                            dblGross = srate * qty
                                        Else
                                            If Not blnSkipTaxOnFree Then
                                                dblCalcAmt = srate * (qty + frqty)
                                                dblGross = srate * (qty + frqty)
                                            Else
                                                dblCalcAmt = srate * qty
                                                dblGross = srate * qty
                                            End If
                                        End If
                                        If dblFixedDiscount > 0 Then
                                            AsDiscount = dblFixedDiscount
                                        Else
                                            AsDiscount = CDbl(Format(dblGross * dblDisPer / 100, "##########0.00"))
                                        End If
                                        If dblDisForNet > 0 Then
                                            AsDiscount += dblDisForNet
                                        End If
                                    ElseIf asTaxonRate = 2 Then
                                        If asTaxonFree = 0 Then
                                            dblCalcAmt = Asmrp * qty
                                        ElseIf blnSkipTaxOnFree Then
                                            dblCalcAmt = Asmrp * qty
                                        Else
                                            dblCalcAmt = Asmrp * (qty + frqty)
                                        End If
                                        AsDiscount = 0
                                    ElseIf asTaxonRate = 3 Then
                                        If asTaxonFree = 0 Then
                                            dblCalcAmt = 100 / (100 + Val(AStaxplanstr.Rows(taxIdx)("percent"))) * Asmrp * qty
                                        ElseIf blnSkipTaxOnFree Then
                                            dblCalcAmt = 100 / (100 + Val(AStaxplanstr.Rows(taxIdx)("percent"))) * Asmrp * qty
                                        Else
                                            dblCalcAmt = 100 / (100 + Val(AStaxplanstr.Rows(taxIdx)("percent"))) * Asmrp * (qty + frqty)
                                        End If
                                        AsDiscount = 0
                                    End If
                                    If asCalculateOn = 2 Then
                                        dblCalcAmt = dblCalcAmt
                                    Else
                                        dblCalcAmt += asTaxp1
                                    End If
                                    If asLessPerOnAmt <> 0 Then
                                        dblCalcAmt -= dblCalcAmt * asLessPerOnAmt / 100
                                    End If
                                    If addrate <> 0 Then
                                        dblCalcAmt += addrate * qty
                                    End If
                                    If dsprcnt > 0 Then
                                        AsDiscount -= AsDiscount * dsprcnt / 100
                                    End If
                                    dblTaxAmt = 0
                                    dblRunAmt = dblCalcAmt
                                    asTaxBasic = dblRunAmt
                                    If Val(AStaxplanstr.Rows(taxIdx)("percent")) >= 0 Then
                                        If AStaxplanstr.Rows(taxIdx)("taxsur") = 2 Then
                                            If asCalculateOn = 2 Then
                                                asTaxBasic = asAftertaxp1
                                            Else
                                                asTaxBasic = totaltax
                                            End If
                                        End If
                                        If AStaxplanstr.Rows(taxIdx)("afterbefore") = 1 Then
                                            If AStaxplanstr.Rows(taxIdx)("taxsur") = 3 Then
                                                asSur3 = totaltax - asSur3 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                asSurTotal = asSurTotal + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                dblRunAmt = dblRunAmt - (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                            Else
                                                totaltax = totaltax - asSur3 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                asTaxp1 = asTaxp1 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                dblTaxAmt = (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                dblRunAmt = dblRunAmt + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                dblTaxableBase = asTaxBasic - AsDiscount
                                            End If
                                        Else
                                            If AStaxplanstr.Rows(taxIdx)("taxsur") = 3 Then
                                                asSur3 = totaltax - asSur3 + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                asSurTotal = asSurTotal + (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                dblRunAmt = dblRunAmt - (asTaxBasic - AsDiscount) * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                            Else
                                                totaltax = totaltax - asSur3 + asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                asTaxp1 = asTaxp1 + asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                dblTaxAmt = asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                dblRunAmt = dblRunAmt + asTaxBasic * AStaxplanstr.Rows(taxIdx)("percent") / 100
                                                dblTaxableBase = asTaxBasic
                                            End If
                                        End If
                                        If asAftertaxp1 = 0 Then
                                            asAftertaxp1 = asTaxp1
                                        End If
                                        If AStaxplanstr.Rows(taxIdx)("taxsur") = 1 Then
                                            asTaxBasic = dblRunAmt
                                        ElseIf AStaxplanstr.Rows(taxIdx)("taxsur") = 3 Then
                                            asTaxBasic = dblRunAmt
                                        End If
                                        asTaxInQty = 0
                                        asTaxInQty = CInt(IIf(IsDBNull(AStaxplanstr.Rows(taxIdx)("TAXINQTY")), 0, AStaxplanstr.Rows(taxIdx)("TAXINQTY")))
                                        If asTaxInQty > 0 Then
                                            dblTaxAmt = 0
                                            dblTaxAmt = qty * AStaxplanstr.Rows(taxIdx)("TAXINQTY")
                                        End If
                                        colidx = 0
                                        iarrcounter = 1
                                        partyIdx = 0
                                        For partyIdx = 0 To dtperwise.Rows.Count - 1
                                            If AStaxplanstr.Rows(taxIdx)("tx") = dtperwise.Rows(partyIdx)("pname") Then
                                                If Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 0 And AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString() <> "" Then
                                                    dblCgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    totCgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 1 Then
                                                    dblSgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    totSgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 2 Then
                                                    dblIgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    totIgst -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 4 Then
                                                    dbcess -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                    totCess -= CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                End If
                                                arrTax(iarrcounter) = Val(arrTax(iarrcounter)) + CDbl(Format(Val(dblTaxAmt), "########0.00"))
                                                If Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 0 And AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString() <> "" Then
                                                    dblTaxable -= 0
                                                ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 2 Then
                                                    dblTaxable -= Val(dblTaxableBase)
                                                ElseIf Val(AStaxplanstr.Rows(taxIdx)("GSTTYPE").ToString()) = 4 Then
                                                    dblTaxable -= 0
                                                Else
                                                    dblTaxable -= Val(dblTaxableBase)
                                                End If
                                            End If
                                            iarrcounter = iarrcounter + 1
                                        Next
                                    End If
                                Next
                            Next
                        End If
                        ' Same column layout as purchase rows. The grand totals below take these
                        ' negative amounts as they are, so debit-only packs lower the period
                        ' totals.
                        dr(5) = Format(Val(dblIgst), "########0.00")
                        dr(6) = Format(Val(dblCgst), "########0.00")
                        dr(8) = Format(Val(dbcess), "########0.00")
                        dr(7) = Format(Val(dblSgst), "########0.00")
                        dr(3) = Format(Val(dblTaxable), "########0.00")
                        dblTotalTaxable += Val(dblTaxable)
                        dblGrandTotal += Val(dblTaxable) + Val(dblIgst) + Val(dblCgst) + Val(dblSgst) + Val(dbcess)
                        dblTotalTaxable2 += dblTaxable
                        dblTotalOther += dblOtherAmt
                        dblTaxable = 0
                        dblOtherAmt = 0
                        dtMain.Rows.Add(dr)
                        rowno = rowno + 1
                    End If
                End If
            End If
        Next
        cnt = 0
        ' Counts the distinct values in the column named "Summary For HSN(12)" across all rows of
        ' dtMain, including the rows it already held, and writes that count less three into row 1,
        ' column 0. For example, 15 distinct values give 12. Rows that share a value count once.
        dtDistinct = dtMain.DefaultView.ToTable(True, New String() {"Summary For HSN(12)"})
        cnt = dtDistinct.Rows.Count
        dtMain.Rows(1)(0) = cnt - 3
        ' Row 1 receives the period totals in the same columns as the pack rows: taxable value in
        ' 3, IGST in 5, CGST in 6, SGST in 7 and cess in 8. If dtMain has no row at index 1, On
        ' Error Resume Next skips these assignments and no totals are written.
        dtMain.Rows(1)(3) = Format(dblTotalTaxable, "#######0.00")
        dtMain.Rows(1)(7) = Format(totSgst, "#######0.00")
        dtMain.Rows(1)(5) = Format(totIgst, "#######0.00")
        dtMain.Rows(1)(6) = Format(totCgst, "#######0.00")
        dtMain.Rows(1)(8) = Format(totCess, "#######0.00")
    End Sub


End Module
