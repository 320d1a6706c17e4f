' Builds one summary row per product pack from purchase and/or transfer-in lines dated within the
' range held in JK_ModCommonForAll, and adds each row to the caller's DataTable. An optional
' selection form picks the sources and the date column. The date range is then narrowed in stages:
' tax accounts used in the range, product numbers used in the range, and the distinct packs of
' those products, deduplicated through the shared temp table. For each pack, the code sums
' quantities, recomputes every line's tax through its tax plan rows, and splits the tax into four
' columns by the GSTTYPE of the matching tax account. Grand totals and a distinct-value count are
' finally written into the second row of the caller's table. On Error Resume Next is active
' throughout, so any failing statement is skipped and the run continues with the next one.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Appends rows to dtMain and overwrites its row index 1. dtMain must therefore already hold at
    ''' least two rows, columns 0 to 9, and a column named "Summary For HSN(13)". FromDate and
    ''' ToDate are replaced from JK_ModCommonForAll before use. When useCusParty is True, ssno1 and
    ''' ssno2 are also replaced by the form's choices, so the caller's values matter only when the
    ''' form is skipped.
    ''' </summary>
    Private Sub MR_PrepairDataTablePURGSTR7(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0)
        ' With errors resumed, a failed query or a missing row or column does not stop the method.
        ' The statement is skipped, and later code works with whatever values the variables still
        ' hold, for example an empty table or the previous loop's amounts.
        On Error Resume Next
        Dim dtData1 As New DataTable
        Dim dtData1a As New DataTable
        Dim dtData1c As New DataTable
        Dim dtSaleRate As New DataTable
        Dim dtPurSum As New DataTable
        Dim dRow As DataRow
        Dim dtData2 As New DataTable
        Dim dtData2a As New DataTable
        Dim dtData3 As New DataTable
        Dim dtData3a As New DataTable
        Dim dtData4 As New DataTable
        Dim dtData5 As New DataTable
        Dim sumTaxAmt, srate, orgrate As Double
        Dim tranType, rowcount, i As Integer
        Dim strsql, strsql1, selText1, selWidth1, selFlag1, orderText, selText2, selWidth2, selFlag2, purInvField, trfInvField, purDateField, trfDateField As String
        Dim taxplandata As New DataTable
        Dim dtTaxplanStructure As New DataTable
        Dim dtparty As New DataTable
        Dim dtCompany As New DataTable

        taxplandata = pmsFillTable("Select * from taxplan", asCon)
        dtTaxplanStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)

        Dim noTaxOnFree As Boolean
        Dim totalValue, totalTaxable, sumTaxable, sumOther, taxOnAmt, taxAmt, baseAmt, extraPerQty, taxSur, afterBefore, lessPer, calculateOn, taxOnFree, taxOnRate, fixedDiscount, sumTotal, sumDisc, sumFreeAmt, qty, runAmt, cumTax, taxAccum, taxBase, firstTax, surAccum, surTax, discount, discLessPer, mrp, extraDiscount, grossAmt, resetAmt, otherAmt, tmpAmt1, tmpAmt2, curTax, sumAmt1, sumAmt2, lineAmount, freeQty, discPer, sumQty, taxSum, sumFreeQty, sumReplQty, totQtyAll, totFreeAll, totReplAll, totAmtAll, totDiscAll, totFreeAmtAll As Double
        Dim taxIdx, rowNo, taxFound, curCol, colStep, curStep, firstCol, cntA, cntB, taxCount, lineCount As Integer
        Dim accSql, accList, pnoSql, taxName As String
        Dim extraArr1(), taxAmtArr(), taxAmtArr2(), assValArr(), assValArr2(), extraArr2(), extraArr3(), netAmtArr(), netAmtArr2(), extraArr4(), extraArr5(), extraArr6(), extraArr7(), extraArr8(), extraArr9(), extraArr10(), extraArr11(), extraArr12(), extraArr13(), extraArr14() As Object
        Dim blankText As String = ""

        ' Whatever dates the caller passed are discarded. P_Dt1 and P_Dt2 are the bounds for the
        ' account, product, pack, sum, name and gross queries.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2

        Dim otherVal, taxableVal, rowTax2, rowTax0, rowTax1, totTax2, totTax0, totTax1, totTax4, rowTax4 As Double
        Dim prodPack As String
        Dim packSql As String
        Dim totQty, totQty2 As Double
        Dim dtDetail As New DataTable
        Dim dtTaxAcc As New DataTable
        Dim dtTax As New DataTable

        lineCount = 0
        taxCount = 0
        ' Purchases only is the default. It stays in force when the form is skipped, and also when
        ' neither box in the form's first grid is ticked, because the If chain below then assigns
        ' nothing.
        tranType = 1

        ' "Select All" with width and flag values configures the two selection lists. The code
        ' afterwards reads the ticks back from JK_FrmCusparty.DataGridView1 (source) and
        ' DataGridView2 (number/date basis).
        If useCusParty Then
            strsql1 = "|SL|PURCHASE,TRANSFERIN"
            selText1 = "Select All"
            selWidth1 = "1000"
            selFlag1 = "1"
            orderText = "BY RECEIVING NO AND RECEIVING DATE,BY INVOICE NO AND INVOICE DATE "
            selText2 = "Select All"
            selWidth2 = "2500"
            selFlag2 = "1"
            JK_LoadCusparty(strsql1, 1, selText1, selWidth1, selFlag1, 1, asCon, 0, "", "", orderText, 1, selText2, selWidth2, selFlag2, 2, asCon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
            ' If the form reports JK_Close, the method leaves before any query runs, so dtMain is
            ' left exactly as the caller gave it.
            If JK_FrmCusparty.JK_Close Then
                Exit Sub
            End If
            ' Row 0 of the first grid is read as purchase and row 1 as transfer-in, matching the
            ' order in strsql1. Both ticked gives 3, which means both sources are combined
            ' everywhere below with UNION or by adding both sums.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                tranType = 3
            ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                tranType = 1
            ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                tranType = 2
            End If
            ' The two rows of the second grid set ssno1 and ssno2 independently. Both may end up
            ' 1, and then ssno1 takes priority in the field selection below.
            If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
                ssno1 = 1
            Else
                ssno1 = 0
            End If
            If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                ssno2 = 1
            Else
                ssno2 = 0
            End If
            ' The form is closed only after both grids have been read, because the checks above
            ' depend on its controls.
            JK_FrmCusparty.Close()
        Else
            tranType = 1
        End If

        purInvField = ""
        trfInvField = ""
        purDateField = ""
        trfDateField = ""
        ' Only the date fields are used by the queries in this method. ssno1 gives sdate for both
        ' sources, ssno2 gives invdate, and otherwise sdate is used. For example, ssno1=0 and
        ' ssno2=1 filters purchases on purchase.invdate.
        If ssno1 = 1 Then
            purInvField = "purchase.sno AS invno"
            trfInvField = "transferin.sno AS invno"
            purDateField = "purchase.sdate"
            trfDateField = "transferin.sdate"
        ElseIf ssno2 = 1 Then
            purInvField = "purchase.invno"
            trfInvField = "transferin.nvno"
            purDateField = "purchase.invdate"
            trfDateField = "transferin.invdate"
        Else
            purInvField = "purchase.invno"
            trfInvField = "transferin.nvno"
            purDateField = "purchase.sdate"
            trfDateField = "transferin.sdate"
        End If

        accSql = ""
        Dim accLoop, detRow, taxRow, accRow As Integer
        Dim dtAcc As New DataTable
        If tranType = 1 Then
            ' The backslash makes the slash literal whatever the machine's date separator is. This
            ' yields an Access #month/day/year# literal, which is the order Jet reads
            ' unambiguously, so day and month are not swapped.
            accSql = "select distinct taxplan.account as acc_cd from (PURCHASE inner join PURCHASEDETAIL on PURCHASE.SNO=PURCHASEDETAIL.Sno) inner join taxplan on PURCHASEDETAIL.taxper=taxplan.taxname where " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
        ElseIf tranType = 2 Then
            accSql = "select distinct taxplan.account as acc_cd from (transferIN inner join transferINdetail on transferIN.Sno=transferINdetail.Sno) inner join taxplan on transferINdetail.taxper=taxplan.taxname where " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
        ElseIf tranType = 3 Then
            ' Plain UNION removes duplicates, so an account used by both purchases and transfers
            ' appears once in dtAcc.
            strsql = "select distinct taxplan.account as acc_cd from (PURCHASE inner join PURCHASEDETAIL on PURCHASE.Sno=PURCHASEDETAIL.Sno) inner join taxplan on PURCHASEDETAIL.taxper=taxplan.taxname where " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            strsql1 = "select distinct taxplan.account as acc_cd from (transferIN inner join transferINdetail on transferIN.Sno=transferINdetail.Sno) inner join taxplan on transferINdetail.taxper=taxplan.taxname where " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            accSql = strsql & " UNION " & strsql1
        End If
        dtAcc = pmsFillTable(accSql, asCon)

        accList = ""
        Dim dtPno As DataTable
        Dim pnoList As String
        Dim dtPack, dtTrfSum, dtTemp, dtProdName, dtGross, dtDistinct As DataTable
        ' The account codes are joined without quotes into an IN list. For example, accounts 101
        ' and 205 give "101,205", so the codes are treated as numbers in the party query below.
        For i = 0 To dtAcc.Rows.Count - 1
            If accList = "" Then
                accList = CStr(dtAcc.Rows(i)("acc_cd"))
            Else
                accList = accList & "," & CStr(dtAcc.Rows(i)("acc_cd"))
            End If
        Next

        ' No tax account in the range means no transaction to report. A message is shown, no row
        ' is added, and row 1 of dtMain is not changed.
        If accList = "" Then
            MsgBox("No Transaction Exist", MsgBoxStyle.OkOnly)
        Else
            ' Only parties of accounttype 20 among the used accounts are counted. The count is
            ' tripled to size the per-account arrays below.
            dtTaxAcc = pmsFillTable("select count(*) as qq from party where accounttype=20 and pcode in (" & accList & ")", asCon)
            taxCount = CInt(dtTaxAcc.Rows(0)("qq"))
            taxCount = taxCount * 3
            dtTaxAcc.Dispose()
            ' The pcode ordering fixes which array slot belongs to which account. The n-th row
            ' here is slot n, counting from 1, in every loop that walks dtTaxAcc.
            dtTaxAcc = pmsFillTable("select party.* from party where accounttype=20 and pcode in (" & accList & ") order by pcode", asCon)
            totQty = 0
            totQty2 = 0
            totQtyAll = 0
            totFreeAll = 0
            totReplAll = 0
            totAmtAll = 0
            totDiscAll = 0
            totFreeAmtAll = 0
            ' Each array gets taxCount+1 elements. With two tax accounts, taxCount is 6 and the
            ' arrays run 0..6, while the loops fill only slots 1 and 2.
            ReDim extraArr1(taxCount)
            ReDim taxAmtArr(taxCount)
            ReDim taxAmtArr2(taxCount)
            ReDim assValArr(taxCount)
            ReDim assValArr2(taxCount)
            ReDim extraArr2(taxCount)
            ReDim extraArr3(taxCount)
            ReDim netAmtArr(taxCount)
            ReDim netAmtArr2(taxCount)
            ReDim extraArr4(taxCount)
            ReDim extraArr5(taxCount)
            ReDim extraArr6(taxCount)
            ReDim extraArr7(taxCount)
            ReDim extraArr8(taxCount)
            ReDim extraArr9(taxCount)
            ReDim extraArr10(taxCount)
            ReDim extraArr11(taxCount)
            ReDim extraArr12(taxCount)
            ReDim extraArr13(taxCount)
            ReDim extraArr14(taxCount)
            rowNo = 1
            totTax1 = 0
            totTax4 = 0
            totTax2 = 0
            totTax0 = 0
            totalValue = 0
            totalTaxable = 0
            rowTax2 = 0
            rowTax0 = 0
            rowTax1 = 0
            rowTax4 = 0
            dtPno = New DataTable
            dtPack = New DataTable
            dtTrfSum = New DataTable
            dtTemp = New DataTable
            dtProdName = New DataTable
            dtGross = New DataTable
            pnoSql = ""
            ' The product numbers come from detail lines whose header falls in the range. For
            ' tranType 3, UNION merges purchase and transfer products without duplicates.
            If tranType = 1 Then
                pnoSql = "select pno1 from PURCHASEDETAIL where sno in (select PURCHASE.sno from PURCHASE where " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            ElseIf tranType = 2 Then
                pnoSql = "select pno1 from transferINdetail where sno in (select transferIN.sno from transferin where " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            ElseIf tranType = 3 Then
                pnoSql = "select pno1 from PURCHASEDETAIL where sno in (select PURCHASE.sno from PURCHASE where " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) Union select pno1 from transferINdetail where sno in (select transferIN.sno from transferin where " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) "
            End If
            pnoList = ""
            dtPno = pmsFillTable(pnoSql, asCon)
            For i = 0 To dtPno.Rows.Count - 1
                If pnoList = "" Then
                    pnoList = CStr(dtPno.Rows(i)("pno1"))
                Else
                    pnoList = pnoList & "," & dtPno.Rows(i)("pno1")
                End If
            Next
            ' An empty list would leave "in ()", which is invalid SQL. A "0" placeholder keeps the
            ' pack query valid and matches no product numbered otherwise.
            If pnoList = "" Then
                pnoList = "0"
            End If
            ' Only products whose gstProdCategory is 0, 1 or null are kept. A null or empty pack
            ' is reported as the text "Blank" so that it survives the round trip through temp.
            strsql = "SELECT  iif(isnull(product.ProdPack) or product.ProdPack ='','Blank',product.ProdPack ) as ProdPack  FROM product where product.pno1 in (" & pnoList & ") and (product.gstProdCategory=1 or product.gstProdCategory=0  or isnull(product.gstProdCategory) ) order by ProdPack "
            dtPack = pmsFillTable(strsql, asCon)
            strsql = ""
            ' The shared temp table is emptied before use. Anything another routine left in it is
            ' lost, and its dstring1 column is overwritten.
            strsql = "delete * from temp"
            dtTemp = pmsFillTable(strsql, asCon)
            For i = 0 To dtPack.Rows.Count - 1
                ' Single quotes in the pack are doubled so that a pack containing an apostrophe
                ' still forms a valid literal in the insert.
                strsql = "insert into temp(dstring1) values('" & Replace(dtPack.Rows(i)("ProdPack").ToString(), "'", "''") & "')"
                dtTemp = pmsFillTable(strsql, asCon)
            Next
            ' Selecting distinct values from temp collapses the one-row-per-product pack list into
            ' one row per pack, in alphabetical order.
            strsql = "select distinct dstring1 as ProdPack from temp order by dstring1"
            dtPack = pmsFillTable(strsql, asCon)
            resetAmt = 0
            ' Each pack is processed independently. The row-level tax buckets and the quantity and
            ' amount sums are cleared at the start, while the tot* variables keep accumulating for
            ' the totals row.
            For i = 0 To dtPack.Rows.Count - 1
                rowTax2 = 0
                rowTax0 = 0
                rowTax1 = 0
                rowTax4 = 0
                ' "Blank" is turned back into an empty pack. This is the value used to build the
                ' pack filter in every per-pack query.
                prodPack = IIf(dtPack.Rows(i)("ProdPack") = "Blank", "", dtPack.Rows(i)("ProdPack"))
                packSql = Replace(prodPack, "'", "''")
                ' For the blank pack, products whose pack is null are matched as well.
                If prodPack = "" Then packSql = "' or prodpack is null or prodpack='"
                sumQty = 0
                sumFreeQty = 0
                sumReplQty = 0
                sumTotal = 0
                sumDisc = 0
                sumFreeAmt = 0
                ' Slots 1..N of the per-pack arrays are cleared here. taxAmtArr2, assValArr2 and
                ' netAmtArr2 are not cleared, so they keep adding across all packs.
                taxIdx = 1
                If dtTaxAcc.Rows.Count > 0 Then
                    For accLoop = 0 To dtTaxAcc.Rows.Count - 1
                        taxAmtArr(taxIdx) = 0
                        assValArr(taxIdx) = 0
                        netAmtArr(taxIdx) = 0
                        taxSum = 0
                        taxIdx = taxIdx + 1
                    Next
                End If
                ' For combined sources, the purchase sums and the transfer sums are each added
                ' into the same running figures. Each figure is therefore the total over both
                ' tables.
                If tranType = 3 Then
                    dtPurSum = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*NETrate) as esssfree from PURCHASEDETAIL where sno in (select purchase.sno from PURCHASE where " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where prodpack='" & packSql & "')", asCon)
                    ' A SUM over no rows returns null, which ToString turns into an empty string.
                    ' Val of that is 0, so a source with no lines for this pack adds nothing.
                    If Not IsDBNull(dtPurSum.Rows(0)("ss").ToString()) Then
                        sumQty += Val(dtPurSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("ssfree").ToString()) Then
                        sumFreeQty += Val(dtPurSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("ssrepl").ToString()) Then
                        sumReplQty += Val(dtPurSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("SSS").ToString()) Then
                        sumTotal += Val(dtPurSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("sssdis").ToString()) Then
                        sumDisc += Val(dtPurSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("esssfree").ToString()) Then
                        sumFreeAmt += Val(dtPurSum.Rows(0)("esssfree").ToString())
                    End If
                    dtTrfSum = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*NETrate) as esssfree from transferINdetail where sno in (select transferIN.sno from transferIN where " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where prodpack='" & packSql & "')", asCon)
                    If Not IsDBNull(dtTrfSum.Rows(0)("ss").ToString()) Then
                        sumQty += Val(dtTrfSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssfree").ToString()) Then
                        sumFreeQty += Val(dtTrfSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssrepl").ToString()) Then
                        sumReplQty += Val(dtTrfSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("SSS").ToString()) Then
                        sumTotal += Val(dtTrfSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("sssdis").ToString()) Then
                        sumDisc += Val(dtTrfSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("esssfree").ToString()) Then
                        sumFreeAmt += Val(dtTrfSum.Rows(0)("esssfree").ToString())
                    End If
                ElseIf tranType = 1 Then
                    dtPurSum = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*NETrate) as esssfree from PURCHASEDETAIL where sno in (select purchase.sno from PURCHASE where " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where prodpack='" & packSql & "')", asCon)
                    If Not IsDBNull(dtPurSum.Rows(0)("ss").ToString()) Then
                        sumQty += Val(dtPurSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("ssfree").ToString()) Then
                        sumFreeQty += Val(dtPurSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("ssrepl").ToString()) Then
                        sumReplQty += Val(dtPurSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("SSS").ToString()) Then
                        sumTotal += Val(dtPurSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("sssdis").ToString()) Then
                        sumDisc += Val(dtPurSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtPurSum.Rows(0)("esssfree").ToString()) Then
                        sumFreeAmt += Val(dtPurSum.Rows(0)("esssfree").ToString())
                    End If
                ElseIf tranType = 2 Then
                    dtTrfSum = pmsFillTable("select sum(qtybilled) as ss,sum(qtyfree) as ssfree,sum(qtyrepl) as ssrepl,sum(total) as sss,sum(discountamount) as sssdis,sum(qtyfree*NETrate) as esssfree from transferINdetail where sno in (select transferIN.sno from transferin where " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) and pno1 in (select pno1 from product where prodpack='" & packSql & "') ", asCon)
                    If Not IsDBNull(dtTrfSum.Rows(0)("ss").ToString()) Then
                        sumQty += Val(dtTrfSum.Rows(0)("ss").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssfree").ToString()) Then
                        sumFreeQty += Val(dtTrfSum.Rows(0)("ssfree").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("ssrepl").ToString()) Then
                        sumReplQty += Val(dtTrfSum.Rows(0)("ssrepl").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("SSS").ToString()) Then
                        sumTotal += Val(dtTrfSum.Rows(0)("SSS").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("sssdis").ToString()) Then
                        sumDisc += Val(dtTrfSum.Rows(0)("sssdis").ToString())
                    End If
                    If Not IsDBNull(dtTrfSum.Rows(0)("esssfree").ToString()) Then
                        sumFreeAmt += Val(dtTrfSum.Rows(0)("esssfree").ToString())
                    End If
                End If

                ' A pack is reported only if billed, free or replacement quantity is positive. A
                ' pack whose lines all have zero or negative quantities gets no row, and its taxes
                ' are never computed.
                If sumQty > 0 Or sumFreeQty > 0 Or sumReplQty > 0 Then
                    dRow = dtMain.NewRow()
                    ' Column 0 carries the pack text, with "Blank" shown as empty.
                    dRow(0) = If(dtPack.Rows(i)("ProdPack").ToString() = "Blank", "", dtPack.Rows(i)("ProdPack"))
                    If tranType = 3 Then
                        ' Access LAST picks one product name and unit per source. With UNION ALL,
                        ' the combined query returns one row per source, and only Rows(0), the
                        ' purchase side, is read below.
                        strsql = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((PURCHASE left join PURCHASEDETAIL on PURCHASE.Sno=PURCHASEDETAIL.Sno) LEFT JOIN product ON PURCHASEDETAIL.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and PURCHASEDETAIL.pno1 in (select pno1 from product where prodpack='" & packSql & "' ) "
                        strsql1 = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferIN left join transferINdetail on transferIN.Sno=transferINdetail.Sno) LEFT JOIN product ON transferINdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferINdetail.pno1 in (select pno1 from product where prodpack='" & packSql & "' ) "
                        strsql = strsql & " UNION ALL " & strsql1
                    ElseIf tranType = 1 Then
                        strsql = "select last(pname) as ProductName,last([unit].unitname) as unitname from  ((PURCHASE left join PURCHASEDETAIL on PURCHASE.Sno=PURCHASEDETAIL.Sno) LEFT JOIN product ON PURCHASEDETAIL.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and PURCHASEDETAIL.pno1 in (select pno1 from product where prodpack='" & packSql & "' ) "
                    ElseIf tranType = 2 Then
                        strsql = "select last(pname) as ProductName,last([unit].unitname) as unitname from ((transferIN left join transferINdetail on transferIN.Sno=transferINdetail.Sno) LEFT JOIN product ON transferINdetail.pno1 = product.pno1) left join [unit] on product.unit=[unit].unitno where " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and transferINdetail.pno1 in (select pno1 from product where prodpack='" & packSql & "' ) "
                    End If
                    dtProdName = pmsFillTable(strsql, asCon)
                    If tranType = 3 Then
                        strsql = "SELECT  sum(PURCHASEDETAIL.netamount) AS gross from (PURCHASE left join PURCHASEDETAIL on PURCHASE.Sno=PURCHASEDETAIL.Sno) where pno1 in (select pno1 from product where prodpack='" & packSql & "' ) and " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        strsql1 = "SELECT  sum(transferINdetail.netamount) AS gross from (transferIN left join transferINdetail on transferIN.Sno=transferINdetail.Sno) where pno1 in (select pno1 from product where prodpack='" & packSql & "' ) and " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                        strsql = "Select sum(gross) as gross from ( " & strsql & " UNION ALL " & strsql1 & " )"
                    ElseIf tranType = 1 Then
                        strsql = "SELECT  sum(PURCHASEDETAIL.netamount) AS gross from (PURCHASE left join PURCHASEDETAIL on PURCHASE.Sno=PURCHASEDETAIL.Sno) where pno1 in (select pno1 from product where prodpack='" & packSql & "' ) and " & purDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    ElseIf tranType = 2 Then
                        strsql = "SELECT  sum(transferINdetail.netamount) AS gross from (transferIN left join transferINdetail on transferIN.Sno=transferINdetail.Sno) where pno1 in (select pno1 from product where prodpack='" & packSql & "' ) and " & trfDateField & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                    End If
                    dtGross = pmsFillTable(strsql, asCon)
                    If dtPack.Rows(i)("ProdPack").ToString() = "Blank" Then
                        ' A name is shown only for the blank pack, with *, (, ) and / removed. For
                        ' example, "Oil (5L)*" becomes "Oil 5L".
                        dRow(1) = dtProdName.Rows(0)("ProductName").ToString().Replace("*", "").Replace("(", "").Replace(")", "").Replace("/", "")
                    Else
                        dRow(1) = ""
                    End If
                    dRow(2) = MR_findstr(dtProdName.Rows(0)("unitname").ToString())
                    ' Billed quantity is shown with one decimal, so 12.345 becomes "12.3" and 7
                    ' becomes "7.0". Zero or negative quantity shows 0 and does not add to totQty.
                    If sumQty > 0 Then
                        If Not Int(sumQty) - sumQty = 0 Then
                            sumQty = Val(sumQty)
                        End If
                        dRow(3) = Format(sumQty, "########0.0")
                        totQty += sumQty
                    Else
                        dRow(3) = 0
                    End If
                    cntA = 0
                    cntB = 0
                    firstCol = 7
                    curTax = 0
                    taxSum = 0
                    If tranType = 3 Then
                        ' The range here comes from the cdt1 and cdt2 strings rather than from
                        ' FromDate and ToDate. Characters 4–5, 1–2 and 7–10 are rearranged into
                        ' month-day-year. These lines match the summed lines only when both date
                        ' pairs describe the same range and the same date column.
                        strsql = "select total AS amount,discountamount AS discount,taxper,qtybilled AS quantity,qtyfree AS freequantity,purchaserate AS rate,discountper,mrp,0 as orgrate from Purchasedetail where sno in (select Purchase.sno from Purchase where " & purDateField & " between #" & Mid(JK_ModCommonForAll.cdt1, 4, 2) & "-" & Mid(JK_ModCommonForAll.cdt1, 1, 2) & "-" & Mid(JK_ModCommonForAll.cdt1, 7, 4) & "# and #" & Mid(JK_ModCommonForAll.cdt2, 4, 2) & "-" & Mid(JK_ModCommonForAll.cdt2, 1, 2) & "-" & Mid(JK_ModCommonForAll.cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where prodpack='" & packSql & "') "
                        strsql1 = "select total AS amount,discountamount AS discount,taxper,qtybilled AS quantity,qtyfree AS freequantity,purchaserate AS rate,discountper,mrp,0 as orgrate from transferindetail where sno in (select transferin.sno from transferin where " & trfDateField & " between #" & Mid(JK_ModCommonForAll.cdt1, 4, 2) & "-" & Mid(JK_ModCommonForAll.cdt1, 1, 2) & "-" & Mid(JK_ModCommonForAll.cdt1, 7, 4) & "# and #" & Mid(JK_ModCommonForAll.cdt2, 4, 2) & "-" & Mid(JK_ModCommonForAll.cdt2, 1, 2) & "-" & Mid(JK_ModCommonForAll.cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where prodpack='" & packSql & "') "
                        strsql = strsql & " UNION ALL " & strsql1
                    ElseIf tranType = 1 Then
                        strsql = "select total AS amount,discountamount AS discount,taxper,qtybilled AS quantity,qtyfree AS freequantity,purchaserate AS rate,discountper,mrp,0 as orgrate from Purchasedetail where sno in (select Purchase.sno from Purchase where " & purDateField & " between #" & Mid(JK_ModCommonForAll.cdt1, 4, 2) & "-" & Mid(JK_ModCommonForAll.cdt1, 1, 2) & "-" & Mid(JK_ModCommonForAll.cdt1, 7, 4) & "# and #" & Mid(JK_ModCommonForAll.cdt2, 4, 2) & "-" & Mid(JK_ModCommonForAll.cdt2, 1, 2) & "-" & Mid(JK_ModCommonForAll.cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where prodpack='" & packSql & "') "
                    ElseIf tranType = 2 Then
                        strsql = "select total AS amount,discountamount AS discount,taxper,qtybilled AS quantity,qtyfree AS freequantity,purchaserate AS rate,discountper,mrp,0 as orgrate from transferindetail where sno in (select transferin.sno from transferin where " & trfDateField & " between #" & Mid(JK_ModCommonForAll.cdt1, 4, 2) & "-" & Mid(JK_ModCommonForAll.cdt1, 1, 2) & "-" & Mid(JK_ModCommonForAll.cdt1, 7, 4) & "# and #" & Mid(JK_ModCommonForAll.cdt2, 4, 2) & "-" & Mid(JK_ModCommonForAll.cdt2, 1, 2) & "-" & Mid(JK_ModCommonForAll.cdt2, 7, 4) & "#) and pno1 IN (select pno1 from product where prodpack='" & packSql & "') "
                    End If
                    dtDetail = pmsFillTable(strsql, asCon)
                    sumAmt1 = 0
                    sumAmt2 = 0
                    detRow = 0
                    ' Each detail line is taxed on its own. The per-line results are added into
                    ' the pack's GSTTYPE buckets and into the slots of the accounts they match.
                    For detRow = 0 To dtDetail.Rows.Count - 1
                        lineAmount = dtDetail.Rows(detRow)("amount")
                        discount = dtDetail.Rows(detRow)("discount")
                        cumTax = 0
                        taxName = dtDetail.Rows(detRow)("taxper")
                        qty = dtDetail.Rows(detRow)("quantity")
                        freeQty = dtDetail.Rows(detRow)("freequantity")
                        srate = dtDetail.Rows(detRow)("rate")
                        discPer = dtDetail.Rows(detRow)("discountper")
                        mrp = dtDetail.Rows(detRow)("mrp")
                        ' All tax plan rows for the line's tax name are fetched in orderby
                        ' sequence. That order matters because later rows can compound on the tax
                        ' computed by earlier ones.
                        dtTax = pmsFillTable("select taxplan.*,party.pname as tx, taxplanstructure.GSTTYPE from (taxplan inner join party on  taxplan.account=party.pcode) INNER JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where taxname ='" & Replace(LTrim(RTrim(taxName)), "'", "''") & "' order by orderby", asCon)
                        ' The detail queries always return 0 as orgrate, so 0 is what reaches
                        ' RG_GetSaleRate here.
                        orgrate = 0
                        If Not IsDBNull(dtDetail.Rows(detRow)("orgrate")) Then
                            orgrate = Val(dtDetail.Rows(detRow)("orgrate"))
                        End If
                        ' The rate used for rate-based tax is the value RG_GetSaleRate returns,
                        ' not the stored purchaserate directly.
                        srate = RG_GetSaleRate(asCon, orgrate, dtDetail.Rows(detRow)("rate"), dtTax)
                        ' All compounding state is cleared per line, so each line's chain of taxes
                        ' starts from zero. surAccum and taxableVal are not cleared here and keep
                        ' adding across lines.
                        curTax = 0
                        taxOnAmt = 0
                        tmpAmt2 = 0
                        tmpAmt1 = 0
                        taxBase = 0
                        taxAccum = 0
                        cumTax = 0
                        baseAmt = 0
                        sumTaxAmt = 0
                        taxRow = 0
                        taxOnAmt = 0
                        tmpAmt2 = 0
                        tmpAmt1 = 0
                        taxBase = 0
                        taxAccum = 0
                        firstTax = 0
                        surTax = 0
                        cumTax = 0
                        baseAmt = 0
                        sumTaxAmt = 0
                        otherAmt = 0
                        taxRow = 0
                        ' State carries from one tax row to the next within a line. taxAccum is
                        ' added into the base of later rows, and firstTax and cumTax feed
                        ' surcharge rows.
                        For taxRow = 0 To Val(dtTax.Rows.Count - 1)
                            resetAmt = 0
                            sumTaxAmt += taxAccum
                            taxSur = dtTax.Rows(taxRow)("taxsur")
                            afterBefore = dtTax.Rows(taxRow)("afterbefore")
                            taxOnRate = dtTax.Rows(taxRow)("taxonrate")
                            taxOnFree = dtTax.Rows(taxRow)("taxonfree")
                            calculateOn = dtTax.Rows(taxRow)("calculateon")
                            lessPer = dtTax.Rows(taxRow)("lessperonamt")
                            ' Rate-based tax uses srate times billed quantity. Free quantity is
                            ' included only when taxonfree is non-zero. For example, srate 50, qty
                            ' 10, freeQty 2 and taxonfree 1 give 600.
                            If taxOnRate = 1 Then
                                If taxOnFree = 0 Then
                                    baseAmt = srate * qty
                                    grossAmt = srate * qty
                                Else
                                    ' noTaxOnFree is never assigned in this method, so it is
                                    ' always False here and the free-inclusive branch is always
                                    ' the one taken.
                                    If Not noTaxOnFree Then
                                        baseAmt = srate * (qty + freeQty)
                                        grossAmt = srate * (qty + freeQty)
                                    Else
                                        baseAmt = srate * qty
                                        grossAmt = srate * qty
                                    End If
                                End If
                                ' fixedDiscount and extraDiscount are never set in this method and
                                ' stay 0. The discount is therefore gross times discountper,
                                ' rounded to two decimals. For example, 500 at 5% gives 25.00.
                                If fixedDiscount > 0 Then
                                    discount = fixedDiscount
                                Else
                                    discount = CDbl(Format(grossAmt * discPer / 100, "##########0.00"))
                                End If
                                If extraDiscount > 0 Then
                                    discount += extraDiscount
                                End If
                            ElseIf taxOnRate = 2 Then
                                If taxOnFree = 0 Then
                                    baseAmt = mrp * qty
                                Else
                                    If noTaxOnFree Then
                                        baseAmt = mrp * qty
                                    Else
                                        baseAmt = mrp * (qty + freeQty)
                                    End If
                                End If
                                discount = 0
                            ElseIf taxOnRate = 3 Then
                                If taxOnFree = 0 Then
                                    ' MRP-inclusive tax strips the tax out of MRP first. For
                                    ' example, mrp 118 with percent 18 and qty 2 gives
                                    ' 100/118*118*2 = 200.
                                    baseAmt = 100 / (100 + Val(dtTax.Rows(taxRow)("percent"))) * mrp * qty
                                Else
                                    If noTaxOnFree Then
                                        baseAmt = 100 / (100 + Val(dtTax.Rows(taxRow)("percent"))) * mrp * qty
                                    Else
                                        baseAmt = 100 / (100 + Val(dtTax.Rows(taxRow)("percent"))) * mrp * (qty + freeQty)
                                    End If
                                End If
                                discount = 0
                            End If
                            ' calculateOn 2 taxes the plain base. Any other value adds the tax
                            ' already accumulated on this line, which gives tax on tax. With base
                            ' 500 and earlier tax 42.75, the base becomes 542.75.
                            If calculateOn = 2 Then
                                baseAmt = baseAmt
                            Else
                                baseAmt += taxAccum
                            End If
                            ' lessperonamt reduces the base by that percentage. For example, 500
                            ' with lessper 10 becomes 450.
                            If Not lessPer = 0 Then
                                baseAmt -= baseAmt * lessPer / 100
                            End If
                            ' extraPerQty and discLessPer are never set in this method and stay 0,
                            ' so these two adjustments do not change the result.
                            If Not extraPerQty = 0 Then
                                baseAmt += extraPerQty * qty
                            End If
                            If discLessPer > 0 Then
                                discount -= discount * discLessPer / 100
                            End If
                            ' taxAmt is zeroed for every row. A surcharge row of taxsur 3 leaves
                            ' it at 0, so such rows add nothing to the GSTTYPE columns.
                            taxAmt = 0
                            runAmt = baseAmt
                            taxBase = runAmt
                            ' A row with a negative percent skips the whole computation, including
                            ' the account matching, so it contributes nothing for this line.
                            If Val(dtTax.Rows(taxRow)("percent")) >= 0 Then
                                ' Surcharge rows compute on tax rather than on the amount.
                                ' calculateOn 2 uses the first tax found on the line, and
                                ' otherwise the running cumulative tax is used.
                                If dtTax.Rows(taxRow)("taxsur") = 2 Then
                                    If calculateOn = 2 Then
                                        taxBase = firstTax
                                    Else
                                        taxBase = cumTax
                                    End If
                                End If
                                ' afterbefore 1 taxes the amount after discount. For example, base
                                ' 500, discount 25 and 9% give taxAmt 42.75 with taxOnAmt 475. Any
                                ' other value taxes the full base.
                                If dtTax.Rows(taxRow)("afterbefore") = 1 Then
                                    ' taxsur 3 rows are recorded into surTax and surAccum and
                                    ' subtracted from runAmt, instead of being added as tax.
                                    If dtTax.Rows(taxRow)("taxsur") = 3 Then
                                        surTax = cumTax - surTax + (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                        surAccum = surAccum + (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                        runAmt = runAmt - (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                    Else
                                        cumTax = cumTax - surTax + (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                        taxAccum = taxAccum + (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                        taxAmt = (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                        runAmt = runAmt + (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                        taxOnAmt = taxBase - discount
                                    End If
                                Else
                                    If dtTax.Rows(taxRow)("taxsur") = 3 Then
                                        surTax = cumTax - surTax + (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                        surAccum = surAccum + (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                        runAmt = runAmt - (taxBase - discount) * dtTax.Rows(taxRow)("percent") / 100
                                    Else
                                        ' Before-discount branch: the tax is taken on taxBase
                                        ' alone, so 500 at 9% gives 45 and taxOnAmt 500.
                                        cumTax = cumTax - surTax + taxBase * dtTax.Rows(taxRow)("percent") / 100
                                        taxAccum = taxAccum + taxBase * dtTax.Rows(taxRow)("percent") / 100
                                        taxAmt = taxBase * dtTax.Rows(taxRow)("percent") / 100
                                        runAmt = runAmt + taxBase * dtTax.Rows(taxRow)("percent") / 100
                                        taxOnAmt = taxBase
                                    End If
                                End If
                                ' firstTax holds the first non-zero accumulated tax on the line,
                                ' and later surcharge rows with calculateOn 2 use it as their
                                ' base.
                                If firstTax = 0 Then
                                    firstTax = taxAccum
                                End If
                                If dtTax.Rows(taxRow)("taxsur") = 1 Then
                                    taxBase = runAmt
                                ElseIf dtTax.Rows(taxRow)("taxsur") = 3 Then
                                    taxBase = runAmt
                                End If
                                ' The tax row is matched to its account by comparing party names.
                                ' taxIdx runs in step with dtTaxAcc order, so a match at the n-th
                                ' account updates slot n.
                                taxFound = 0
                                taxIdx = 1
                                accRow = 0
                                For accRow = 0 To dtTaxAcc.Rows.Count - 1
                                    If dtTax.Rows(taxRow)("tx") = dtTaxAcc.Rows(accRow)("pname") Then
                                        ' Tax is bucketed by the account's GSTTYPE after rounding
                                        ' to two decimals. An empty GSTTYPE, or any value other
                                        ' than 0, 1, 2 or 4, is added to none of the four buckets
                                        ' but still reaches the arrays below.
                                        If Val(dtTax.Rows(taxRow)("GSTTYPE").ToString()) = 0 And dtTax.Rows(taxRow)("GSTTYPE").ToString() <> "" Then
                                            rowTax0 += CDbl(Format(Val(taxAmt), "########0.00"))
                                            totTax0 += CDbl(Format(Val(taxAmt), "########0.00"))
                                        ElseIf Val(dtTax.Rows(taxRow)("GSTTYPE").ToString()) = 1 Then
                                            rowTax1 += CDbl(Format(Val(taxAmt), "########0.00"))
                                            totTax1 += CDbl(Format(Val(taxAmt), "########0.00"))
                                        ElseIf Val(dtTax.Rows(taxRow)("GSTTYPE").ToString()) = 2 Then
                                            rowTax2 += CDbl(Format(Val(taxAmt), "########0.00"))
                                            totTax2 += CDbl(Format(Val(taxAmt), "########0.00"))
                                        ElseIf Val(dtTax.Rows(taxRow)("GSTTYPE").ToString()) = 4 Then
                                            rowTax4 += CDbl(Format(Val(taxAmt), "########0.00"))
                                            totTax4 += CDbl(Format(Val(taxAmt), "########0.00"))
                                        End If
                                        taxAmtArr(taxIdx) = Val(taxAmtArr(taxIdx)) + CDbl(Format(Val(taxAmt), "########0.00"))
                                        ' Taxable value is added for every matched row except
                                        ' GSTTYPE 0 (non-empty) and 4. A line whose plan has two
                                        ' matching rows of types that do add will therefore
                                        ' contribute its taxOnAmt twice.
                                        If Val(dtTax.Rows(taxRow)("GSTTYPE").ToString()) = 0 And dtTax.Rows(taxRow)("GSTTYPE").ToString() <> "" Then
                                            taxableVal += 0
                                        ElseIf Val(dtTax.Rows(taxRow)("GSTTYPE").ToString()) = 2 Then
                                            taxableVal += Val(taxOnAmt)
                                        ElseIf Val(dtTax.Rows(taxRow)("GSTTYPE").ToString()) = 4 Then
                                            taxableVal += 0
                                        Else
                                            taxableVal += Val(taxOnAmt)
                                        End If
                                        assValArr(taxIdx) = Val(assValArr(taxIdx)) + CDbl(Format(Val(taxOnAmt), "########0.00"))
                                        ' The net amount uses the stored line amount minus the
                                        ' stored discount, not the recomputed base and discount.
                                        ' It is added once for each matching tax row of the line.
                                        netAmtArr(taxIdx) = Val(netAmtArr(taxIdx)) + (dtDetail.Rows(detRow)("amount") - dtDetail.Rows(detRow)("discount"))
                                        taxAmtArr2(taxIdx) = Val(taxAmtArr2(taxIdx)) + CDbl(Format(Val(taxAmt), "########0.00"))
                                        assValArr2(taxIdx) = Val(assValArr2(taxIdx)) + CDbl(Format(Val(taxOnAmt), "########0.00"))
                                        netAmtArr2(taxIdx) = Val(netAmtArr2(taxIdx)) + (dtDetail.Rows(detRow)("amount") - dtDetail.Rows(detRow)("discount"))
                                    End If
                                    taxIdx = taxIdx + 1
                                Next
                            End If
                        Next
                    Next
                    curCol = firstCol
                    colStep = 1
                    curStep = colStep
                    ' Column layout of each pack row: 4 total value, 5 taxable, 6 GSTTYPE 1 tax, 7
                    ' GSTTYPE 2 tax, 8 GSTTYPE 0 tax, 9 GSTTYPE 4 tax, each with two decimals
                    ' except column 4.
                    dRow(7) = Format(Val(rowTax2), "########0.00")
                    dRow(8) = Format(Val(rowTax0), "########0.00")
                    dRow(9) = Format(Val(rowTax4), "########0.00")
                    dRow(6) = Format(Val(rowTax1), "########0.00")
                    dRow(5) = Format(Val(taxableVal), "########0.00")
                    totalTaxable += Val(taxableVal)
                    ' The row total is taxable plus all four buckets, shown with one decimal. For
                    ' example, 475 + 42.75 + 42.75 gives 560.5, while totalValue keeps the
                    ' unrounded 560.5 for the totals row.
                    dRow(4) = Format(Val(taxableVal) + Val(rowTax2) + Val(rowTax0) + Val(rowTax1) + Val(rowTax4), "########0.0")
                    totalValue += Val(taxableVal) + Val(rowTax2) + Val(rowTax0) + Val(rowTax1) + Val(rowTax4)
                    sumTaxable += taxableVal
                    sumOther += otherVal
                    ' taxableVal is cleared only here, after the row is written, so it holds the
                    ' sum over every line of the current pack.
                    taxableVal = 0
                    otherVal = 0
                    dtMain.Rows.Add(dRow)
                    rowNo = rowNo + 1
                End If
            Next
            rowcount = 0
            ' The distinct values of "Summary For HSN(13)" in the whole of dtMain are counted.
            ' This includes rows the caller placed there and every pack row just added.
            dtDistinct = dtMain.DefaultView.ToTable(True, New String() {"Summary For HSN(13)"})
            rowcount = dtDistinct.Rows.Count
            ' Row index 1 receives the distinct count minus three, plus the grand totals. Value
            ' and taxable come from the running sums, and the four tax columns come from the tot*
            ' accumulators, all with two decimals.
            dtMain.Rows(1)(0) = rowcount - 3
            dtMain.Rows(1)(4) = Format(totalValue, "#######0.00")
            dtMain.Rows(1)(5) = Format(totalTaxable, "#######0.00")
            dtMain.Rows(1)(6) = Format(totTax1, "#######0.00")
            dtMain.Rows(1)(7) = Format(totTax2, "#######0.00")
            dtMain.Rows(1)(8) = Format(totTax0, "#######0.00")
            dtMain.Rows(1)(9) = Format(totTax4, "#######0.00")
        End If
    End Sub

End Module
