' Builds summary rows for a GSTR-3 style report of documents issued to parties without a GST
' number, with one dtMain row per state and tax rate and the grand taxable and cess figures in row
' 1. A scratch table named temp is refilled first with every tax name and its effective rate, and
' the document queries join it to get that rate (ddouble) and to drop tax names of type 4 or with
' no entry. Which documents are read depends on prjname and on an optional selection dialog: sale
' and transfer-out lines, TRA bills and unbilled chalans, or checkout, restaurant and
' food-and-service bills. The results come back sorted by state and rate, so a first pass adds one
' dtMain row per consecutive group and a second pass fills those rows, splitting each line through
' pmsCalTaxAmt. When b2cscdnr is set, matching credit-note lines are priced the same way and
' subtracted from each group and from the totals.
Imports vb = Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Reflection
Imports Newtonsoft.Json
Imports System.IO.Compression
Partial Module pmsMdlGSTReports
    'Gstr-3 with query
    Private Sub MR_PrepairDataTableWithqueryGSTR3(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal b2cscdnr As Boolean = False, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)
        ' A failing statement is skipped and execution continues with the next one, so a failed
        ' query or a missing row leaves the affected variable or cell unchanged instead of raising
        ' an error. dtMain is expected to arrive with three leading rows and at least six columns:
        ' group rows are written from index 3 onward onto the rows appended below, and the grand
        ' totals go to index 1.
        On Error Resume Next
        Dim tblTax As New DataTable
        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Dim dt7 As New DataTable
        Dim nr As DataRow
        ' groupTaxable and groupCess cover the current state-and-rate group, totalTaxable and
        ' totalCess cover the whole report, and creditTaxable, creditCess and creditCessGroup hold
        ' credit-note amounts being subtracted.
        Dim amt1, totalCess, totalTaxable, amt2, creditCess, groupTaxable, groupCess, creditCessGroup, GreterGrossAdd, splitTax, uptoAmount As Double
        Dim creditTaxable As Double = 0
        Dim counter1, iChecked, taxTypeExcise, taxPantPer, k1, k2, aa, rowNo, Index, i As Integer
        Dim strQry, NotSgst, strQry2, cmdsele, strnoofitem, strleasttostk, SqlSale, SameInvnoWithNyso, SqlTrnsOut, roomsql, FoodCourt, tblc, tbls, ServiceNFoodsql, orderno, orderdate, seriesname, sino, chkInvno, oldinvno, chkdoctype, olddoctype, stateKey, oldStateKey, tblselectall, tbl2ins, tbl3ins, sqlcreditnote As String
        Dim tblTaxplan As New DataTable
        Dim tblTaxplanStructure As New DataTable
        Dim tblParty As New DataTable
        Dim tblCompany As New DataTable
        Dim tbl1cc As New DataTable
        Dim dv1 As New DataView
        Dim dt10 As New DataTable
        Dim mainsqlexALL, mainsqlexHSN, mainsqlexALLHSN, mainsqlNILALL, mainsqlNILHSN, mainsqlNILALLHSN, mainsqlNonGSTALL, mainsqlNonGSTHSN As String
        Dim cnt As Integer = 0
        Dim creditCheck As Integer = 0
        Dim chk15 As Boolean = False
        Dim haveselectall As Boolean = False
        Dim haveonlynil As Boolean = False

        ' creditCheck enables the credit-note subtraction. The credit table itself is only queried
        ' in the PMS/JMS branch, so for TRA and HMS it stays empty and the subtraction steps find
        ' nothing to do.
        If b2cscdnr = True Then
            creditCheck = 1
        End If

        ' The tax plan and plan structure tables are read once here and passed to every
        ' pmsCalTaxAmt call in both passes below.
        tblTaxplan = pmsFillTable("Select * from taxplan", asCon)
        ' uptoAmount is the gross ceiling for out-of-state documents. The queries keep an in-state
        ' document at any gross above the lower bound, but an out-of-state one only at or below
        ' this value. With 250000, an out-of-state invoice of 200000 is kept, one of 300000 is
        ' dropped, and an in-state invoice of 300000 stays.
        strQry = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dt7 = pmsFillTable(strQry, asCon)
        ' A missing parameter row, or a value that is not positive, falls back to 250000.
        If dt7.Rows.Count > 0 Then
            If Val(dt7.Rows(0)("ugross")) > 0 Then
                uptoAmount = dt7.Rows(0)("ugross")
                dt7.Dispose()
            Else
                uptoAmount = 250000
            End If
        Else
            uptoAmount = 250000
        End If
        ' tblParty feeds asFilterParty in the parsing loops. The first row of tblCompany supplies
        ' the company STATECODE that every query compares against to tell in-state from
        ' out-of-state documents.
        tblTaxplanStructure = pmsFillTable("select * from taxplanstructure", asCon)
        tblParty = pmsFillTable("select * from Party", asCon)
        tblCompany = pmsFillTable("select * from Company", asCon)

        Dim unionSql As String = ""

        ' The FromDate and ToDate arguments are replaced by the module-level P_Dt1 and P_Dt2, so
        ' every query below filters on those values rather than on what the caller passed.
        FromDate = P_Dt1
        ToDate = P_Dt2

        ' For PMS, JMS and TRA, counter1 chooses the document kinds: 1 for the first kind only, 2
        ' for the second only, 3 for both. It starts at 1, so a dialog with neither box ticked
        ' still reports the first kind.
        counter1 = 1
        SameInvnoWithNyso = ""
        iChecked = 0
        ' With useCusParty the user ticks document kinds in the JK_FrmCusparty grid; otherwise the
        ' fixed defaults in the Else branch apply.
        If useCusParty = True Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                strQry2 = "|SL|SALE,TRANSFEROUT"
                cmdsele = "Select All"
                strnoofitem = "1000"
                strleasttostk = "1"

                JK_LoadCusparty(strQry2, 1, cmdsele, strnoofitem, strleasttostk, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

                ' Closing the dialog abandons the report before temp or dtMain has been touched.
                If JK_FrmCusparty.JK_Close = True Then
                    Exit Sub
                End If

                ' Grid row 0 is the first listed kind and row 1 the second. The union step below
                ' turns counter1 into sale lines, transfer-out lines or both.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    counter1 = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        counter1 = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        counter1 = 2
                    End If
                End If

                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "TRA" Then
                ' TRA uses the same two-row mapping; there counter1 later selects bills, unbilled
                ' chalans or both.
                strQry2 = "|SL|BILL,CONSIGNMENT"
                cmdsele = "Select All"
                strnoofitem = "1000"
                strleasttostk = "1"

                JK_LoadCusparty(strQry2, 1, cmdsele, strnoofitem, strleasttostk, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

                If JK_FrmCusparty.JK_Close = True Then
                    Exit Sub
                End If

                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    counter1 = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        counter1 = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        counter1 = 2
                    End If
                End If

                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then
                strQry2 = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                cmdsele = "Select All"
                strnoofitem = "1000"
                strleasttostk = "1"

                JK_LoadCusparty(strQry2, 1, cmdsele, strnoofitem, strleasttostk, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)

                If JK_FrmCusparty.JK_Close = True Then
                    Exit Sub
                End If

                ' The three HMS checkboxes act as bits worth 4, 2 and 1 for grid rows 0, 1 and 2,
                ' and iChecked is their sum. For example, ticking rows 0 and 2 gives 4 + 1 = 5.
                ' With none ticked, iChecked becomes 7, the same as ticking all three.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            iChecked = 7
                        Else
                            iChecked = 6
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            iChecked = 5
                        Else
                            iChecked = 4
                        End If
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            iChecked = 3
                        Else
                            iChecked = 2
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            iChecked = 1
                        Else
                            iChecked = 7
                        End If
                    End If
                End If

                JK_FrmCusparty.Close()
            End If
        Else
            ' Without the dialog, PMS, JMS and TRA report only the first document kind, and HMS
            ' reports all three kinds.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                counter1 = 1
            ElseIf UCase(prjname) = "HMS" Then
                iChecked = 7
            End If
        End If

        ' tblMain receives the document lines. B2cCreditTableForDbcr stays empty unless credit
        ' notes are queried.
        Dim tblMain As New DataTable
        Dim B2cCreditTableForDbcr As New DataTable
        Dim dt11 As New DataTable
        Dim dt12 As New DataTable
        Dim tbltaxplanSgst As New DataTable

        ' Of these strings, only mainsqlexALL is ever given text below. It is spliced into the
        ' product-category filter of the PMS/JMS sale, transfer-out and credit queries, widening
        ' the filter beyond categories 0, 1 and null.
        mainsqlexALL = ""
        mainsqlexHSN = ""
        mainsqlexALLHSN = ""
        mainsqlNILALL = ""
        mainsqlNILHSN = ""
        mainsqlNILALLHSN = ""
        mainsqlNonGSTALL = ""
        mainsqlNonGSTHSN = ""

        ' The flags are tested in a fixed order, and each later true flag overwrites mainsqlexALL,
        ' so the last one set wins: ExNilAll together with NilAll leaves only category 2 in the
        ' clause. Once set, haveselectall and haveonlynil are never cleared, not even by a later
        ' Hsn or NonOpt flag.
        If ExNilAll = True Then
            mainsqlexALL = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
            haveselectall = True
            haveonlynil = True
        End If
        ' Any Hsn flag, and NonOpt, empties every clause, removing the category added by an
        ' earlier flag.
        If ExNilHsn = True Then
            mainsqlexALL = ""
            mainsqlexHSN = ""
            mainsqlexALLHSN = ""
            mainsqlNILALL = ""
            mainsqlNILHSN = ""
            mainsqlNILALLHSN = ""
            mainsqlNonGSTALL = ""
            mainsqlNonGSTHSN = ""
        End If
        If ExAll = True Then
            mainsqlexALL = " or product.gstProdCategory=3 "
            haveselectall = True
        End If
        If ExHsn = True Then
            mainsqlexALL = ""
            mainsqlexHSN = ""
            mainsqlexALLHSN = ""
            mainsqlNILALL = ""
            mainsqlNILHSN = ""
            mainsqlNILALLHSN = ""
            mainsqlNonGSTALL = ""
            mainsqlNonGSTHSN = ""
        End If
        If NilAll = True Then
            mainsqlexALL = " or product.gstProdCategory=2 "
            haveonlynil = True
        End If
        If NilHsn = True Then
            mainsqlexALL = ""
            mainsqlexHSN = ""
            mainsqlexALLHSN = ""
            mainsqlNILALL = ""
            mainsqlNILHSN = ""
            mainsqlNILALLHSN = ""
            mainsqlNonGSTALL = ""
            mainsqlNonGSTHSN = ""
        End If
        ' NonGstAll adds category 4 but sets neither haveselectall nor haveonlynil, so no
        ' 555-tagged tax names go into temp for it.
        If NonGstAll = True Then
            mainsqlexALL = " or product.gstProdCategory=4 "
        End If
        If NonGstHsn = True Then
            mainsqlexALL = ""
            mainsqlexHSN = ""
            mainsqlexALLHSN = ""
            mainsqlNILALL = ""
            mainsqlNILHSN = ""
            mainsqlNILALLHSN = ""
            mainsqlNonGSTALL = ""
            mainsqlNonGSTHSN = ""
        End If
        If NonOpt = True Then
            mainsqlexALL = ""
            mainsqlexHSN = ""
            mainsqlexALLHSN = ""
            mainsqlNILALL = ""
            mainsqlNILHSN = ""
            mainsqlNILALLHSN = ""
            mainsqlNonGSTALL = ""
            mainsqlNonGSTHSN = ""
        End If

        ' temp is emptied here and refilled with this run's tax names. Every document query below
        ' joins it, so it must be complete before they run.
        strQry = "delete * from temp"
        dt11 = pmsFillTable(strQry, asCon)

        ' Accounts whose structure row has GSTTYPE 1 are joined into a comma list, NotSgst, which
        ' splits the tax plans into two groups in the next two queries.
        tbltaxplanSgst = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)

        NotSgst = ""
        Dim j As Integer
        Dim taxParts() As String

        For i = 0 To tbltaxplanSgst.Rows.Count - 1
            If NotSgst = "" Then
                NotSgst = tbltaxplanSgst.Rows(i)("AccountNo").ToString
            Else
                NotSgst = NotSgst & "," & tbltaxplanSgst.Rows(i)("AccountNo").ToString
            End If
        Next

        ' strQry lists plans whose account is outside NotSgst, with a nonzero gsttype and a
        ' positive percent, at their full rate. When NotSgst is empty, the account condition is
        ' dropped and every such plan qualifies.
        strQry = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where " & If(NotSgst = "", "", "account not in (" & NotSgst & ") and ") & "gsttype<>0 and percent > 0 "

        ' strQry2 lists plans whose account is inside NotSgst at half their percent, so an 18
        ' percent plan is stored with rate 9. When NotSgst is empty, 1=0 makes this query return
        ' no rows.
        strQry2 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where " & If(NotSgst = "", "1=0", "account in (" & NotSgst & ")") & " and percent > 0 order by per1,taxname"

        ' When an option set haveselectall or haveonlynil, tblselectall lists zero-percent tax
        ' names with TAXINQTY 0 that were actually used in the period on lines of category 3,
        ' category 2 or either, tagged with gsttype 555. These queries read the sale and
        ' Transferout tables whatever prjname is.
        If counter1 = 1 Then
            If haveselectall And haveonlynil Then
                ' Dates are written between # signs as MM/dd/yyyy with an escaped slash, so the
                ' culture's date separator is not substituted and the month always comes first.
                tbl2ins = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf haveselectall Then
                tbl2ins = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf haveonlynil Then
                tbl2ins = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            End If
            tblselectall = tbl2ins
        ElseIf counter1 = 2 Then
            If haveselectall And haveonlynil Then
                tbl3ins = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf haveselectall Then
                tbl3ins = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf haveonlynil Then
                tbl3ins = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            End If
            tblselectall = tbl3ins
        ElseIf counter1 = 3 Then
            If haveselectall And haveonlynil Then
                tbl2ins = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0  and taxplan.TAXINQTY=0 "
            ElseIf haveselectall Then
                tbl2ins = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf haveonlynil Then
                tbl2ins = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            End If
            If haveselectall And haveonlynil Then
                tbl3ins = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf haveselectall Then
                tbl3ins = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            ElseIf haveonlynil Then
                tbl3ins = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            End If
            ' For both kinds, the sale and transfer-out lists are merged in a derived table and
            ' reduced to distinct rows.
            tblselectall = "Select distinct taxname,per1,gsttype from (" & tbl2ins & " union all " & tbl3ins & ")"
        End If

        ' tblselectall is appended only when one of those flags is set. Otherwise temp receives
        ' just the positive-rate names from the two plan queries.
        If haveselectall Or haveonlynil Then
            dt11 = pmsFillTable(strQry & " union all " & tblselectall & " union all " & strQry2, asCon)
        Else
            dt11 = pmsFillTable(strQry & " union all " & strQry2, asCon)
        End If

        ' Each tax name goes in as dstring, its rate as ddouble and its gsttype as dinteger.
        ' Quotes in the name are doubled, and the rate is written with the invariant culture so a
        ' value such as 2.5 keeps its decimal point in the SQL text on any machine.
        For i = 0 To dt11.Rows.Count - 1
            strQry = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dt11.Rows(i)(0).ToString, "'", "''") & "'," & Convert.ToString(dt11.Rows(i)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dt11.Rows(i)(2) & ")"
            dt12 = pmsFillTable(strQry, asCon)
        Next

        ' tbl1cc adds the account of each temp row's tax plan and is passed to pmsCalTaxAmt
        ' together with the plan tables.
        strQry = "Select temp.*,Taxplan.account from temp left join Taxplan on temp.dstring=Taxplan.taxname"
        tbl1cc = pmsFillTable(strQry, asCon)
        dt11.Dispose()
        dt12.Dispose()

        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then

            ' Sale lines for parties with no bstno, quantity above zero, dated in the period, and
            ' of product category 0, 1, null or an added category. The test temp.dinteger <> 4
            ' drops gsttype-4 names, and because a comparison with NULL is never true it also
            ' drops lines whose taxper has no row in temp. Lines are grouped per invoice, product,
            ' batch, tax name, discount percent, rate and MRP, with quantities, tax and discounts
            ' summed.
            SqlSale = "SELECT  'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                        " StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " &
                        " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, sum(saledetail.quantity) as quantity , " &
                        " sum(saledetail.freequantity) as freequantity , sum(saledetail.repqty) as repqty , saledetail.taxper, sum(saledetail.tax) as tax, " &
                        " sale.orderno, sale.orderdate, saledetail.discountper, sum(saledetail.discountrs) as discountrs, sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, " &
                        "Null as RetInvDate,0 as " &
                        " ReverseChargeBasis, temp.ddouble, temp.dinteger" &
                        " FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " &
                        " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON saledetail.taxper = temp.dstring" &
                        " where (party.bstno IS NULL OR " &
                        " party.bstno = '') and iif((Party.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "'),sale.gross > 0,sale.gross <= " & uptoAmount & ") and saledetail.quantity > 0 " &
                        " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
                        " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & mainsqlexALL & " " & mainsqlexHSN & " " & mainsqlexALLHSN & " or product.gstProdCategory is null) and temp.dinteger <> 4 " &
                        " group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, " &
                        "StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper, " &
                        " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype, temp.ddouble , temp.dinteger"

            ' Transfer-out lines use the same column list and order as SqlSale so the two can be
            ' combined with union all. seriesname is a literal empty string, and only transfers
            ' whose postinginaccount is -1 are kept.
            SameInvnoWithNyso = " SELECT  'T' as doctype,transferout.invno,'' as seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                        " StateMaster.StateName, transferout.gross, product.pno1 as ProductCode, " &
                        " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, sum(transferoutdetail.quantity) as quantity, " &
                        " sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, sum(transferoutdetail.tax) as tax, " &
                        " transferout.orderno, transferout.orderdate, transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, sum(transferoutdetail.DisForNet) as DisForNet, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype as StateType, '' as RetInvno, " &
                        "Null as RetInvDate,0 as " &
                        " ReverseChargeBasis, temp.ddouble, temp.dinteger" &
                        " FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) " &
                        " LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring" &
                        " where (party.bstno IS NULL OR " &
                        " party.bstno = '') and iif((Party.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "'),transferout.gross > 0,transferout.gross <= " & uptoAmount & ") and transferoutdetail.quantity > 0 and transferout.postinginaccount=-1 and transferoutdetail.quantity > 0" &
                        " and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
                        "  and (product.gstProdCategory=1 or product.gstProdCategory=0 " & mainsqlexALL & " " & mainsqlexHSN & " " & mainsqlexALLHSN & " or product.gstProdCategory is null) and temp.dinteger <> 4 " &
                        " group by transferout.invno,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, Party.STATECODE, " &
                        "StateMaster.StateName, transferout.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper, " &
                        " transferout.orderno, transferout.orderdate, transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype, temp.ddouble , temp.dinteger"

            ' The credit-note query has its own column set and is run separately rather than
            ' unioned. Its rows are later filtered per group through a DataView and priced like
            ' document lines. It has no temp.dinteger condition, so credit lines whose tax name
            ' has no temp row are still returned.
            If creditCheck = 1 Then
                sqlcreditnote = " SELECT product.ITC AS ITC, credit.CSNO as no1, 1 as tp, 'CREDIT' AS DocType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                        " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " &
                        " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, sum(creditdetail.quantity) as quantity, " &
                        " sum(creditdetail.quantityfree) as freequantity, sum(creditdetail.qtyrepl) as repqty, creditdetail.taxtype as taxper, sum(creditdetail.taxamount) as tax, " &
                        " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, '' AS RetInvno, Null AS RetInvDate, " &
                        " creditdetail.MRP, 0 as NetRate,sum(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname, temp.ddouble " &
                        " FROM (((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
                        " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) LEFT JOIN temp ON creditdetail.taxtype = temp.dstring" &
                        " where (party.bstno IS NULL OR " &
                        " party.bstno = '') and iif((Party.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "'),credit.gross > 0,credit.gross <= " & uptoAmount & ") and creditdetail.quantity > 0 " &
                        " and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" &
                        " and (product.gstProdCategory=1 or product.gstProdCategory=0 " & mainsqlexALL & " " & mainsqlexHSN & " " & mainsqlexALLHSN & "   or product.gstProdCategory is null ) " &
                        " group by product.ITC, credit.CSNO,credit.INVMODE, credit.creditno , credit.creditdate, credit.pcode , party.pname,  party.bstno, party.STATECODE, " &
                        " StateMaster.StateName, credit.gross, creditdetail.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, creditdetail.batchno, " &
                        "  creditdetail.taxtype , creditdetail.discountper, creditdetail.rate1 , creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate2, creditdetail.mrp,creditdetail.RetInvno, creditdetail.RetInvDate,party.partytype,party.pancardno,party.Aadhaarno,unit.unitname, temp.ddouble, temp.dinteger"
                B2cCreditTableForDbcr = pmsFillTable(sqlcreditnote & " order by party.STATECODE,StateName, ddouble,creditdetail.taxtype", asCon)
            End If

            ' counter1 3 unions sale and transfer-out lines, 2 takes transfer-out lines only, and
            ' 1 takes sale lines only.
            If counter1 = 3 Then
                unionSql = SqlSale & " union all " & SameInvnoWithNyso
            ElseIf counter1 = 2 Then
                unionSql = SameInvnoWithNyso
            ElseIf counter1 = 1 Then
                unionSql = SqlSale
            End If
            ' Sorting by state code, state name and rate puts each state-and-rate group in
            ' consecutive rows, which both passes over tblMain rely on; taxper only orders rows
            ' within a group.
            tblMain = pmsFillTable(unionSql & " order by party.STATECODE,StateName, ddouble,taxper", asCon)

        ElseIf UCase(prjname) = "TRA" Then

            ' taxTypeExcise comes from the TAXAMTFORGST parameter and defaults to 0. It is the
            ' lower gross bound for TRA: every document must exceed it, and out-of-state ones must
            ' also stay at or below uptoAmount. An empty value keeps 0.
            taxTypeExcise = 0
            tblTax = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If tblTax.Rows.Count > 0 Then
                If tblTax.Rows(0)("FieldValue1").ToString = "" Then
                Else
                    taxTypeExcise = Val(tblTax.Rows(0)("FieldValue1").ToString)
                End If
            Else
                taxTypeExcise = 0
            End If
            tblTax.Dispose()

            ' taxPantPer comes from TAXPERCENTFORB2B and defaults to 5. Its half is the rate given
            ' to untaxed TRA bills and chalans.
            taxPantPer = 5
            tblTax = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If tblTax.Rows.Count > 0 Then
                If tblTax.Rows(0)("FieldValue1").ToString = "" Then
                Else
                    taxPantPer = Val(tblTax.Rows(0)("FieldValue1").ToString)
                End If
            Else
                taxPantPer = 5
            End If
            tblTax.Dispose()
            ' TRA bills are read at header level: quantity is TotalPks, the tax name is the header
            ' TAXPLAN, and the party name and GST number come from address3 and faxno. gtotal is
            ' TaxAmountOn when that is set and positive, else total. DISTINCT removes duplicate
            ' rows that the chalan and detail joins can repeat, and only bills with a nonzero
            ' taxper are taken here.
            SqlSale = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, " &
                            "sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " &
                            " StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, " &
                            "saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, " &
                            "saledetail.tax, " &
                            " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as " &
                            "rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, temp.ddouble , temp.dinteger " &
                            "FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) " &
                            "LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno) " &
                            " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT " &
                            "JOIN temp ON sale.TAXPLAN = temp.dstring where (party.faxno IS NULL OR " &
                            " party.faxno = '') and iif((Party.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "'),sale.gross > " & taxTypeExcise & ", sale.gross > " & taxTypeExcise & " and sale.gross <= " & uptoAmount & ") and sale.taxper<>0 " &
                            " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
            ' tbls and tblc report untaxed invoices and consignments under the first plan whose
            ' percent is half of taxPantPer, e.g. 5 gives 2.5, or under no name when there is no
            ' such plan. They set ddouble to that half and dinteger to 0. Those two queries skip
            ' the temp join and the dinteger filter.
            strQry = " select distinct taxname from taxplan where percent=" & Convert.ToString(taxPantPer / 2, System.Globalization.CultureInfo.InvariantCulture) & " order by taxname"
            dt2 = pmsFillTable(strQry, asCon)
            Dim halfTaxName As String = ""
            ' The name is embedded as a string literal in tbls and tblc, so quotes in it are
            ' doubled.
            If dt2.Rows.Count > 0 Then halfTaxName = Replace(dt2.Rows(0)("taxname").ToString, "'", "''")
            tbls = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, " &
                          "sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " &
                          " StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, " &
                          "saledetail.freequantity, saledetail.repqty, '" & halfTaxName & "'  AS TAXPER, " &
                          "saledetail.tax, " &
                          " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as " &
                          "rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, " & Convert.ToString(taxPantPer / 2, System.Globalization.CultureInfo.InvariantCulture) & " as ddouble , 0 as dinteger" &
                          " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) " &
                          "LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " &
                          " LEFT JOIN party ON sale.pcode = party.pcode)" &
                          " left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                          " where (party.faxno IS NULL OR " &
                          " party.faxno = '') and iif((Party.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "'),sale.gross > " & taxTypeExcise & ",sale.gross > " & taxTypeExcise & " and sale.gross <= " & uptoAmount & ") and sale.taxper=0 " &
                          " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            ' Unbilled chalans, those whose billno is '0', follow the same gross rules as TRA
            ' bills, with doctype U, csno 0 and rtotal used as gross. The column list matches
            ' SqlSale so the queries can be unioned.
            SqlTrnsOut = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, " &
                        "chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " &
                        " StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, " &
                        "0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax, " &
                        " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as " &
                        "rate, 0 as mrp,chalan.gtotal, temp.ddouble , temp.dinteger" &
                        " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno) " &
                        "  LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring where (party.faxno IS NULL OR " &
                        " party.faxno = '') and iif((Party.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "'),chalan.rtotal > " & taxTypeExcise & ", chalan.rtotal > " & taxTypeExcise & " and chalan.rtotal <= " & uptoAmount & ") and chalan.billno='0' and chalan.taxper<>0 " &
                        " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "

            tblc = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, " &
                        "chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " &
                        " StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, " &
                        "0 as freequantity, 0 as repqty, '" & halfTaxName & "'  AS TAXPER, 0 as tax, " &
                        " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as " &
                        "rate, 0 as mrp,chalan.gtotal, " & Convert.ToString(taxPantPer / 2, System.Globalization.CultureInfo.InvariantCulture) & " as ddouble , 0 as dinteger" &
                        " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " &
                        " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                        " where (party.faxno IS NULL OR " &
                        " party.faxno = '') and iif((Party.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "'),chalan.rtotal > " & taxTypeExcise & ", chalan.rtotal > " & taxTypeExcise & " and chalan.rtotal <= " & uptoAmount & ") and chalan.billno='0' and chalan.taxper=0" &
                        " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            ' counter1 3 takes all four TRA queries, 2 the two chalan queries and 1 the two bill
            ' queries, so each taxed query always comes with its untaxed counterpart.
            If counter1 = 3 Then
                unionSql = SqlSale & " union all " & tbls & " union all " & SqlTrnsOut & " union all " & tblc
            ElseIf counter1 = 2 Then
                unionSql = SqlTrnsOut & " union all " & tblc
            ElseIf counter1 = 1 Then
                unionSql = SqlSale & " union all " & tbls
            End If
            tblMain = pmsFillTable(unionSql & " order by party.STATECODE,StateName, ddouble,taxper", asCon)

        ElseIf UCase(prjname) = "HMS" Then

            ' Checkout lines take the GST number and state from the linked checkin, use Days as
            ' quantity and Rate also as mrp, and keep rooms of category 0, 1 or null. The CHKOUT-
            ' prefix keeps their invno apart from restaurant and food bill numbers in the
            ' document-change test.
            SqlTrnsOut = "SELECT  'C' as doctype,'CHKOUT-' & Checkout.CheckOutNo as invno , Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, checkin.statecode AS STATECODE, " &
                     " StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity, " &
                     " 0 as freequantity, checkoutdetail.TaxPer,  checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,temp.ddouble , temp.dinteger" &
                     " FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno) " &
                     " LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring where (checkin.bstno IS NULL OR checkin.bstno='') and iif((checkin.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "'),Checkout.gross > 0,Checkout.gross <= " & uptoAmount & ") and Checkout.CheckOutDate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' roomsql reads restaurant bills, whose header carries bstno and STATECODE itself,
            ' with the RES- prefix and item categories 0, 1 or null.
            roomsql = " SELECT  'R' as doctype,'RES-' & restaurentbill.Billno as invno , restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE, " &
                      " StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity,  " &
                      " 0  as freequantity, RestaurentBilldetail.taxper,  RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger" &
                      " FROM (((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno) " &
                      " left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring where (restaurentbill.bstno IS NULL OR restaurentbill.bstno='') and iif((restaurentbill.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "')," &
                      "RestaurentBill.gross > 0,RestaurentBill.gross <= " & uptoAmount & ") " &
                      " AND restaurentbill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" &
                      " and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' Food lines and service lines of one FoodNServiceBill share the F&S- prefix and
            ' differ only by doctype, F1 or F2.
            FoodCourt = " SELECT  'F1' as doctype,'F&S-' & FoodNServiceBill.Billno as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE, " &
                      " StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,  " &
                      " 0  as freequantity, FoodBilldetail.taxper,  Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, temp.ddouble , temp.dinteger" &
                      " FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno) " &
                      " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "')," &
                      "FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & uptoAmount & ") " &
                      " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" &
                      " and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            ServiceNFoodsql = " SELECT  'F2' as doctype,'F&S-' & FoodNServiceBill.Billno as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE, " &
                      " StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,  " &
                      " 0  as freequantity, ServiceBilldetail.taxper,  ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, temp.ddouble , temp.dinteger" &
                      " FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno) " &
                      " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" & tblCompany.Rows(0)("STATECODE") & "')," &
                      "FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & uptoAmount & ") " &
                      " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" &
                      " and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' Food and service details are combined with UNION ALL, which keeps identical rows, as
            ' used elsewhere.
            FoodCourt = FoodCourt & " union all " & ServiceNFoodsql
            ' The 4, 2 and 1 bits of iChecked stand for checkouts, restaurant bills and
            ' food-and-service bills, so 5 unions checkouts with food-and-service bills, and 3
            ' unions restaurant with food-and-service bills.
            strQry = ""
            If iChecked = 7 Then
                If roomsql <> "" And FoodCourt <> "" Then
                    ' With a union, the sort names the output columns; with a single SELECT it
                    ' names the qualified source columns.
                    strQry = SqlTrnsOut & " union all " & roomsql & " union all " & FoodCourt & " order by  statecode,StateName,ddouble,taxper"
                Else
                    strQry = SqlTrnsOut & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf iChecked = 6 Then
                If roomsql <> "" Then
                    strQry = SqlTrnsOut & " union all " & roomsql & " order by  statecode,StateName,ddouble,taxper"
                Else
                    strQry = SqlTrnsOut & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf iChecked = 5 Then
                If FoodCourt <> "" Then
                    strQry = SqlTrnsOut & " union all " & FoodCourt & " order by  statecode,StateName,ddouble,taxper"
                Else
                    strQry = SqlTrnsOut & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf iChecked = 4 Then
                strQry = SqlTrnsOut & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
            ElseIf iChecked = 3 Then
                If roomsql <> "" And FoodCourt <> "" Then
                    strQry = roomsql & " union all " & FoodCourt & " order by  statecode,StateName,ddouble,taxper"
                End If
            ElseIf iChecked = 2 Then
                If roomsql <> "" Then
                    strQry = roomsql & " order by  restaurentbill.statecode,StateName,ddouble,RestaurentBilldetail.taxper"
                End If
            ElseIf iChecked = 1 Then
                If FoodCourt <> "" Then
                    strQry = FoodCourt & " order by  FoodNServiceBill.statecode,StateName,ddouble,taxper"
                End If
            End If
            ' tblMain now holds the chosen lines with each state-and-rate group in consecutive
            ' rows.
            tblMain = pmsFillTable(strQry, asCon)

        End If

        seriesname = ""
        sino = ""
        chkInvno = ""
        oldinvno = ""
        chkdoctype = ""
        olddoctype = ""
        stateKey = ""
        oldStateKey = ""
        Index = 0
        k1 = 0
        k2 = 0
        amt1 = 0
        totalCess = 0
        totalTaxable = 0
        aa = 0
        groupTaxable = 0
        groupCess = 0
        creditCess = 0
        amt2 = 0
        orderno = ""
        orderdate = ""
        j = 0

        ' First pass: one dtMain row is appended each time the state name plus rate changes,
        ' compared without regard to case. For sorted keys A 9, A 9, A 14, B 9 the key changes
        ' three times from the empty start, so three rows are added, to be filled at indexes 3, 4
        ' and 5.
        For aa = 0 To tblMain.Rows.Count - 1
            stateKey = tblMain.Rows(aa)("StateName").ToString & " " & tblMain.Rows(aa)("ddouble")
            If UCase(stateKey) <> UCase(oldStateKey) Then
                nr = dtMain.NewRow()
                dtMain.Rows.Add(nr)
            End If
            oldStateKey = tblMain.Rows(aa)("StateName").ToString & " " & tblMain.Rows(aa)("ddouble")
        Next

        stateKey = ""
        oldStateKey = ""
        ' rowNo starts at 2 so that the first key change lifts it to 3, the first appended row.
        ' Each later change moves to the next appended row, in step with the first pass, which
        ' used the same key.
        rowNo = 2
        chkInvno = ""
        oldinvno = ""
        chkdoctype = ""
        olddoctype = ""

        ' Second pass: walks the rows in the same order, pricing each line and adding to the group
        ' and grand sums.
        For aa = 0 To tblMain.Rows.Count - 1
            stateKey = tblMain.Rows(aa)("StateName").ToString & " " & tblMain.Rows(aa)("ddouble")
            Dim taxDetail As String
            Dim discamount, taxAmount, taxSum, firstTaxable As Double
            ' On a key change, the finished previous group gets its credit notes subtracted before
            ' the group sums are reset.
            If UCase(stateKey) <> UCase(oldStateKey) Then
                rowNo = rowNo + 1
                If creditCheck = 1 Then
                    ' rowNo above 3 means a previous group exists to be closed. The last group is
                    ' handled after the loop.
                    If rowNo > 3 Then
                        If B2cCreditTableForDbcr.Rows.Count > 0 Then
                            dv1.RowFilter = ""
                            dv1 = B2cCreditTableForDbcr.DefaultView
                            ' Credit lines are matched on the previous source row's state code,
                            ' state name and tax name. Only credits with that exact taxper are
                            ' subtracted, even when the group spans several tax names at the same
                            ' rate.
                            dv1.RowFilter = "StateCode='" & tblMain.Rows(aa - 1)("StateCode") & "' and StateName='" & tblMain.Rows(aa - 1)("StateName") & "' and taxper='" & tblMain.Rows(aa - 1)("taxper") & "'"
                            dt10 = dv1.ToTable("kDp")
                            For j = 0 To dt10.Rows.Count - 1
                                Dim creditTaxDetail As String = ""
                                Dim creditDiscount As Double = 0
                                Dim creditTax As Double = 0
                                creditDiscount = dt10.Rows(0)("discountrs") + dt10.Rows(0)("DisForNet")
                                creditTax = 0
                                ' Credit lines go through the same pricing routine and tables as
                                ' document lines, with the credit rate1 used as rate.
                                creditTax = pmsCalTaxAmt(asCon, dt10.Rows(j)("taxper"), dt10.Rows(j)("quantity"), dt10.Rows(j)("rate"), dt10.Rows(j)("mrp"), dt10.Rows(j)("freequantity"), dt10.Rows(j)("discountper"), 0, 0, 0, creditDiscount, creditTaxDetail, tblTaxplan, tblTaxplanStructure, prjname, GreterGrossAdd, tbl1cc)
                                Dim creditTaxSum As Double = 0
                                Dim creditFirstTaxable As Double = 0
                                splitTax = 0
                                If creditTaxDetail <> "" Then
                                    Dim creditParts() As String = Split(creditTaxDetail, "|PMS|")
                                    For k As Integer = 0 To creditParts.Length - 1
                                        taxParts = Split(creditParts(k), ";")
                                        Dim creditPartyName As String = ""
                                        creditPartyName = asFilterParty(tblParty, CLng(Val(taxParts(3))))
                                        creditTaxSum += Val(taxParts(1))
                                        ' As with document lines, only the first nonzero taxable
                                        ' among the parts counts, so one credit line adds its base
                                        ' once. Only type 4 parts count as cess here, whereas
                                        ' document lines count types 3 and 4.
                                        If creditFirstTaxable = 0 Then
                                            creditFirstTaxable = Val(taxParts(0))
                                        End If
                                        If Val(taxParts(6)) > 0 Then
                                        End If
                                        If (Val(taxParts(5)) = 0 Or Val(taxParts(5)) = 2) And taxParts(5) <> "" Then
                                        ElseIf Val(taxParts(5)) = 1 Then
                                        ElseIf Val(taxParts(5)) = 555 Then
                                        End If
                                        If taxParts(5) <> "" Then
                                            If Val(taxParts(5)) = 4 Then
                                                creditCessGroup += Val(taxParts(2))
                                                creditCess += Val(taxParts(2))
                                            End If
                                        End If
                                    Next
                                    creditTaxable += creditFirstTaxable
                                End If
                            Next
                            ' The credit total is rounded to two places through Format before it
                            ' is subtracted; for example, 1234.567 becomes 1234.57.
                            creditTaxable = CDbl(Format(creditTaxable, "#######0.00"))
                            ' The previous group's row gets its own taxable minus its credits.
                            ' groupTaxable still holds that group's sum here because the reset
                            ' comes after.
                            dtMain.Rows(rowNo - 1)(4) = Format(Val(groupTaxable) - Val(creditTaxable), "#######0.00")
                            totalTaxable -= Val(creditTaxable)
                            creditTaxable = 0
                        End If
                    End If
                End If
                ' Reset for the new group. creditCess is not reset, so it collects across all
                ' groups and is taken from totalCess once, after the loop.
                groupCess = 0
                groupTaxable = 0
                creditCessGroup = 0
            End If
            oldStateKey = tblMain.Rows(aa)("StateName").ToString & " " & tblMain.Rows(aa)("ddouble")
            splitTax = 0
            ' Every row of a group writes OE to column 0 and the state label to column 1 of the
            ' same dtMain row; later rows of the group simply rewrite these cells.
            dtMain.Rows(rowNo)(0) = "OE"

            ' The label is written only when both code and name are present, so rows lacking them
            ' leave the cell as it was.
            If Not IsDBNull(tblMain.Rows(aa)("StateCode")) And tblMain.Rows(aa)("StateCode").ToString <> "" And Not IsDBNull(tblMain.Rows(aa)("StateName")) And tblMain.Rows(aa)("StateName").ToString <> "" Then
                dtMain.Rows(rowNo)(1) = tblMain.Rows(aa)("StateCode") & "-" & tblMain.Rows(aa)("StateName")
            End If

            ' A new document is detected when invno or doctype differs from the previous row, so a
            ' bill and a chalan with the same number still count as different documents.
            chkInvno = tblMain.Rows(aa)("InvNo")
            chkdoctype = tblMain.Rows(aa)("doctype")
            GreterGrossAdd = 0
            ' For TRA only, GreterGrossAdd carries the document's gtotal on the row where a new
            ' document starts and 0 on the rows after it, and is passed to pmsCalTaxAmt.
            If UCase(prjname) = "TRA" Then
                If chkInvno <> oldinvno Or chkdoctype <> olddoctype Then
                    GreterGrossAdd = Val(tblMain.Rows(aa)("gtotal").ToString)
                End If
            End If
            olddoctype = tblMain.Rows(aa)("doctype")
            oldinvno = tblMain.Rows(aa)("InvNo")

            taxDetail = ""
            discamount = 0
            ' The rupee discount is the sum of the two discount columns through txcNum. These
            ' columns are literal 0 in the TRA and HMS queries and summed amounts in PMS/JMS.
            discamount = txcNum(tblMain.Rows(aa)("discountrs")) + txcNum(tblMain.Rows(aa)("DisForNet"))
            ' pmsCalTaxAmt prices the line from its tax name, quantity, rate, MRP, free quantity,
            ' discount percent and rupee discount, and returns a breakdown through taxDetail,
            ' which the loop below parses.
            taxAmount = pmsCalTaxAmt(asCon, tblMain.Rows(aa)("taxper"), tblMain.Rows(aa)("quantity"), tblMain.Rows(aa)("rate"), tblMain.Rows(aa)("mrp"), tblMain.Rows(aa)("freequantity"), tblMain.Rows(aa)("discountper"), 0, 0, 0, discamount, taxDetail, tblTaxplan, tblTaxplanStructure, prjname, GreterGrossAdd, tbl1cc)
            taxSum = 0
            firstTaxable = 0
            splitTax = 0
            ' taxDetail holds parts separated by |PMS|, and each part holds fields separated by
            ' semicolons. Field 0 is read as taxable, 1 as tax, 2 as cess, 3 as an account number
            ' passed to asFilterParty, 5 as a type code, and 6 as a value shown as 100 minus it.
            If taxDetail <> "" Then
                Dim taxDetails() As String = Split(taxDetail, "|PMS|")
                For m As Integer = 0 To taxDetails.Length - 1
                    taxParts = Split(taxDetails(m), ";")
                    Dim partyName As String = ""
                    partyName = asFilterParty(tblParty, CLng(Val(taxParts(3))))
                    taxSum += Val(taxParts(1))
                    ' Only the first nonzero taxable among the parts is kept, so a line split into
                    ' several tax parts adds its base once rather than once per part.
                    If firstTaxable = 0 Then
                        firstTaxable = Val(taxParts(0))
                    End If
                    ' A positive field 6 sets column 2 to 100 minus it; for example, 35 gives
                    ' 65.00.
                    If Val(taxParts(6)) > 0 Then
                        dtMain.Rows(rowNo)(2) = Format(100 - Val(taxParts(6)), "#######0.00")
                    End If
                    ' Column 3 takes the line's tax: parts of type 0 and 2 are added together (45
                    ' and 45 give 90.00), and a type 1 or 555 part writes its own amount. splitTax
                    ' restarts for each line and the cell is overwritten per line, so after a
                    ' group it holds the figure from the group's last line.
                    If (Val(taxParts(5)) = 0 Or Val(taxParts(5)) = 2) And taxParts(5) <> "" Then
                        splitTax += Val(taxParts(1))
                        dtMain.Rows(rowNo)(3) = Format(splitTax, "#######0.00")
                    ElseIf Val(taxParts(5)) = 1 Then
                        dtMain.Rows(rowNo)(3) = Format(Val(taxParts(1)), "#######0.00")
                    ElseIf Val(taxParts(5)) = 555 Then
                        dtMain.Rows(rowNo)(3) = Format(Val(taxParts(1)), "#######0.00")
                    End If
                    ' Parts of type 3 or 4 add field 2 to both the group cess and the grand cess.
                    ' Column 5 shows the running group figure, so after the group's last line it
                    ' holds the group total.
                    If taxParts(5) <> "" Then
                        If Val(taxParts(5)) = 4 Or Val(taxParts(5)) = 3 Then
                            groupCess += Val(taxParts(2))
                            dtMain.Rows(rowNo)(5) = Format(groupCess, "#######0.00")
                            totalCess += Val(taxParts(2))
                        End If
                    End If
                Next
            End If
            ' Column 4 is rewritten with the running group taxable and ends at the group total,
            ' which the credit step at the next key change then reduces.
            groupTaxable += firstTaxable
            dtMain.Rows(rowNo)(4) = Format(groupTaxable, "#######0.00")
            totalTaxable += Val(firstTaxable)
        Next

        ' After the loop, the last group still needs its credit notes. rowNo below 3 means there
        ' were no source rows, and the step is skipped.
        If creditCheck = 1 Then
            If Not rowNo < 3 Then
                ' aa is set to the last source row, which belongs to the last group, so its state
                ' and tax name drive the filter.
                aa = tblMain.Rows.Count - 1
                If B2cCreditTableForDbcr.Rows.Count > 0 Then
                    dv1.RowFilter = ""
                    dv1 = B2cCreditTableForDbcr.DefaultView
                    dv1.RowFilter = "StateCode='" & tblMain.Rows(aa)("StateCode") & "' and StateName='" & tblMain.Rows(aa)("StateName") & "' and taxper='" & tblMain.Rows(aa)("taxper") & "'"
                    dt10 = dv1.ToTable("kDp")
                    For j = 0 To dt10.Rows.Count - 1
                        Dim creditTaxDetail As String = ""
                        Dim creditDiscount As Double = 0
                        Dim creditTax As Double = 0
                        creditDiscount = dt10.Rows(0)("discountrs") + dt10.Rows(0)("DisForNet")
                        creditTax = 0
                        creditTax = pmsCalTaxAmt(asCon, dt10.Rows(j)("taxper"), dt10.Rows(j)("quantity"), dt10.Rows(j)("rate"), dt10.Rows(j)("mrp"), dt10.Rows(j)("freequantity"), dt10.Rows(j)("discountper"), 0, 0, 0, creditDiscount, creditTaxDetail, tblTaxplan, tblTaxplanStructure, prjname, GreterGrossAdd, tbl1cc)
                        Dim creditTaxSum As Double = 0
                        Dim creditFirstTaxable As Double = 0
                        splitTax = 0
                        If creditTaxDetail <> "" Then
                            Dim creditParts() As String = Split(creditTaxDetail, "|PMS|")
                            For k As Integer = 0 To creditParts.Length - 1
                                taxParts = Split(creditParts(k), ";")
                                Dim creditPartyName As String = ""
                                creditPartyName = asFilterParty(tblParty, CLng(Val(taxParts(3))))
                                creditTaxSum += Val(taxParts(1))
                                If creditFirstTaxable = 0 Then
                                    creditFirstTaxable = Val(taxParts(0))
                                End If
                                If Val(taxParts(6)) > 0 Then
                                End If
                                If (Val(taxParts(5)) = 0 Or Val(taxParts(5)) = 2) And taxParts(5) <> "" Then
                                ElseIf Val(taxParts(5)) = 1 Then
                                ElseIf Val(taxParts(5)) = 555 Then
                                End If
                                If taxParts(5) <> "" Then
                                    If Val(taxParts(5)) = 4 Then
                                        creditCessGroup += Val(taxParts(2))
                                        creditCess += Val(taxParts(2))
                                    End If
                                End If
                            Next
                            creditTaxable += creditFirstTaxable
                        End If
                    Next
                    creditTaxable = CDbl(Format(creditTaxable, "#######0.00"))
                    ' Here the credits are taken from the value already in column 4, the last
                    ' group's taxable. The creditCess collected across all groups is then taken
                    ' from the cess total once.
                    dtMain.Rows(rowNo)(4) = Format(Val(dtMain.Rows(rowNo)(4)) - Val(creditTaxable), "#######0.00")
                    totalTaxable -= Val(creditTaxable)
                    totalCess -= Val(creditCess)
                    creditTaxable = 0
                End If
            End If
        End If
        ' Row 1 receives the grand taxable and cess, already reduced by credits when credit notes
        ' were queried. With no source rows, both show 0.00.
        dtMain.Rows(1)(4) = Format(totalTaxable, "#######0.00")
        dtMain.Rows(1)(5) = Format(totalCess, "#######0.00")
    End Sub


End Module
