' Builds report rows in dtMain from documents whose party has a non-empty bstno, one row for each
' run of result lines sharing bstno, document number, gross and rate, then writes counts and grand
' totals into row 1. It first learns which document kinds to include, either from the
' JK_FrmCusparty dialog or from fixed defaults, and turns the category flags into extra SQL filter
' text. It then rebuilds the database table temp as a list of tax plan names with their rate and
' gsttype, and runs the query set for prjname (PMS/JMS, TRA or HMS), each query joined to temp.
' Two passes over the result follow: the first appends one blank dtMain row per group, and the
' second fills those rows from index 3. For each result row it calls pmsCalTaxAmt with the
' taxplan, taxplanstructure and temp-to-account tables loaded here.
Partial Module pmsMdlGSTReports
    Private Sub MR_PrepairDataTableWithqueryGSTR1(dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDb.OleDbConnection,
                                               Optional useCusParty As Boolean = True, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False,
                                               Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False,
                                               Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False)
        ' A failing step, such as a failed query or a missing column, ends the report with its
        ' message.
        On Error GoTo DataFailed

        Dim dttaxst As New DataTable
        Dim dttaxst1 As New DataTable
        Dim DT_R2 As New DataTable
        ' Per-group running sums for columns 11 and 12; both restart whenever the grouping key
        ' changes in the second pass, so a group spread over several result rows shows their
        ' combined amount.
        Dim pdTot1 As Double
        Dim pdTot2 As Double
        ' Grand total of field 2 of every type-3 and type-4 breakdown entry across all rows,
        ' written to row 1 column 12 at the end.
        Dim pdtotalt As Double

        ' Grand total of each result row's first non-zero field 0, written to row 1 column 11.
        Dim pdHs As Double
        Dim pdHt As Double
        Dim pdHtt As Double
        Dim plRowNO As Integer
        ' Index of the dtMain row being filled in the second pass; it starts at 2 and steps up on
        ' each key change, so the first group lands on row 3. After the loops it is reused for a
        ' distinct count.
        Dim plGrpat As Integer
        ' For HMS, a code from 1 to 7 that picks which document kinds are queried; after the loops
        ' it is reused for a second distinct count.
        Dim plGrpCnt As Integer
        Dim plgrprowno As Integer
        Dim momo As Integer
        ' Sum of gross taken once per document (invno plus doctype), reported in row 1 column 4.
        Dim pdTotGross As Double

        Dim pdTAmt As Double
        Dim pdTAmt1 As Double

        Dim pstr As String = ""
        Dim pstr1 As String = ""
        Dim pstr2 As String = ""
        Dim pstr3 As String
        Dim pstr4 As String
        Dim pstr5 As String
        Dim pstr6 As String
        Dim pstr7 As String
        Dim pstr8 As String
        Dim pstr9 As String
        Dim pstr10 As String
        Dim pstr11 As String

        ' Set by ExNilAll, ExAll and NilAll; either one being true adds a zero-percent plan query
        ' to the temp list. plTaxNil stands for product category 3 and plTax0 for category 2.
        Dim plTax0 As Boolean = False
        Dim plTaxNil As Boolean = False

        Dim dttaxplan As New DataTable
        Dim dttaxplanST As New DataTable
        Dim dtparty As New DataTable
        Dim dtComp As New DataTable

        Dim dtB2CS As New DataTable
        pdTotGross = 0
        pdtotalt = 0
        pdHs = 0
        ' Loaded once and handed to pmsCalTaxAmt for every result row; dtparty also feeds
        ' asFilterParty.
        dttaxplan = pmsFillTable("Select * from taxplan", asCon)
        dttaxplanST = pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = pmsFillTable("select * from Party", asCon)
        dtComp = pmsFillTable("select * from Company", asCon)
        ' The passed FromDate and ToDate are replaced by P_Dt1 and P_Dt2, so every date filter
        ' below uses those two values.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)
        Dim plrtno As Integer
        Dim strQry As String
        Dim strQry1 As String
        Dim plpartytype As Integer
        ' plrtno is 1 for sales, 2 for transfer-outs (for TRA, challans) and 3 for both. It stays
        ' 1 when the dialog leaves both of its first two rows unchecked, and also for HMS, which
        ' uses plGrpCnt for its own choice.
        plrtno = 1
        strQry = ""
        strQry1 = ""
        plpartytype = 0
        plGrpCnt = 0
        pstr5 = ""
        pstr6 = ""
        pstr7 = ""
        pstr8 = ""
        pstr9 = ""
        pstr10 = ""

        If useCusParty = True Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                pstr7 = "|SL|SALE,TRANSFEROUT"
                pstr8 = "Select All"
                pstr9 = "1000"
                pstr10 = "1"
                ' After this call the selection grid of JK_FrmCusparty is read; rows 0 and 1 are
                ' taken as the sale and transfer-out choices.
                JK_LoadCusparty(pstr7, 1, pstr8, pstr9, pstr10, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' Cancelling the dialog leaves dtMain untouched and returns without any message.
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' Both rows checked gives 3, only row 0 gives 1, only row 1 gives 2, and neither
                ' leaves the default 1.
                If (JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True) And (JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True) Then
                    plrtno = 3 'both
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        plrtno = 1 'sale
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            plrtno = 2 'transferout
                        End If
                    End If
                End If
                ' Closed only after the grid has been read, because the checkbox values are taken
                ' from the open form.
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "TRA" Then
                ' Same reading as for PMS, with rows 0 and 1 standing for bills and consignments;
                ' plrtno 2 later selects the challan queries.
                pstr7 = "|SL|BILL,CONSIGNMENT"
                pstr8 = "Select All"
                pstr9 = "1000"
                pstr10 = "1"
                JK_LoadCusparty(pstr7, 1, pstr8, pstr9, pstr10, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                If (JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True) And (JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True) Then
                    plrtno = 3 'both
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        plrtno = 1 'sale
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            plrtno = 2 'transferout
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then
                pstr7 = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                pstr8 = "Select All"
                pstr9 = "1000"
                pstr10 = "1"
                JK_LoadCusparty(pstr7, 1, pstr8, pstr9, pstr10, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' The three checkboxes act as bits: row 0 (checkout) adds 4, row 1 (restaurant)
                ' adds 2, row 2 (food and service) adds 1. Example: rows 0 and 2 checked give 5,
                ' which later runs the checkout and food-and-service queries. Nothing checked is
                ' treated as all three, 7.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then 'cht ret
                            plGrpCnt = 7
                        Else 'cht surs
                            plGrpCnt = 6
                        End If
                    Else 'cht fns
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            plGrpCnt = 5
                        Else
                            plGrpCnt = 4
                        End If
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then 'rt fns
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            plGrpCnt = 3
                        Else
                            plGrpCnt = 2
                        End If
                    Else ' ft
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then 'ft
                            plGrpCnt = 1
                        Else
                            plGrpCnt = 7
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            End If
        Else
            ' Without the dialog, PMS, JMS and TRA report sales only (plrtno 1), and HMS reports
            ' all three kinds (7).
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                plrtno = 1
            ElseIf UCase(prjname) = "HMS" Then
                plGrpCnt = 7
            End If
        End If

        Dim dttemp As New DataTable
        Dim dttemp1 As New DataTable
        Dim dttemp2 As New DataTable
        Dim dtassign As New DataTable
        pstr = ""
        pstr1 = ""
        pstr2 = ""
        pstr3 = ""
        pstr4 = ""
        pstr5 = ""
        pstr6 = ""
        pstr11 = ""
        ' Each *All flag replaces pstr with one extra OR term on product.gstProdCategory, so only
        ' the last true one among ExNilAll, ExAll, NilAll and NonGstAll decides the term. Example:
        ' ExNilAll with NonGstAll adds category 4 only, while plTaxNil and plTax0 both stay set.
        If ExNilAll Then
            pstr = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
            plTaxNil = True
            plTax0 = True
        End If
        ' The *Hsn flags and NonOpt clear every filter string set above but leave plTaxNil and
        ' plTax0 as they are.
        If ExNilHsn Then
            pstr = ""
            pstr1 = ""
            pstr2 = ""
            pstr3 = ""
            pstr4 = ""
            pstr5 = ""
            pstr6 = ""
            pstr11 = ""
        End If
        If ExAll Then
            pstr = " or product.gstProdCategory=3 "
            plTaxNil = True
        End If
        If ExHsn Then
            pstr = ""
            pstr1 = ""
            pstr2 = ""
            pstr3 = ""
            pstr4 = ""
            pstr5 = ""
            pstr6 = ""
            pstr11 = ""
        End If
        If NilAll Then
            pstr = " or product.gstProdCategory=2 "
            plTax0 = True
        End If
        If NilHsn Then
            pstr = ""
            pstr1 = ""
            pstr2 = ""
            pstr3 = ""
            pstr4 = ""
            pstr5 = ""
            pstr6 = ""
            pstr11 = ""
        End If
        If NonGstAll Then
            pstr = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn Then

            pstr = ""
            pstr1 = ""
            pstr2 = ""
            pstr3 = ""
            pstr4 = ""
            pstr5 = ""
            pstr6 = ""
            pstr11 = ""
        End If
        If NonOpt Then
            pstr = ""
            pstr1 = ""
            pstr2 = ""
            pstr3 = ""
            pstr4 = ""
            pstr5 = ""
            pstr6 = ""
            pstr11 = ""
        End If
        Dim strRet1 As String = ""

        ' temp is a database table shared by every run. It is emptied here because the loop below
        ' adds a row per plan name and the report queries join to it by name, so leftover rows
        ' with the same name would duplicate report lines.
        strQry = "delete * from temp"
        dttemp = pmsFillTable(strQry, asCon)

        ' Plans on the GSTTYPE=1 accounts are listed at half their percent, so an 18 plan gives
        ' 9. Other plans are listed at their full percent. Plans at percent 0 come in only
        ' through the zero-rate queries.
        strQry = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0 and percent > 0 "
        ' This ORDER BY ends up last in the union built below, so the whole combined plan list is
        ' sorted by per1 and then taxname.
        strQry1 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) and percent > 0 order by per1,taxname"

        ' When both plTaxNil and plTax0 are set, the query covering categories 2 and 3 is chosen.
        If plrtno = 1 Then
            ' Each zero-rate query lists plan names with percent 0 and TAXINQTY 0 that occur on
            ' lines of the chosen product category within the dates, and tags them with gsttype
            ' 555. Dates go into # literals as MM/dd/yyyy; the escaped slash keeps the culture's
            ' date separator out. HMS also takes this sale branch, because plrtno keeps its
            ' default of 1 there.
            If plTaxNil = True And plTax0 = False Then
                pstr5 = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            Else
                If plTax0 = True And plTaxNil = False Then
                    pstr5 = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "

                Else
                    If plTaxNil And plTax0 Then
                        pstr5 = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
                    End If
                End If
            End If


            ' pstr10 held "1" from the dialog setup; it is overwritten here, and the union below
            ' reads it only when a zero-rate flag is set.
            pstr10 = pstr5
        ElseIf plrtno = 2 Then
            ' Transfer-outs only: the same three cases are run against Transferout and its detail
            ' lines.
            If plTaxNil = True And plTax0 = False Then
                pstr6 = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            Else
                If plTax0 = True And plTaxNil = False Then
                    pstr6 = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "

                Else
                    If plTaxNil And plTax0 Then
                        pstr6 = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
                    End If
                End If
            End If


            pstr10 = pstr6
        ElseIf plrtno = 3 Then
            ' Both kinds: the sale and transfer-out queries are built separately and merged below.
            If plTaxNil = True And plTax0 = False Then
                pstr5 = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            Else
                If plTax0 = True And plTaxNil = False Then
                    pstr5 = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
                Else
                    If plTaxNil And plTax0 Then
                        pstr5 = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0  and taxplan.TAXINQTY=0 "
                    End If
                End If
            End If

            If plTaxNil = True And plTax0 = False Then
                pstr6 = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            Else
                If plTax0 = True And plTaxNil = False Then
                    pstr6 = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
                Else
                    If plTaxNil And plTax0 Then
                        pstr6 = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
                    End If
                End If
            End If

            ' The outer SELECT DISTINCT keeps a plan name that occurs on both sales and transfers
            ' only once in temp.
            pstr10 = "Select distinct taxname,per1,gsttype from (" + pstr5 + " union all " + pstr6 + ")"
        End If

        ' Without a zero-rate flag, percent-0 plans never enter temp, so lines taxed with them
        ' drop out of the report queries, which require a temp.dinteger value.
        If plTaxNil = True Or plTax0 = True Then
            dttemp = pmsFillTable(strQry + " union all " + pstr10 + " union all " + strQry1, asCon)
        Else
            dttemp = pmsFillTable(strQry + " union all " + strQry1, asCon)
        End If

        For a As Integer = 0 To dttemp.Rows.Count - 1
            ' Each plan becomes one temp row. The name has single quotes doubled for the SQL
            ' literal, and the rate is written with the invariant culture so 2.5 stays "2.5"
            ' rather than "2,5", which would split into two values. gsttype goes in as is.
            strQry = "insert into temp(dstring,ddouble,dinteger) values ('" + Replace(dttemp.Rows(a)(0).ToString, "'", "''") + "'," & Convert.ToString(dttemp.Rows(a)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dttemp.Rows(a)(2) & ")"
            dtassign = pmsFillTable(strQry, asCon)
        Next
        ' dttemp2 maps each temp name to its taxplan account and is passed to pmsCalTaxAmt for
        ' every row.
        strQry = "Select temp.*,Taxplan.account from temp left join Taxplan on temp.dstring=Taxplan.taxname"
        dttemp2 = pmsFillTable(strQry, asCon)
        dttemp.Dispose()
        dtassign.Dispose()
        ' Both PMS/JMS queries sum quantities, tax and discounts per invoice, product, batch, rate
        ' and price, and keep only parties with a non-empty bstno. The condition temp.dinteger <>
        ' 4 also drops lines whose taxper has no temp row, because a comparison with NULL is not
        ' true. Categories 0, 1 and NULL pass, plus any extra pstr term. Transfer-outs also need
        ' postinginaccount = -1, the Access value for True.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            'sale 
            pstr3 = "SELECT  'S' as doctype" +
                        ",sale.invno" +
                        ",sale.SeriesName" +
                        ",sale.csno " +
                        ", sale.invdate" +
                        ", sale.pcode as PartyCode" +
                        ", party.pname as PartyName" +
                        ", party.bstno" +
                        ", Party.STATECODE" +
                        ",  StateMaster.StateName" +
                        ", sale.gross" +
                        ", product.pno1 as ProductCode" +
                        ",  product.pname as ProductName" +
                        ", product.ProdPack as HSNCode" +
                        ", product.producttype" +
                        ",product.gstProdCategory" +
                        ", saledetail.batchno" +
                        ", sum(saledetail.quantity) as quantity" +
                        ",  sum(saledetail.freequantity) as freequantity" +
                        ", sum(saledetail.repqty) as repqty" +
                        ", saledetail.taxper" +
                        ", sum(saledetail.tax) as tax" +
                        ",  sale.orderno" +
                        ", sale.orderdate" +
                        ", saledetail.discountper" +
                        ", sum(saledetail.discountrs) as discountrs" +
                        ", sum(saledetail.DisForNet) as DisForNet" +
                        ", saledetail.rate" +
                        ", saledetail.mrp" +
                        ",sale.invtype as StateType" +
                        ", '' as RetInvno" +
                        ", Null as RetInvDate" +
                        ",0 as  ReverseChargeBasis" +
                        ", temp.ddouble " +
                        ", temp.dinteger" +
                        " FROM ((((sale" + _
                        " LEFT JOIN saledetail ON sale.invno = saledetail.invno)" + _
                        " LEFT JOIN product ON saledetail.pno1 = product.pno1) " + _
                        " LEFT JOIN party ON sale.pcode = party.pcode)" + _
                        " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" + _
                        " LEFT JOIN temp ON saledetail.taxper = temp.dstring" +
                        " where party.bstno <>'' and sale.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# " +
                        " and (product.gstProdCategory=1 or product.gstProdCategory=0 " + pstr + " " + pstr1 + " " + pstr2 + "  or product.gstProdCategory is null )" +
                        " and temp.dinteger <> 4  " +
                        " group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper,  sale.orderno, sale.orderdate, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype, temp.ddouble , temp.dinteger"

            'transferout
            pstr4 = " SELECT  'T' as doctype" +
                        ",transferout.invno" +
                        ",'' as seriesname" +
                        ",transferout.csno " +
                        ", transferout.invdate" +
                        ", transferout.pcode as PartyCode" +
                        ", party.pname as PartyName" +
                        ", party.bstno" +
                        ", party.STATECODE" +
                        ",  StateMaster.StateName" +
                        ", transferout.gross" +
                        ", product.pno1 as ProductCode" +
                        ",  product.pname as ProductName" +
                        ", product.ProdPack as HSNCode" +
                        ", product.producttype" +
                        ",product.gstProdCategory" +
                        ", transferoutdetail.batchno" +
                        ", sum(transferoutdetail.quantity) as quantity" +
                        ",  sum(transferoutdetail.freequantity) as freequantity" +
                        ", sum(transferoutdetail.repqty) as repqty" +
                        ", transferoutdetail.taxper" +
                        ", sum(transferoutdetail.tax) as tax" +
                        ",  transferout.orderno" +
                        ", transferout.orderdate" +
                        ", transferoutdetail.discountper" +
                        ", sum(transferoutdetail.discountrs) as discountrs" +
                        ", sum(transferoutdetail.DisForNet) as DisForNet " +
                        ", transferoutdetail.rate" +
                        ", transferoutdetail.mrp" +
                        ",transferout.invtype as StateType" +
                        ", '' as RetInvno" +
                        ", Null as RetInvDate" +
                        ",0 as  ReverseChargeBasis" +
                        ", temp.ddouble " +
                        ", temp.dinteger" +
                        " FROM ((((transferout" + _
                        " LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno)" + _
                        " LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) " + _
                        " LEFT JOIN party ON transferout.pcode = party.pcode)" + _
                        " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" + _
                        " LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring" +
                        " where party.bstno <>'' and transferout.postinginaccount=-1 AND transferout.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "#" +
                        " and (product.gstProdCategory=1 or product.gstProdCategory=0 " +
                        pstr + " " + pstr1 + " " + pstr2 + " or product.gstProdCategory is null )" +
                        " and temp.dinteger <> 4 " +
                        " group by transferout.invno,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, transferout.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper,  transferout.orderno, transferout.orderdate, transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype, temp.ddouble , temp.dinteger"

            ' plrtno picks sales, transfers or both; the two SELECTs share one column list, so
            ' UNION ALL lines them up by position.
            If plrtno = 3 Then
                strRet1 = pstr3 + " union all " + pstr4
            ElseIf plrtno = 2 Then
                strRet1 = pstr4
            ElseIf plrtno = 1 Then
                strRet1 = pstr3

            End If
            ' Rows sharing date, series, csno and rate come out next to each other, which the
            ' grouping passes depend on, since they compare each row only with the previous one.
            dttemp1 = pmsFillTable(strRet1 + " order by  invdate,seriesname,csno, temp.ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "TRA" Then
            ' minbftot is a threshold: a sale or challan is listed only if its gross exceeds it.
            Dim minbftot As Integer = 0
            Dim plst As Integer

            ' Only the first matching parameter row is read; a missing or empty value leaves
            ' minbftot at 0.
            dttaxst1 = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If dttaxst1.Rows.Count > 0 Then
                If dttaxst1.Rows(0).Item("FieldValue1").ToString <> "" Then
                    ' Val returns a Double that is rounded into the Integer, so "1000.6" becomes
                    ' 1001.
                    minbftot = Val(dttaxst1.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                minbftot = 0
            End If
            dttaxst1.Dispose()
            ' plst is the B2B rate in percent from TAXPERCENTFORB2B, with a default of 5; nil-tax
            ' sales and challans are reported under the plan whose percent is half of it.
            plst = 5
            dttaxst1 = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If dttaxst1.Rows.Count > 0 Then
                If dttaxst1.Rows(0).Item("FieldValue1").ToString <> "" Then
                    plst = Val(dttaxst1.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                plst = 5
            End If
            dttaxst1.Dispose()

            'sale Q1
            pstr1 = "SELECT distinct 'S' as doctype" +
                       ",sale.invno" +
                       ",sale.SeriesName" +
                       ",val(sale.invno) AS csno " +
                       ", sale.invdate" +
                       ", sale.pcode as PartyCode" +
                       ", party.address3 as PartyName" +
                       ", party.faxno as bstno" +
                       ", Party.STATECODE" +
                       ",  StateMaster.StateName" +
                       ", sale.gross" +
                       ", sale.TotalPks AS QUANTITY" +
                       ", saledetail.freequantity" +
                       ", saledetail.repqty" +
                       ", sale.TAXPLAN AS TAXPER" +
                       ", saledetail.tax" +
                       ",  saledetail.discountper" +
                       ", saledetail.discountrs" +
                       ", 0 AS DisForNet" +
                       ", 0 as rate" +
                       ", 0 as mrp" +
                       ",iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal" +
                       ",0 as  ReverseChargeBasis" +
                       ", temp.ddouble " +
                       ", temp.dinteger" +
                       " FROM (((((sale" +
                       " LEFT JOIN saledetail ON sale.invno = saledetail.invno)" +
                       " LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno) " +
                       " LEFT JOIN party ON sale.pcode = party.pcode)" +
                       " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" +
                       " LEFT JOIN temp ON sale.TAXPLAN = temp.dstring" +
                       " where party.faxno <>'' and sale.taxper<>0 and sale.gross > " & minbftot &
                       " and sale.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# " +
                       " and temp.dinteger <> 4 "

            ' Looks up the plan whose percent equals plst/2, so 5 gives 2.5; when several match,
            ' the first name in sort order is used. The invariant culture keeps a decimal point in
            ' the SQL text.
            strQry = " select distinct taxname from taxplan where percent=" & Convert.ToString(plst / 2, System.Globalization.CultureInfo.InvariantCulture) & " order by taxname"
            dttaxst = pmsFillTable(strQry, asCon)
            Dim halfTaxName As String = ""
            ' With no matching plan the name stays empty, so nil rows carry an empty taxper.
            ' Quotes are doubled because the name is inlined as a literal.
            If dttaxst.Rows.Count > 0 Then halfTaxName = Replace(dttaxst.Rows(0).Item("taxname").ToString, "'", "''")
            'SALE NIL
            pstr2 = "SELECT distinct  'S' as doctype" +
                       ",sale.invno" +
                       ",sale.SeriesName" +
                       ",val(sale.invno) AS csno " +
                       ", sale.invdate" +
                       ", sale.pcode as PartyCode" +
                       ", party.address3 as PartyName" +
                       ", party.faxno as bstno" +
                       ", Party.STATECODE" +
                       ",  StateMaster.StateName" +
                       ", sale.gross" +
                       ", sale.TotalPks AS QUANTITY" +
                       ", saledetail.freequantity" +
                       ", saledetail.repqty" +
                       ", '" & halfTaxName & "'" +
                       "  AS TAXPER" +
                       ", saledetail.tax" +
                       ", " +
                       " saledetail.discountper" +
                       ", saledetail.discountrs" +
                       ", 0 AS DisForNet" +
                       ", 0 as rate" +
                       ", 0 as mrp" +
                       ",iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal" +
                       ",0 as  ReverseChargeBasis" +
                       ", " & Convert.ToString(plst / 2, System.Globalization.CultureInfo.InvariantCulture) &
                       " as ddouble " +
                       ", 0 as dinteger" +
                       " FROM (((((sale" +
                       " LEFT JOIN saledetail ON sale.invno = saledetail.invno)" +
                       " LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno) " +
                       " " +
                       " LEFT JOIN party ON sale.pcode = party.pcode)" +
                       " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" +
                       " " +
                       " where party.faxno <>'' and sale.taxper=0 and sale.gross > " & minbftot &
                       " and sale.invdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# " +
                       "  "

            'Chalan Billno=0 with tax
            pstr3 = "SELECT distinct 'U' as doctype" +
                       ",chalan.cno as invno" +
                       ",'' as SeriesName" +
                       ",0 AS csno " +
                       ", chalan.cdate as invdate" +
                       ", chalan.ccode as PartyCode" +
                       ", party.address3 as PartyName" +
                       ", party.faxno as bstno" +
                       ", Party.STATECODE" +
                       ",  StateMaster.StateName" +
                       ",chalan.rtotal as gross" +
                       ", chalan.Pks AS QUANTITY" +
                       ", 0 as freequantity" +
                       ", 0 as repqty" +
                       ", chalan.TAXPLAN AS TAXPER" +
                       ", 0 as tax" +
                       ",  0 as discountper" +
                       ", 0 as discountrs" +
                       ", 0 AS DisForNet" +
                       ", 0 as rate" +
                       ", 0 as mrp" +
                       ",chalan.gtotal" +
                       ",0 as  ReverseChargeBasis" +
                       ", temp.ddouble " +
                       ", temp.dinteger" +
                       " FROM (((chalan" +
                       " LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno) " +
                       "  LEFT JOIN party ON chalan.ccode = party.pcode)" +
                       " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" +
                       " LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring" +
                       " where party.faxno <>'' and chalan.billno='0' and chalan.taxper<>0 and chalan.rtotal > " & minbftot &
                       " and chalan.cdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# " +
                       " and temp.dinteger <> 4 "

            'Chalan Billno=0 without tax
            pstr4 = "SELECT distinct 'U' as doctype" +
                       ",chalan.cno as invno" +
                       ",'' as SeriesName" +
                       ",0 AS csno " +
                       ", chalan.cdate as invdate" +
                       ", chalan.ccode as PartyCode" +
                       ", party.address3 as PartyName" +
                       ", party.faxno as bstno" +
                       ", Party.STATECODE" +
                       ",  StateMaster.StateName" +
                       ",chalan.rtotal as gross" +
                       ", chalan.Pks AS QUANTITY" +
                       ", 0 as freequantity" +
                       ", 0 as repqty" +
                       ", '" & halfTaxName & "'" +
                       "  AS TAXPER" +
                       ", 0 as tax" +
                       ", " +
                       " 0 as discountper" +
                       ", 0 as discountrs" +
                       ", 0 AS DisForNet" +
                       ", 0 as rate" +
                       ", 0 as mrp" +
                       ",chalan.gtotal" +
                       ",0 as  ReverseChargeBasis" +
                       ", " & Convert.ToString(plst / 2, System.Globalization.CultureInfo.InvariantCulture) &
                       " as ddouble " +
                       ", 0 as dinteger" +
                       " FROM (((chalan" +
                       " LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno) " +
                       " " +
                       " LEFT JOIN party ON chalan.ccode = party.pcode)" +
                       " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)" +
                       " " +
                       " where party.faxno <>'' and chalan.billno='0' and chalan.taxper=0 and chalan.rtotal > " & minbftot &
                       " and chalan.cdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# " +
                       "  "

            ' The TRA queries take the party name from address3 and bstno from faxno, use
            ' val(invno) as csno, and carry gtotal (TaxAmountOn when positive, else total) for
            ' pmsCalTaxAmt. Taxed documents join temp through their TAXPLAN. Nil ones (taxper 0)
            ' get halfTaxName and plst/2 as constants and have no temp join. plrtno 1 takes the
            ' two sale queries, 2 the two challan queries with billno '0', and 3 all four.
            If plrtno = 1 Then
                strRet1 = pstr1 + " union all " + pstr2
            ElseIf plrtno = 2 Then
                strRet1 = pstr3 + " union all " + pstr4
            ElseIf plrtno = 3 Then
                strRet1 = pstr1 + " union all " + pstr2 + " union all " + pstr3 + " union all " + pstr4
            End If

            dttemp1 = pmsFillTable(strRet1 + " order by  invdate,seriesname,csno, ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "HMS" Then
            'Checkout
            pstr9 = ""
            ' Checkout lines take bstno, name and state from the linked check-in, days as
            ' quantity, and the line rate as both rate and mrp; the room's category must be 0, 1
            ' or NULL.
            pstr3 = "SELECT  'C' as doctype" +
                               ", Checkout.CheckOutNo as invno" +
                               " , Checkout.CheckOutDate AS invdate" +
                               ", checkin.bstno AS bstno" +
                               ",checkin.name as PartyName" +
                               ", checkin.statecode AS STATECODE" +
                               ",  StateMaster.StateName" +
                               ", Checkout.gross" +
                               ",checkoutdetail.Days AS quantity" +
                               ",  0 as freequantity" +
                               ", checkoutdetail.TaxPer" +
                               ", " +
                               " checkoutdetail.Disper as discountper" +
                               ", 0 as discountrs" +
                               ", 0 as DisForNet" +
                               ", checkoutdetail.Rate" +
                               ", checkoutdetail.Rate as mrp,0 as ReverseChargeBasis,temp.ddouble , temp.dinteger" +
                               " FROM ((((checkout" +
                               " LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo)" +
                               " LEFT JOIN room ON checkoutdetail.roomno = room.roomno) " +
                               " LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno)" +
                               " left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode)" +
                               " LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring" +
                               " where checkin.bstno <>'' and Checkout.CheckOutDate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "# " +
                               " and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) " +
                               "and temp.dinteger <> 4 "
            ' Restaurant bill numbers drop the BILLSERIES prefix before val: with BILLSERIES "RB"
            ' and BILLNO "RB12", MID starts at position 3 and gives 12. With no series, the whole
            ' BILLNO goes to val.
            pstr9 = " SELECT  'R' as doctype" +
                           ", val(IIF(ISNULL(BILLSERIES),RestaurentBill.BILLNO,MID(RestaurentBill.BILLNO,LEN(BILLSERIES)+1,LEN(RestaurentBill.BILLNO)))) as invno" +
                           " , restaurentbill.Billdate as invdate" +
                           ", restaurentbill.bstno" +
                           ",'' as PartyName" +
                           ", restaurentbill.STATECODE" +
                           ",  StateMaster.StateName" +
                           ", RestaurentBill.gross" +
                           ", RestaurentBilldetail.qty as quantity" +
                           ",  " +
                           " 0  as freequantity" +
                           ", RestaurentBilldetail.taxper" +
                           ", " +
                           " RestaurentBilldetail.Disper as discountper" +
                           ", 0 as discountrs" +
                           ", 0 as DisForNet" +
                           ", RestaurentBilldetail.rate" +
                           ", RestaurentBilldetail.rate as mrp," +
                           " temp.ddouble , temp.dinteger" +
                           " FROM ((((RestaurentBill" +
                           " LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno)" +
                           " LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno) " +
                           " left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode)" +
                           " LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring)LEFT JOIN RESTAURENT ON RestaurentBill.RestaurentNo=RESTAURENT.SNO " +
                           " where restaurentbill.bstno <>'' " +
                           " AND restaurentbill.Billdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "#" +
                           " and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) " +
                           "and temp.dinteger <> 4 "
            ' Wrapping the restaurant SELECT as a derived table gives it the same column list and
            ' order as the checkout query and adds the ReverseChargeBasis column it lacks, so the
            ' unions below line up by position.
            strQry1 = "SELECT  doctype, invno , invdate, bstno, PartyName, STATECODE, StateName, gross, quantity, freequantity, taxper,  discountper, discountrs, DisForNet, rate, mrp, 0 as ReverseChargeBasis, ddouble , dinteger from (" + pstr9 + ")as mr"
            'food and service
            pstr10 = " SELECT  'F' as doctype" +
                           ",val(FoodNServiceBill.Billno) as invno" +
                           " , FoodNServiceBill.Billdate as invdate" +
                           ", FoodNServiceBill.bstno" +
                           ",'' as PartyName" +
                           ", FoodNServiceBill.STATECODE" +
                           ",  StateMaster.StateName" +
                           ", FoodNServiceBill.gross" +
                           ", Foodbilldetail.qty as quantity" +
                           ",  " +
                           " 0  as freequantity" +
                           ", FoodBilldetail.taxper" +
                           ", " +
                           " Foodbilldetail.Disper as discountper" +
                           ", 0 as discountrs" +
                           ", 0 as DisForNet," +
                           " Foodbilldetail.Rate," +
                           " Foodbilldetail.Rate as mrp," +
                           " 0 as ReverseChargeBasis, temp.ddouble , temp.dinteger" +
                           " FROM (((FoodNServiceBill" +
                           " LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno)" +
                           " LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno) " +
                           " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode)" +
                           " LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring" +
                           " where FoodNServiceBill.bstno <>''" +
                           " " +
                           " AND FoodNServiceBill.Billdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "#" +
                           " and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) " + _
                           "and temp.dinteger <> 4 "

            ' Service lines are tagged 'F' too, so in the report they share the F&S- prefix with
            ' food lines; here the service's own category is checked.
            pstr11 = " SELECT  'F' as doctype" +
                           ", val(FoodNServiceBill.Billno) as invno" +
                           " , FoodNServiceBill.Billdate as invdate" +
                           ", FoodNServiceBill.bstno" +
                           ",'' as PartyName" +
                           ", FoodNServiceBill.STATECODE" +
                           ",  StateMaster.StateName" +
                           ", FoodNServiceBill.gross" +
                           ", ServiceBilldetail.qty as quantity" +
                           ",  " +
                           " 0  as freequantity" +
                           ", ServiceBilldetail.taxper" +
                           ", " +
                           " ServiceBilldetail.Disper as discountper" +
                           ", 0 as discountrs" +
                           ", 0 as DisForNet," +
                           " ServiceBilldetail.Rate," +
                           " ServiceBilldetail.Rate as mrp," +
                           " 0 as ReverseChargeBasis, temp.ddouble , temp.dinteger" +
                           " FROM (((FoodNServiceBill" +
                           " LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno)" +
                           " LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno) " +
                           " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode)" +
                           " LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring" +
                           " where FoodNServiceBill.bstno <>''" +
                           " " +
                           " AND FoodNServiceBill.Billdate between #" + Format(FromDate, "MM\/dd\/yyyy") + "# and #" + Format(ToDate, "MM\/dd\/yyyy") + "#" +
                           " and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) " + _
                           "and temp.dinteger <> 4 "

            ' UNION ALL keeps a food row and a service row that match in every column.
            pstr10 = pstr10 & " union all " & pstr11
            strQry = ""
            ' plGrpCnt chooses the union: 7 takes all three kinds, 6 checkout and restaurant, 5
            ' checkout and food-and-service, 4 checkout only, 3 restaurant and food-and-service, 2
            ' restaurant only, 1 food-and-service only.
            If plGrpCnt = 7 Then
                'cht ret
                If strQry1 <> "" And pstr10 <> "" Then
                    strQry = pstr3 + " union all " + strQry1 + " union all " + pstr10 + " order by  invdate,invno, temp.ddouble,taxper"
                Else
                    strQry = pstr3 + " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If
            ElseIf plGrpCnt = 6 Then 'cht srs
                If strQry1 <> "" Then
                    strQry = pstr3 + " union all " + strQry1 + " order by  invdate,invno, temp.ddouble,taxper"
                Else
                    strQry = pstr3 + " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If
            ElseIf plGrpCnt = 5 Then 'cht fns
                If pstr10 <> "" Then
                    strQry = pstr3 + " union all " + pstr10 + " order by  invdate,invno, temp.ddouble,taxper"
                Else
                    strQry = pstr3 + " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If
            ElseIf plGrpCnt = 4 Then 'cht
                strQry = pstr3 + " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
            ElseIf plGrpCnt = 3 Then
                If strQry1 <> "" And pstr10 <> "" Then
                    strQry = strQry1 + " union all " + pstr10 + " order by  invdate,invno, temp.ddouble,taxper"
                End If
            ElseIf plGrpCnt = 2 Then
                If strQry1 <> "" Then
                    strQry = strQry1 + " order by invdate,invno, ddouble,taxper"
                End If
            ElseIf plGrpCnt = 1 Then
                If pstr10 <> "" Then
                    strQry = pstr10 + " order by  invdate,invno, temp.ddouble,taxper"
                End If
            End If

            dttemp1 = pmsFillTable(strQry, asCon)
        End If

        ' pstr1 and pstr10 (previous document number and type) and pstr6 (previous grouping key)
        ' start empty. Every key contains spaces and every doctype is non-empty, so the first row
        ' always starts a group and counts its gross.
        pstr = ""
        pstr1 = ""
        pstr2 = ""
        pstr3 = ""
        pstr10 = ""
        pstr11 = ""
        pstr6 = ""
        pstr7 = ""
        pdTot2 = 0
        pdTot1 = 0
        plRowNO = 0
        ' First pass: appends one blank dtMain row per group, a group being a run of consecutive
        ' rows whose bstno, invno, gross and ddouble text match, ignoring case. Example: one
        ' invoice with lines at 9, 9 and 2.5 percent, sorted 2.5, 9, 9, makes two groups.
        For momo = 0 To dttemp1.Rows.Count - 1
            pstr7 = dttemp1.Rows(momo).Item("bstno").ToString + " " + dttemp1.Rows(momo).Item("InvNo").ToString + " " + dttemp1.Rows(momo).Item("gross").ToString + " " + dttemp1.Rows(momo).Item("ddouble").ToString
            If UCase(pstr7) <> UCase(pstr6) Then
                Dim drw1 As DataRow = dtMain.NewRow
                dtMain.Rows.Add(drw1)
            End If
            pstr6 = dttemp1.Rows(momo).Item("bstno").ToString + " " + dttemp1.Rows(momo).Item("InvNo").ToString + " " + dttemp1.Rows(momo).Item("gross").ToString + " " + dttemp1.Rows(momo).Item("ddouble").ToString
        Next
        pstr7 = ""
        pstr6 = ""
        ' The second pass repeats the same key test, so it meets exactly as many groups as rows
        ' were appended. Starting at 2, the first key change moves to row 3, so dtMain is expected
        ' to begin with rows 0 to 2, of which row 1 takes the totals.
        plGrpat = 2
        Dim bln4 As Boolean = False
        plgrprowno = 3
        momo = 0
        plGrpCnt = 0
        For momo = 0 To dttemp1.Rows.Count - 1
            pstr7 = dttemp1.Rows(momo).Item("bstno").ToString + " " + dttemp1.Rows(momo).Item("InvNo").ToString + " " + dttemp1.Rows(momo).Item("gross").ToString + " " + dttemp1.Rows(momo).Item("ddouble").ToString
            If UCase(pstr7) <> UCase(pstr6) Then
                plGrpat += 1
                ' Per-group sums restart with each new group.
                pdTot2 = 0
                pdTot1 = 0
            End If
            pstr6 = dttemp1.Rows(momo).Item("bstno").ToString + " " + dttemp1.Rows(momo).Item("InvNo").ToString + " " + dttemp1.Rows(momo).Item("gross").ToString + " " + dttemp1.Rows(momo).Item("ddouble").ToString
            pdTAmt = 0

            ' Every result row of a group rewrites these descriptive columns, so the group keeps
            ' the values of its last row.
            dtMain.Rows(plGrpat).Item(0) = dttemp1.Rows(momo).Item("bstno")                         '1
            dtMain.Rows(plGrpat).Item(1) = dttemp1.Rows(momo).Item("PartyName")                     '2
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                dtMain.Rows(plGrpat).Item(2) = dttemp1.Rows(momo).Item("InvNo")
            ElseIf UCase(prjname) = "HMS" Then
                ' HMS numbers are prefixed by document kind, so numbers from the checkout,
                ' restaurant and food-and-service tables stay apart in the report.
                If UCase(dttemp1.Rows(momo).Item("doctype").ToString) = "C" Then
                    dtMain.Rows(plGrpat).Item(2) = "CHKOUT-" & dttemp1.Rows(momo).Item("InvNo")
                ElseIf UCase(dttemp1.Rows(momo).Item("doctype").ToString) = "R" Then
                    dtMain.Rows(plGrpat).Item(2) = "RES-" & dttemp1.Rows(momo).Item("InvNo")
                ElseIf UCase(dttemp1.Rows(momo).Item("doctype").ToString) = "F" Then
                    dtMain.Rows(plGrpat).Item(2) = "F&S-" & dttemp1.Rows(momo).Item("InvNo")
                End If
            End If
            ' Date as dd-MMM-yyyy and gross with two decimals, both stored as text.
            dtMain.Rows(plGrpat).Item(3) = Format(dttemp1.Rows(momo).Item("InvDate"), "dd-MMM-yyyy") '3
            dtMain.Rows(plGrpat).Item(4) = Format(dttemp1.Rows(momo).Item("Gross"), "########0.00") '4

            pstr2 = dttemp1.Rows(momo).Item("InvNo")
            pstr11 = dttemp1.Rows(momo).Item("doctype")
            pdTAmt1 = 0
            ' Gross is added to the grand total only when the document number or type differs from
            ' the previous row, so an invoice split over several rates counts once: invoice 101
            ' with gross 1000 at 2.5 and 9 percent adds 1000, not 2000. For TRA, that first row
            ' also passes gtotal to pmsCalTaxAmt, and later rows of the invoice pass 0.
            If pstr2 <> pstr1 Or pstr11 <> pstr10 Then
                pdTotGross = pdTotGross + dttemp1.Rows(momo).Item("Gross")
                If UCase(prjname) = "TRA" Then
                    pdTAmt1 = Val(dttemp1.Rows(momo).Item("gtotal").ToString)
                End If
            End If

            pstr10 = dttemp1.Rows(momo).Item("doctype")
            pstr1 = dttemp1.Rows(momo).Item("InvNo")

            ' State is written as code-name only when both parts are present; otherwise column 5
            ' keeps what an earlier row of the group set, or stays blank.
            If Not IsDBNull(dttemp1.Rows(momo).Item("StateCode")) And Not IsDBNull(dttemp1.Rows(momo).Item("StateName")) Then
                dtMain.Rows(plGrpat).Item(5) = dttemp1.Rows(momo).Item("StateCode") & "-" & dttemp1.Rows(momo).Item("StateName")
            End If
            ' The sale, transfer, TRA and HMS queries select a constant 0 for ReverseChargeBasis,
            ' so their rows get "N".
            If dttemp1.Rows(momo).Item("ReverseChargeBasis") = 0 Then
                dtMain.Rows(plGrpat).Item(6) = "N"
            Else
                dtMain.Rows(plGrpat).Item(6) = "Y"
            End If
            ' Column 8 is always "Regular" and column 9 is left empty.
            dtMain.Rows(plGrpat).Item(8) = "Regular"
            'invoicetype
            dtMain.Rows(plGrpat).Item(9) = ""

            pstr = ""
            Dim pdtot As Double
            pdtot = 0
            ' The line discount amount plus DisForNet is passed to the tax calculation as one
            ' discount figure.
            pdtot = txcNum(dttemp1.Rows(momo).Item("discountrs")) + txcNum(dttemp1.Rows(momo).Item("DisForNet"))

            ' pstr is cleared before this call and parsed afterwards, so the call's tax breakdown
            ' is read from it.
            Dim pdCalTax As Double = mdlCommon.pmsCalTaxAmt(asCon, dttemp1.Rows(momo).Item("taxper"), dttemp1.Rows(momo).Item("quantity"), dttemp1.Rows(momo).Item("rate"), dttemp1.Rows(momo).Item("mrp"), dttemp1.Rows(momo).Item("freequantity"), dttemp1.Rows(momo).Item("discountper"), 0, 0, 0, pdtot, pstr, dttaxplan, dttaxplanST, prjname, pdTAmt1, dttemp2)
            pdHtt = 0
            pdHt = 0
            pdTAmt = 0
            ' The breakdown holds entries split by "|PMS|", each with ";"-separated fields up to
            ' index 6. An entry with fewer than seven fields raises an error that ends the run at
            ' the DataFailed message.
            If pstr <> "" Then
                Dim Arrstr1() As String
                Dim Arrstr4() As String
                Arrstr1 = Split(pstr, "|PMS|")
                For ap As Integer = 0 To Arrstr1.Length - 1
                    Arrstr4 = Split(Arrstr1(ap), ";")
                    Dim strParty As String = ""
                    strParty = asFilterParty(dtparty, Val(Arrstr4(3)))
                    pdHt = pdHt + Val(Arrstr4(1))
                    ' Only the first non-zero field 0 of a row counts toward column 11 and the
                    ' grand total. pdHtt is 0 until an entry sets it, so an entry with 0 there
                    ' lets a later entry's value in.
                    If pdHtt = 0 Then
                        pdHtt = Val(Arrstr4(0))
                    End If
                    ' Column 7 gets 100 minus field 6 when field 6 is positive, so 35 gives 65.00;
                    ' the last such entry wins.
                    If Val(Arrstr4(6)) > 0 Then
                        dtMain.Rows(plGrpat).Item(7) = Format(100 - Val(Arrstr4(6)), "#######0.00")
                    End If
                    ' Field 5 is a type code. Types 0 and 2 add field 1 into a sum for this result
                    ' row, so entries of 4.50 and 4.50 show 9.00. Types 1 and 555 write their own
                    ' field 1. Val("") is 0, so the non-empty test keeps an entry with no type out
                    ' of the type-0 case.
                    If (Val(Arrstr4(5)) = 0 Or Val(Arrstr4(5)) = 2) And Arrstr4(5) <> "" Then
                        pdTAmt = pdTAmt + Val(Arrstr4(1))
                        dtMain.Rows(plGrpat).Item(10) = Format(pdTAmt, "#######0.00")
                    ElseIf Val(Arrstr4(5)) = 1 Then
                        dtMain.Rows(plGrpat).Item(10) = Format(Val(Arrstr4(1)), "#######0.00")
                    ElseIf Val(Arrstr4(5)) = 555 Then
                        dtMain.Rows(plGrpat).Item(10) = Format(Val(Arrstr4(1)), "#######0.00")
                    End If
                    ' Types 3 and 4 add field 2 to the group's column 12 and to the grand total.
                    If Arrstr4(5) <> "" Then
                        If Val(Arrstr4(5)) = 4 Or Val(Arrstr4(5)) = 3 Then
                            pdTot2 = pdTot2 + Val(Arrstr4(2))
                            dtMain.Rows(plGrpat).Item(12) = Format(pdTot2, "#######0.00")
                            pdtotalt = pdtotalt + Val(Arrstr4(2))
                        End If
                    End If
                Next
            End If
            ' Column 11 builds up over all result rows of the group, unlike column 10, which
            ' pdTAmt rewrites from each result row on its own.
            pdTot1 = pdTot1 + Val(pdHtt)
            dtMain.Rows(plGrpat).Item(11) = Format(pdTot1, "#######0.00")
            pdHs = pdHs + Val(pdHtt)
        Next

        plGrpat = 0
        plGrpCnt = 0
        ' ToTable(True, column) returns the distinct values of that column over the whole view,
        ' the leading rows included, and 3 is taken off for those rows. Example: 5 distinct values
        ' in the group rows plus three distinct leading values count 8 and are reported as 5.
        DT_R2 = dtMain.DefaultView.ToTable(True, "Summary For B2B(4)")
        plGrpat = DT_R2.Rows.Count
        DT_R2 = dtMain.DefaultView.ToTable(True, "A2")
        plGrpCnt = DT_R2.Rows.Count
        dtMain.Rows(1).Item(0) = plGrpat - 3
        dtMain.Rows(1).Item(2) = plGrpCnt - 3
        ' Row 1 receives the two counts and the three grand totals, each formatted with two
        ' decimals.
        dtMain.Rows(1).Item(4) = Format(pdTotGross, "#######0.00")
        dtMain.Rows(1).Item(11) = Format(pdHs, "#######0.00")
        dtMain.Rows(1).Item(12) = Format(pdtotalt, "#######0.00")
        Exit Sub
DataFailed:
        ' Rows already added or filled stay in dtMain when an error lands here; nothing is rolled
        ' back.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
