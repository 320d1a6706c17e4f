' Builds the rows of a purchase-side summary grid from purchase and transfer-in records for the
' reporting period. Each grid row stands for one supplier registration number, document number,
' gross and tax rate. A tax-rate lookup is first rebuilt in the temp table, then one union or
' single-source query is assembled from the chosen sources and numbering. Its rows are walked
' twice: once to append blank grid rows and once to fill them from the tax breakdown that
' pmsCalTaxAmt produces per line. Running totals are written to row 1 at the end, so the caller's
' grid must already hold its leading rows and every column addressed.
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain in place. dtMain must already contain its leading rows, because the first
    ''' detail row written is index 3 and row 1 receives the grand totals. It must also have columns
    ''' 0 to 17 plus the columns named "Summary Of Supplies From Registered Suppliers B2B(3)" and
    ''' "A1". When flag is True, dtmain2 is emptied first and receives a copy of dtMain at the end.
    ''' When useCusParty is False no dialog is shown and ssno1 and ssno2 keep the values passed in.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryPGSTR2(ByVal dtMain As DataTable, ByVal FromDate As Date,
                                                   ByVal ToDate As Date, ByVal prjname As String,
                                                   ByVal asCon As OleDbConnection,
                                                   Optional ByVal useCusParty As Boolean = True,
                                                   Optional ByVal ssno1 As Integer = 0, Optional ssno2 As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False)

        ' With this in effect, any statement that raises an error is skipped and the next one
        ' runs. A missing column or a failed query therefore leaves its target unchanged instead
        ' of stopping the report.
        On Error Resume Next

        Dim Qrs As OleDbDataReader
        Dim Qrs1 As OleDbDataReader
        Dim Qrs2 As OleDbDataReader
        Dim Qrs3 As OleDbDataReader
        Dim Qrs4 As OleDbDataReader
        Dim Qrs5 As OleDbDataReader
        Dim dt3 As New DataTable
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim r1 As DataRow
        Dim dt5 As New DataTable
        Dim dt4 As New DataTable
        Dim dt6 As New DataTable
        Dim dt7 As New DataTable
        Dim dt8 As New DataTable
        Dim dt9 As New DataTable
        Dim Gross1, B2B1, TotalB2B As Double
        Dim TotalAmount, AmountFor_4, AmountFor_9 As Double
        Dim TotalIGST_6, TotalCGST_7, TotalSGST_8, TotalUTGST_9 As Double
        Dim SrNo, MaxSrNo, TaxSrNo, Party As Integer
        Dim MRG1_TINN, MRG1_TIN As Integer
        Dim Parties, PartyBstNo, PartyCode, PartyName, ProductName, ProdCode, ProductCode, HSNCode As String
        Dim Gross, invdate, tmps, invno, InvNo1, Inv, InTaxTyp, InTaxRate, Qqry, PartyBstNoTmp, unit,
        unitrate, igstrate, IGSTAmount, sgstrate, SGSTAmount, cgstrate, CGSTAmount As String
        Dim Qry, Last, tmp, tmp1, InvQry As String
        Dim dt10 As New DataTable
        Dim dt11 As New DataTable
        Dim dt12 As New DataTable
        Dim dt13 As New DataTable
        Dim dt14 As New DataTable
        Gross1 = 0 : TotalAmount = 0 : TotalIGST_6 = 0 : TotalCGST_7 = 0 : TotalSGST_8 = 0 : TotalUTGST_9 = 0
        ' The rows and columns are both cleared so that the copy made at the end replaces dtmain2
        ' entirely. It is passed ByRef, so the caller sees the new table.
        If flag = True Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If
        ' The tax plan and structure tables are handed to pmsCalTaxAmt for every line, and the
        ' party table feeds asFilterParty.
        dt10 = pmsFillTable("Select * from taxplan", asCon)
        dt11 = pmsFillTable("select * from taxplanstructure", asCon)
        dt12 = pmsFillTable("select * from Party", asCon)
        dt13 = pmsFillTable("select * from Company", asCon)
        ' The FromDate and ToDate arguments are replaced by cdt1 and cdt2, so the date filters
        ' below use those values whatever the caller passed.
        FromDate = cdt1 : ToDate = cdt2
        ' Default source selection is 1, purchases only, and it stays 1 if the dialog leaves both
        ' source rows unticked.
        MRG1_TINN = 1
        Last = ""
        Inv = ""
        Party = 0
        MRG1_TIN = 0
        Parties = ""
        tmps = ""
        invno = ""
        invdate = ""
        Gross = ""
        PartyName = ""
        PartyCode = ""
        If useCusParty Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                ' The source list names PURCHASE then TRANSFERIN, and the second list names
                ' receiving-number ordering then invoice-number ordering. Rows 0 and 1 of
                ' DataGridView1 and DataGridView2 are read below by position in that same order.
                JK_LoadCusparty("|SL|PURCHASE,TRANSFERIN", 1, "Select All", "1000", "1", 1, asCon, 0, "", "", "BY RECEIVING NO AND RECEIVING DATE,BY INVOICE NO AND INVOICE DATE ", 1, "Select All", "2500", "1", 2, asCon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' A closed dialog ends the run before dtMain has been touched.
                If JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                ' Both sources ticked gives 3, which unions them; purchase alone gives 1 and
                ' transfer-in alone gives 2.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    MRG1_TINN = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        MRG1_TINN = 1
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            MRG1_TINN = 2
                        End If
                    End If
                End If
                ' ssno1 = 1 selects receiving number and date, and ssno2 = 1 selects supplier
                ' invoice number and date. When both are ticked, ssno1 wins because every later
                ' check tests it first.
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
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then
                JK_LoadCusparty("|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE", 1, "Select All", "1000", "1", 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                ' The three ticked rows map to a value from 1 to 7 as a bit pattern: row 0 counts
                ' 4, row 1 counts 2 and row 2 counts 1. For example, rows 0 and 2 ticked gives 5.
                ' Nothing ticked is treated as 7, the same as all three.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            MRG1_TIN = 7
                        Else
                            MRG1_TIN = 6
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            MRG1_TIN = 5
                        Else
                            MRG1_TIN = 4
                        End If
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            MRG1_TIN = 3
                        Else
                            MRG1_TIN = 2
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            MRG1_TIN = 1
                        Else
                            MRG1_TIN = 7
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            End If
        Else
            ' Without the dialog, PMS and JMS report purchases only and HMS takes the all-rows
            ' value 7.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                MRG1_TINN = 1
            ElseIf UCase(prjname) = "HMS" Then
                MRG1_TIN = 7
            End If
        End If
        Dim Party1, Party2, TaxPer1, TaxPer2, Rate1, Rate2, Qty1, Qty2, Amount1, Amount2, TaxableRate1, TaxableRate2, TaxAmount1, TaxAmount2, TotalSchAmount1, TotalSchAmount2, TotalTaxableAmount1, TotalTaxableAmount2, TaxablePer1, TaxablePer2 As Double
        Dim arrg1() As String
        Dim xcount As Integer
        ' temp is emptied and refilled on every run, and the detail queries join on it, so it must
        ' be rebuilt before they execute.
        Qry = "delete * from temp"
        dt = pmsFillTable(Qry, asCon)
        ' The first half takes tax names of plans whose account has no GSTTYPE=1 structure row and
        ' whose type is not 0, each with its full percent.
        Qry = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        ' The second half takes plans that have a GSTTYPE=1 structure row and stores half their
        ' percent; for example, a plan at 18 is stored with 9.
        Qqry = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        ' Each result row becomes a temp row with dstring as the tax name, ddouble as the percent
        ' and dinteger as the type. The detail queries join taxper to dstring. A line whose taxper
        ' matches no name gets a null dinteger, fails the dinteger <> 4 test and is left out.
        dt = pmsFillTable(Qry + " union all " + Qqry, asCon)
        For xcount = 0 To dt.Rows.Count - 1
            ' The tax name is quoted as text, while the percent and type are written unquoted as
            ' numbers.
            Qry = "insert into temp(dstring,ddouble,dinteger) values ('" & dt.Rows(xcount).Item(0).ToString() & "'," & dt.Rows(xcount).Item(1) & "," & dt.Rows(xcount).Item(2) & ")"
            dt1 = pmsFillTable(Qry, asCon)
        Next
        dt.Dispose()
        dt1.Dispose()
        Dim invno1tmp1, invno1tmp2, invnotmp1, invnotmp2, inv1, inv2, groupby1, groupby2 As String
        invno1tmp1 = ""
        invno1tmp2 = ""
        invnotmp1 = ""
        invnotmp2 = ""
        inv1 = ""
        inv2 = ""
        groupby1 = ""
        groupby2 = ""
        ' These fragments decide which number and date every later query selects, filters and
        ' sorts on. With neither option set, the supplier invoice number is paired with the
        ' receiving date.
        If ssno1 = 1 Then
            invno1tmp1 = "purchase.sno AS invno, purchase.sdate AS invdate,"
            invno1tmp2 = "transferin.sno AS invno, transferin.sdate AS invdate,"
            invnotmp1 = "purchase.sdate"
            invnotmp2 = "transferin.sdate"
        Else
            If ssno2 = 1 Then
                invno1tmp1 = "purchase.invno, purchase.invdate,"
                invno1tmp2 = "transferin.Invno, transferin.invdate,"
                invnotmp1 = "purchase.invdate"
                invnotmp2 = "transferin.invdate"
            Else
                invno1tmp1 = "purchase.invno, purchase.sdate AS invdate,"
                invno1tmp2 = "transferin.Invno, transferin.sdate AS invdate,"
                invnotmp1 = "purchase.sdate"
                invnotmp2 = "transferin.sdate"
            End If
        End If
        ' Group-by text is prepared here only for the union case. For a single source, inv1 and
        ' inv2 carry an empty groupby and the same clause is appended directly to InvQry further
        ' down.
        If MRG1_TINN = 3 Then
            If ssno1 = 1 Then
                groupby1 = "group by purchase.sno, purchase.sdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"
                groupby2 = "group by transferin.sno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"
            Else
                If ssno2 = 1 Then
                    groupby1 = "group by purchase.invno, purchase.invdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"
                    groupby2 = "group by transferin.invno, transferin.invdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"
                Else
                    groupby1 = "group by purchase.invno, purchase.sdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"
                    groupby2 = "group by transferin.invno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"
                End If

            End If

        End If
        ' Only this branch fills dt2. For HMS or any other prjname, dt2 stays empty and the method
        ' returns at the row-count check without changing dtMain.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' A purchase line qualifies only if party.bstno is non-empty, the chosen date is in
            ' range, the product category is 0, 1 or null, and the rate's type in temp is not 4.
            ' The Format pattern escapes the slashes so the date is written month/day/year with
            ' literal slashes in any locale, as the #-delimited date literal expects.
            inv1 = "SELECT 'P' as doctype," & invno1tmp1 & " purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, SUM(purchase.gross) AS GROSS, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, sum(purchasedetail.qtybilled) as quantity,  sum(purchasedetail.qtyfree) as freequantity, sum(purchasedetail.qtyrepl) as replqty, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp, '' as RetInvno, Null as RetInvDate,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger FROM ((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1)  LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON purchasedetail.taxper = temp.dstring where party.bstno <>''  and " & invnotmp1 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 " & groupby1
            ' Transfer-in lines mirror the purchase query but select ReverseChargeBasis as 0, so
            ' they always show N in column 5.
            inv2 = "SELECT  'TIN' as doctype," & invno1tmp2 & "  transferin.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, SUM(transferin.gross) AS GROSS, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferindetail.batchno, sum(transferindetail.qtybilled) as quantity,  sum(transferindetail.qtyfree) as freequantity, sum(transferindetail.qtyrepl) as replqty, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, 0 as discountrs, 0 as DisForNet, transferindetail.purchaserate as rate, transferindetail.mrp, '' as RetInvno, Null as RetInvDate,0 AS ReverseChargeBasis,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger FROM ((((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1)  LEFT JOIN party ON transferin.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferindetail.taxper = temp.dstring where party.bstno <>''  and " & invnotmp2 & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 " & groupby2

            If MRG1_TINN = 3 Then
                If ssno1 = 1 Then
                    ' With receiving numbers, the union is wrapped so that val(invno) turns
                    ' numeric text into numbers. The sort is then numeric, putting 9 before 10
                    ' rather than after it.
                    InvQry = "SELECT doctype,val(invno) as invno, invdate, PartyCode, PartyName,bstno,STATECODE, StateName, GROSS, ProductCode,ProductName,HSNCode, producttype,gstProdCategory, batchno, quantity,  freequantity, replqty, taxper, tax,  discountper, discountrs, DisForNet, rate, mrp, RetInvno,RetInvDate,ReverseChargeBasis,producttype,itc,ProductPos, ddouble, dinteger  from (" & inv1 & " union all " & inv2 & ")  order by  invdate,val(invno),gross, temp.ddouble,taxper"
                Else
                    If ssno2 = 1 Then
                        ' Invoice-number ordering sorts invno as text inside the union.
                        InvQry = inv1 + " union all " + inv2 + "  order by  invdate,invno,gross, temp.ddouble,taxper"
                    Else
                        InvQry = inv1 + " union all " + inv2 + "  order by  invdate,invno,gross, temp.ddouble,taxper"
                    End If

                End If

            ElseIf MRG1_TINN = 2 Then
                If ssno1 = 1 Then
                    ' Transfer-in only. Sorting by date, number, gross and then rate keeps lines
                    ' that share a grouping key next to each other, and both loops below depend on
                    ' that adjacency.
                    InvQry = inv2 + " group by transferin.sno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.sdate,val(transferin.sno),sum(transferin.gross), temp.ddouble,taxper"
                Else
                    If ssno2 = 1 Then
                        InvQry = inv2 + " group by transferin.invno, transferin.invdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.invdate,transferin.invno,sum(transferin.gross), temp.ddouble,taxper"
                    Else
                        InvQry = inv2 + " group by transferin.invno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.sdate,transferin.invno,sum(transferin.gross), temp.ddouble,taxper"
                    End If

                End If

            ElseIf MRG1_TINN = 1 Then
                If ssno1 = 1 Then
                    ' Purchase only, with the same adjacency-preserving sort as the transfer-in
                    ' case.
                    InvQry = inv1 + " group by purchase.sno, purchase.sdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger order by  purchase.sdate,val(purchase.sno),sum(purchase.gross), temp.ddouble,taxper"
                Else
                    If ssno2 = 1 Then
                        InvQry = inv1 + " group by purchase.invno, purchase.invdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger order by  purchase.invdate,purchase.invno,sum(purchase.gross), temp.ddouble,taxper"
                    Else
                        InvQry = inv1 + " group by purchase.invno, purchase.sdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger order by  purchase.sdate,purchase.invno,sum(purchase.gross), temp.ddouble,taxper"
                    End If

                End If

            End If
            dt2 = pmsFillTable(InvQry, asCon)
        End If
        Dim TaxPercent1, TaxPercent2, NoGst1, NoGst2, PartyBstNoTmp1, PartyBstNoTmp2 As String
        TaxPercent1 = ""
        TaxPercent2 = ""
        NoGst1 = ""
        NoGst2 = ""
        PartyBstNoTmp1 = ""
        PartyBstNoTmp2 = ""
        unit = ""
        unitrate = ""
        igstrate = ""
        IGSTAmount = ""
        sgstrate = ""
        SGSTAmount = ""
        cgstrate = ""
        CGSTAmount = ""
        tmp = ""
        tmp1 = ""
        MaxSrNo = 0
        TotalB2B = 0
        TotalTaxableAmount1 = 0
        TotalTaxableAmount2 = 0
        TaxAmount1 = 0
        TaxAmount2 = 0
        MaxSrNo = 0
        AmountFor_4 = 0
        AmountFor_9 = 0
        SrNo = 0
        Dim x As Integer
        Dim drarray As String()
        Dim TaxPercent As Object
        Last = ""
        Dim TaxableRates, ExemptedIGSTRate, ExemptedCGSTRate, ExemptedSGSTRate, ExemptedUTGSTRate, NilRateIGSTRate, NilRateCGSTRate, NilRateSGSTRate, NilRateUTGSTRate, NonGSTIGSTRate, NonGSTCGSTRate, NonGSTSGSTRate, NonGSTUTGSTRate, TaxableRateIGSTRate, TaxableRateCGSTRate, TaxableRateSGSTRate, TaxableRateUTGSTRate, TaxableRate1Tmp, TaxableRate2Tmp As Double
        Dim ItemName, ExemptedIGSTName, ExemptedCGSTName, ExemptedSGSTName, ExemptedUTGSTName, NilRateIGSTName, NilRateCGSTName, NilRateSGSTName, NilRateUTGSTName, NonGSTIGSTName, NonGSTCGSTName, NonGSTSGSTName, NonGSTUTGSTName, TaxableRateIGSTName, TaxableRateCGSTName, TaxableRateSGSTName, TaxableRateUTGSTName As String
        Dim indexlen, indexvalue, tmpstr As String
        Dim TotalSchAmount, TotalTaxableAmount, TaxAmount As Double
        indexlen = 0
        indexvalue = 0
        tmpstr = ""
        Dim q, PurchaseOrReturn1, PurchaseOrReturn2 As Integer
        Dim PartyCodeArray As String()
        Dim th As Object
        Dim stare() As String
        Dim ExemptedIGSTNameIndex, NilRateIGSTNameIndex, NonGSTIGSTNameIndex, TaxableRateIGSTNameIndex As Integer
        q = 0
        NonGSTIGSTName = ""
        Last = ""
        ExemptedIGSTNameIndex = 0
        NilRateIGSTNameIndex = 0
        NonGSTIGSTNameIndex = 0
        TaxableRateIGSTNameIndex = 0
        ExemptedIGSTRate = 0
        TotalSchAmount = 0
        TotalTaxableAmount = 0
        TaxAmount = 0
        SrNo = 0
        NonGSTIGSTRate = 0
        NonGSTCGSTRate = 0
        NonGSTSGSTRate = 0
        NonGSTUTGSTRate = 0
        TaxableRateIGSTRate = 0
        TaxableRateCGSTRate = 0
        TaxableRateSGSTRate = 0
        TaxableRateUTGSTRate = 0
        TaxableRateIGSTRate = 0
        ' The method also stops here when the query failed or matched nothing, leaving dtMain with
        ' no new rows.
        If dt2.Rows.Count = 0 Then Exit Sub

        ' This first pass only appends blank rows, one per run of consecutive dt2 rows sharing
        ' bstno, number, gross and temp rate, compared case-insensitively. For example, keys "X
        ' 101 500 9", "X 101 500 9", "X 101 500 6" append two rows.
        For x = 0 To dt2.Rows.Count - 1
            Inv = dt2.Rows(x).Item("bstno").ToString & " " & IIf(IsDBNull(dt2.Rows(x).Item("InvNo").ToString) Or dt2.Rows(x).Item("InvNo").ToString = "", "", dt2.Rows(x).Item("InvNo").ToString) & " " & dt2.Rows(x).Item("gross").ToString & " " & dt2.Rows(x).Item("ddouble").ToString
            If UCase(Inv) <> UCase(Last) Then
                r1 = dtMain.NewRow()
                dtMain.Rows.Add(r1)
            End If

            Last = dt2.Rows(x).Item("bstno").ToString & " " & IIf(IsDBNull(dt2.Rows(x).Item("InvNo").ToString) Or dt2.Rows(x).Item("InvNo").ToString = "", "", dt2.Rows(x).Item("InvNo").ToString) & " " & dt2.Rows(x).Item("gross").ToString & " " & dt2.Rows(x).Item("ddouble").ToString
        Next
        Inv = ""
        Last = ""

        ' The second pass increments SrNo before using it, so the first key lands on row 3. The
        ' filled rows line up with the appended ones only when dtMain held three rows before the
        ' first pass.
        SrNo = 2
        TaxSrNo = 3

        ' PurchaseOrReturn1 holds the last grid row recorded in drarray. Starting it at 0
        ' guarantees that the first ITC line is recorded.
        PurchaseOrReturn1 = q
        PurchaseOrReturn2 = q + 1

        Dim ssrate1, ssrate2, totalssam1, totalssam2 As Double
        ssrate1 = 0
        ssrate2 = 0
        totalssam1 = 0
        totalssam2 = 0
        ' GR5 to GR14 are per-grid-row accumulators that are cleared on each new key, while GR2 to
        ' GR4 and GR16 to GR21 are report totals. On a key change the per-row values are added
        ' into the totals before being cleared, and that roll-up is repeated once after the loop.
        Dim GR1, GR2, GR3, GR4, GR5, GR6, GR7, GR8, GR9, GR10, GR11, GR12, GR13, GR14, GR15, GR16, GR17, GR18, GR19, GR20, GR21 As Double
        Dim TotalTaxableAmount000(), TotalTaxableAmount001(), TaxAmount001(), TaxAmount000() As String
        GR1 = 0
        GR2 = 0
        GR3 = 0
        GR4 = 0
        GR5 = 0
        GR6 = 0
        GR7 = 0
        GR8 = 0
        GR9 = 0
        GR10 = 0
        GR11 = 0
        GR12 = 0
        GR13 = 0
        GR14 = 0
        GR15 = 0
        GR16 = 0
        GR17 = 0
        GR18 = 0
        GR19 = 0
        GR20 = 0
        GR21 = 0

        For x = 0 To dt2.Rows.Count - 1
            Inv = dt2.Rows(x).Item("bstno").ToString & " " & IIf(IsDBNull(dt2.Rows(x).Item("InvNo").ToString) Or dt2.Rows(x).Item("InvNo").ToString = "", "", dt2.Rows(x).Item("InvNo").ToString) & " " & dt2.Rows(x).Item("gross").ToString & " " & dt2.Rows(x).Item("ddouble").ToString
            ' On the very first row the per-row accumulators are still 0, so the roll-up adds
            ' nothing.
            If UCase(Inv) <> UCase(Last) Then
                SrNo = SrNo + 1
                GR2 = GR2 + GR9
                GR3 = GR3 + GR10
                GR4 = GR4 + GR11
                GR18 = GR18 + GR7
                GR19 = GR19 + GR6
                GR20 = GR20 + GR5
                GR21 = GR21 + GR13
                GR12 = 0
                GR14 = 0
                GR9 = 0
                GR10 = 0
                GR11 = 0
                GR8 = 0
                GR7 = 0
                GR6 = 0
                GR5 = 0
                GR13 = 0
            End If
            Last = dt2.Rows(x).Item("bstno").ToString & " " & IIf(IsDBNull(dt2.Rows(x).Item("InvNo").ToString) Or dt2.Rows(x).Item("InvNo").ToString = "", "", dt2.Rows(x).Item("InvNo").ToString) & " " & dt2.Rows(x).Item("gross").ToString & " " & dt2.Rows(x).Item("ddouble").ToString
            TaxableRate1Tmp = 0
            ' Every dt2 line of a key rewrites the same cells, so for columns 0 to 6 the last line
            ' of the group wins.
            dtMain.Rows(SrNo)(0) = dt2.Rows(x).Item("bstno")
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                dtMain.Rows(SrNo)(1) = dt2.Rows(x).Item("InvNo")
            End If
            ' flag selects the date format: dd-MMM-yyyy normally, and dd-MM-yyyy when the result
            ' is also copied to dtmain2.
            dtMain.Rows(SrNo)(2) = IIf(flag = False, Format(dt2.Rows(x).Item("InvDate"), "dd-MMM-yyyy"), Format(dt2.Rows(x).Item("InvDate"), "dd-MM-yyyy"))
            dtMain.Rows(SrNo)(3) = Format(dt2.Rows(x).Item("Gross"), "########0.00")

            InTaxTyp = dt2.Rows(x).Item("InvNo") & " " & dt2.Rows(x).Item("bstno") & " " & dt2.Rows(x).Item("Gross")
            InTaxRate = dt2.Rows(x).Item("doctype")

            ' Gross enters the grand total only when number, bstno, gross or doctype differ from
            ' the previous line, so a document split over several lines counts once. For example,
            ' three consecutive P lines with number 101 and gross 500 add 500, not 1500.
            If InTaxTyp <> tmp Or InTaxRate <> tmp1 Then
                Gross1 = Gross1 + dt2.Rows(x).Item("Gross")
            End If
            tmp1 = dt2.Rows(x).Item("doctype")
            tmp = dt2.Rows(x).Item("InvNo") & " " & dt2.Rows(x).Item("bstno") & " " & dt2.Rows(x).Item("Gross")
            ' The state is written only when both code and name are present; otherwise column 4
            ' keeps its earlier value.
            If Not IsDBNull(dt2.Rows(x).Item("StateCode")) And Not IsDBNull(dt2.Rows(x).Item("StateName")) Then
                dtMain.Rows(SrNo)(4) = dt2.Rows(x).Item("StateCode") & "-" & dt2.Rows(x).Item("StateName")
            End If
            If dt2.Rows(x).Item("ReverseChargeBasis") = 0 Then
                dtMain.Rows(SrNo)(5) = "N"
            Else
                dtMain.Rows(SrNo)(5) = "Y"
            End If
            dtMain.Rows(SrNo)(6) = "Regular"

            ' Column 13 first gets a provisional label: itc 0 gives Ineligible, itc 1 with product
            ' type S gives Input services, and anything else gives Inputs. For itc 1 rows this is
            ' overwritten later from drarray.
            If dt2.Rows(x).Item("itc") = 0 Then
                dtMain.Rows(SrNo)(13) = "Ineligible"
            Else
                If dt2.Rows(x).Item("itc") = 1 Then
                    If UCase(LTrim(RTrim(dt2.Rows(x).Item("producttype")))) = "G" Then
                        dtMain.Rows(SrNo)(13) = "Inputs"
                    ElseIf UCase(LTrim(RTrim(dt2.Rows(x).Item("producttype")))) = "S" Then
                        dtMain.Rows(SrNo)(13) = "Input services"
                    Else
                        dtMain.Rows(SrNo)(13) = "Inputs"
                    End If
                Else
                    dtMain.Rows(SrNo)(13) = "Inputs"
                End If


            End If

            Dim taxstr As String
            Dim taxstrtmp As String
            taxstr = ""
            taxstrtmp = ""
            Dim DisForNet As Double

            ' Both discountrs and DisForNet are selected as 0 in the queries, so DisForNet is
            ' always 0 here.
            DisForNet = dt2.Rows(x).Item("discountrs") + dt2.Rows(x).Item("DisForNet")
            ' The line's tax name, quantity, rate, MRP, free quantity and discount percent go in
            ' together with the plan tables. The code below reads the per-tax breakdown left in
            ' taxstr.
            Dim rvalue = pmsCalTaxAmt(asCon, dt2.Rows(x).Item("taxper"), dt2.Rows(x).Item("quantity"), dt2.Rows(x).Item("rate"), dt2.Rows(x).Item("mrp"), dt2.Rows(x).Item("freequantity"), dt2.Rows(x).Item("discountper"), 0, 0, 0, DisForNet, taxstr, dt10, dt11, "PMS", 0, Nothing)

            Dim taxablea As Double = 0
            Dim ratea As Double = 0
            Dim rate As Object
            Dim indexvalue1 As Double
            indexvalue = 0
            TaxableRate1Tmp = 0

            ' Lines with itc 1 are parsed twice: here into the ITC columns 14 to 17, and again
            ' below into the tax columns 7 to 12.
            If Val(dt2.Rows(x).Item("itc")) = 1 Then
                If dt2.Rows(x).Item("itc") = 1 Then
                    If UCase(LTrim(RTrim(dt2.Rows(x).Item("producttype")))) = "G" Then
                        unit = "Inputs"
                    ElseIf UCase(LTrim(RTrim(dt2.Rows(x).Item("producttype")))) = "S" Then
                        unit = "Input services"
                    Else
                        unit = "Inputs"
                    End If
                End If

                ' drarray collects "rowindex,label" once per grid row, taking the label from the
                ' first ITC line in that row. For example, ITC lines on rows 3 and 5 give
                ' "3,Inputs" and "5,Input services".
                PurchaseOrReturn2 = SrNo
                If PurchaseOrReturn2 <> PurchaseOrReturn1 Then
                    ReDim Preserve drarray(q)
                    drarray(q) = PurchaseOrReturn2 & "," & unit
                    q = q + 1
                End If
                PurchaseOrReturn1 = PurchaseOrReturn2
                taxstrtmp = taxstr
                taxstrtmp = taxstrtmp & "|PMS|" & dt2.Rows(x).Item("itc")
                If (taxstr <> "") Then
                    Dim arr() As String
                    Dim arr1() As String
                    Dim counter1 As Integer
                    ' taxstr holds segments joined by "|PMS|", each split on ";". Field 0 is read
                    ' as a rate, field 1 as a taxable amount, field 2 as a tax amount, field 3 as
                    ' a party key and field 5 as a type code of 0, 1, 2 or 4.
                    arr = Split(taxstr, "|PMS|")
                    For counter1 = 0 To arr.Length - 1
                        arr1 = Split(arr(counter1), ";")
                        Dim TaxPartyName As String
                        TaxPartyName = ""
                        TaxPartyName = asFilterParty(dt12, Val(arr1(3)))
                        taxablea = taxablea + Val(arr1(1))

                        If ratea = 0 Then
                            ratea = Val(arr1(0))
                        End If

                        ' Val of an empty string is 0, so the extra non-empty test keeps a missing
                        ' type code out of type 0. Type 0 goes to column 16, type 1 to column 14
                        ' and type 2 to column 15, each showing the running sum for the current
                        ' grid row.
                        If Val(arr1(5)) = 0 And arr1(5) <> "" Then
                            GR7 = GR7 + Val(arr1(2))
                            dtMain.Rows(SrNo)(16) = Format((GR7), "#######0.00")
                        ElseIf Val(arr1(5)) = 1 Then
                            GR5 = GR5 + Val(arr1(2))
                            dtMain.Rows(SrNo)(14) = Format((GR5), "#######0.00")
                        ElseIf Val(arr1(5)) = 2 Then
                            GR6 = GR6 + Val(arr1(2))
                            dtMain.Rows(SrNo)(15) = Format((GR6), "#######0.00")
                        End If

                        If arr1(5) <> "" Then
                            ' Type 4 tax goes to column 17 and is also added to GR13, which rolls
                            ' up into the column-17 total.
                            If Val(arr1(5)) = 4 Then
                                GR8 = GR8 + Val(arr1(2))
                                dtMain.Rows(SrNo)(17) = Format((GR8), "#######0.00")
                                GR13 = GR13 + Val(arr1(2))
                            End If
                        End If
                    Next

                End If
            End If

            ' Every line's breakdown feeds the tax columns, whether or not it is an ITC line: type
            ' 0 to column 11, type 1 to column 9, type 2 to column 10 and type 4 to column 12.
            If taxstr <> "" Then
                Dim arr() As String
                Dim arr1() As String
                Dim counter1 As Integer
                arr = Split(taxstr, "|PMS|")
                For counter1 = 0 To arr.Length - 1
                    arr1 = Split(arr(counter1), ";")
                    Dim TaxPartyName As String
                    TaxPartyName = ""
                    TaxPartyName = asFilterParty(dt12, Val(arr1(3)))
                    taxablea = taxablea + Val(arr1(1))

                    If ratea = 0 Then
                        ratea = Val(arr1(0))
                    End If
                    ' For types 0 and 2, the taxable amount accumulates in TaxableRate1Tmp, which
                    ' restarts at 0 for each dt2 line. Type 1 writes only its own segment, so
                    ' column 7 reflects the latest line of the group. For example, a single type-2
                    ' segment with taxable 1000 shows 1000.00.
                    If Val(arr1(5)) = 0 And arr1(5) <> "" Then
                        TaxableRate1Tmp = TaxableRate1Tmp + Val(arr1(1))
                        dtMain.Rows(SrNo)(7) = Format((TaxableRate1Tmp), "#######0.00")
                        GR9 = GR9 + Val(arr1(2))
                        dtMain.Rows(SrNo)(11) = Format((GR9), "#######0.00")
                    ElseIf Val(arr1(5)) = 1 Then
                        dtMain.Rows(SrNo)(7) = Format(Val(arr1(1)), "#######0.00")
                        GR11 = GR11 + Val(arr1(2))
                        dtMain.Rows(SrNo)(9) = Format(GR11, "#######0.00")
                    ElseIf Val(arr1(5)) = 2 Then
                        TaxableRate1Tmp = TaxableRate1Tmp + Val(arr1(1))
                        dtMain.Rows(SrNo)(7) = Format(TaxableRate1Tmp, "#######0.00")
                        GR10 = GR10 + Val(arr1(2))
                        dtMain.Rows(SrNo)(10) = Format((GR10), "#######0.00")
                    End If
                    If arr1(5) <> "" Then
                        If Val(arr1(5)) = 4 Then
                            GR12 = GR12 + Val(arr1(2))
                            dtMain.Rows(SrNo)(12) = Format((GR12), "#######0.00")
                            GR16 = GR16 + Val(arr1(2))
                        End If
                    End If
                Next
            End If
            ' ratea is the first field-0 value found on this line, or 0 if none. Column 8 shows
            ' its running sum over the group's lines, and GR17 sums it over the whole report. For
            ' ITC lines ratea comes from the first parse, since the second parse sets it only
            ' while it is still 0.
            GR14 = GR14 + Val(ratea)
            dtMain.Rows(SrNo)(8) = Format((GR14), "#######0.00")
            GR17 = GR17 + Val(ratea)
        Next

        Dim PartyCnt, TaxCnt As Integer
        PartyCnt = 0
        TaxCnt = 0
        ' This is the final roll-up for the last grid row, which no following key change would
        ' add.
        GR2 = GR2 + GR9
        GR3 = GR3 + GR10
        GR4 = GR4 + GR11
        GR18 = GR18 + GR7
        GR19 = GR19 + GR6
        GR20 = GR20 + GR5
        GR21 = GR21 + GR13
        Dim stab_SummaryPartyQry2 As DataTable
        ' Distinct values of the two named columns are counted over all rows, including the
        ' leading rows. The counts written to row 1 are these totals less 3, matching the three
        ' leading rows.
        stab_SummaryPartyQry2 = dtMain.DefaultView.ToTable(True, "Summary Of Supplies From Registered Suppliers B2B(3)")
        PartyCnt = stab_SummaryPartyQry2.Rows.Count
        Dim stab_SummaryTaxQry2 As DataTable
        stab_SummaryTaxQry2 = dtMain.DefaultView.ToTable(True, "A1")
        TaxCnt = stab_SummaryTaxQry2.Rows.Count
        dtMain.Rows(1)(0) = PartyCnt - 3
        dtMain.Rows(1)(1) = TaxCnt - 3
        ' Row 1 becomes the totals row, using the same layout as the detail rows. Column 3 holds
        ' gross counted once per document, column 8 the rates, columns 9 to 12 tax by type and
        ' columns 14 to 17 ITC tax by type.
        dtMain.Rows(1)(3) = Format((Gross1), "#######0.00")
        dtMain.Rows(1)(8) = Format((GR17), "#######0.00")
        dtMain.Rows(1)(9) = Format((GR4), "#######0.00")
        dtMain.Rows(1)(10) = Format((GR3), "#######0.00")
        dtMain.Rows(1)(11) = Format((GR2), "#######0.00")
        dtMain.Rows(1)(12) = Format((GR16), "#######0.00")
        dtMain.Rows(1)(14) = Format((GR20), "#######0.00")
        dtMain.Rows(1)(15) = Format((GR19), "#######0.00")
        dtMain.Rows(1)(16) = Format((GR18), "#######0.00")
        dtMain.Rows(1)(17) = Format((GR21), "#######0.00")
        Dim d As Integer
        d = 0
        MaxSrNo = 0
        ' This runs last so these labels replace the provisional column-13 text written per line.
        ' th(0) is the grid row index and th(1) is the label.
        If Not drarray Is Nothing Then
            For d = 0 To UBound(drarray)
                th = Split(drarray(d), ",")
                MaxSrNo = th(0)

                dtMain.Rows(MaxSrNo)(13) = th(1)
            Next
        End If
        ' DataTable.Copy duplicates both structure and data, so later changes to one table do not
        ' reach the other.
        If flag = True Then
            dtmain2 = dtMain.Copy
        End If
    End Sub


End Module
