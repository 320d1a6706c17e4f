' Builds a B2B summary of sales-type documents for the period held in P_Dt1 and P_Dt2, and writes
' it into a caller-supplied DataTable. A dialog first picks which document kinds take part: sale
' and transfer-out, bill and consignment, or checkout, restaurant and food-and-service, depending
' on the project name. The database table temp is then emptied and refilled with tax names, their
' per-component rates and gsttype values. The project-specific invoice queries join to temp, which
' supplies a rate for each line and filters lines by gsttype. The result rows are grouped by party
' code, invoice, gross and rate into one output row each. Tax figures come from the delimited
' detail string that pmsCalTaxAmt returns for each line, and grand totals are written to row 1 of
' the output.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Precondition: dtMain holds exactly three rows on entry, because output rows are appended and
    ''' then addressed from index 3. It also needs the columns named "Summary For B2B(4)" and "A2"
    ''' and at least 13 columns. FromDate and ToDate are overwritten before use, so the values
    ''' passed in are ignored. The Ex, Nil and NonGst flags only change which product categories and
    ''' zero-rate tax names are admitted; they add no rows of their own.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR1_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)
        ' A failing step, such as a failed query or a missing column, ends the report with its
        ' message.
        On Error GoTo DataFailed
        ' dtTaxRec1 and dtTaxRec2 are loaded once and passed unchanged to every pmsCalTaxAmt call.
        ' dtTaxRec3 is filled only on the TRA path.
        Dim dtTaxRec2 As New DataTable, dtTaxRec1 As DataTable, dtTaxRec3 As DataTable
        Dim dtTPB2B As New DataTable
        Dim dtParty As New DataTable, dtTempTaxRec As New DataTable
        ' Running totals for row 1: dblTAmt adds gross once per document, dblTQty adds the taxable
        ' value (despite its name), and dblTTaxAmt adds the amounts of gsttype 3 and 4 entries.
        ' dblGTotal is reset for each source row.
        Dim dblTQty As Double, dblTAmt As Double, dblTTaxAmt As Double, dblGTotal As Double
        dblTQty = 0
        dblTAmt = 0
        dblTTaxAmt = 0
        dtTaxRec1 = pmsFillTable("Select * from taxplan", asCon)
        dtTaxRec2 = pmsFillTable("select * from taxplanstructure", asCon)
        ' dtParty is the lookup table handed to asFilterParty for each tax detail entry.
        dtParty = pmsFillTable("select * from Party", asCon)
        Dim dtCompany As DataTable = pmsFillTable("select * from Company", asCon)

        Dim strQr2 As String, strQr1 As String = "", strQr3 As String, strInvoiceQry2 As String = "", strInvoiceQry3 As String = ""
        Dim strSaleTaxQry As String, strTrOutTaxQry As String
        ' CDate raises an error if P_Dt1 or P_Dt2 cannot be converted, and the handler then ends
        ' the report. Every later query formats these dates as MM/dd/yyyy inside # delimiters, as
        ' Access SQL expects.
        FromDate = CDate(P_Dt1) : ToDate = CDate(P_Dt2)
        ' intCusDecide selects the document sources for PMS, JMS and TRA: 1 is the first kind
        ' only, 2 the second only, 3 both. It stays 1 when neither box is ticked, and it is never
        ' changed on the HMS path.
        Dim i As Integer, intCusDecide As Integer = 1
        Dim str1 As String = "", str2 As String = "", i2 As Integer = 0, i3 As Integer = 0, strQuery4 As String = "", strQuery5 As String = ""
        Dim strParty1 As String, strParty2 As String, strParty3 As String, strParty4 As String, strParty5 As String
        If useCusParty Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                strParty1 = "|SL|SALE,TRANSFEROUT"
                strParty2 = "Select All"
                strParty3 = "1000"
                strParty4 = "1"
                ' The dialog offers the two kinds named in strParty1. Later code treats ticked
                ' grid row 0 as the sales queries and ticked row 1 as the transfer-out queries.
                JK_LoadCusparty(strParty1, 1, strParty2, strParty3, strParty4, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' Closing the dialog ends the method before temp is touched or any row is added to
                ' dtMain.
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' Both rows ticked gives 3, only row 0 gives 1, only row 1 gives 2, and none
                ' leaves the default 1.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    intCusDecide = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        intCusDecide = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        intCusDecide = 2
                    End If
                End If
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "TRA" Then
                ' For TRA, row 0 selects the sale-bill queries and row 1 the unbilled consignment
                ' (chalan) queries.
                strParty1 = "|SL|BILL,CONSIGNMENT"
                strParty2 = "Select All"
                strParty3 = "1000"
                strParty4 = "1"
                JK_LoadCusparty(strParty1, 1, strParty2, strParty3, strParty4, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    intCusDecide = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        intCusDecide = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        intCusDecide = 2
                    End If
                End If
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then
                ' HMS has three rows, and i3 is built like a sum: 4 for row 0 (checkout), 2 for
                ' row 1 (restaurant), 1 for row 2 (food and service). For example, rows 0 and 2
                ' ticked give 5. Nothing ticked gives 7, the same as all three.
                strParty1 = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                strParty2 = "Select All"
                strParty3 = "1000"
                strParty4 = "1"
                JK_LoadCusparty(strParty1, 1, strParty2, strParty3, strParty4, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                If (JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True) Then
                    If (JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True) Then
                        If (JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True) Then
                            i3 = 7
                        Else
                            i3 = 6
                        End If
                    Else
                        If (JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True) Then
                            i3 = 5
                        Else
                            i3 = 4
                        End If
                    End If
                Else
                    If (JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True) Then
                        If (JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True) Then
                            i3 = 3
                        Else
                            i3 = 2
                        End If
                    Else
                        If (JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True) Then
                            i3 = 1
                        Else
                            i3 = 7
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            End If
        Else
            ' Without the dialog, PMS, JMS and TRA report only the first document kind, and HMS
            ' reports all three kinds.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                intCusDecide = 1
            ElseIf UCase(prjname) = "HMS" Then
                i3 = 7
            End If
        End If
        'Taxrec2 Start
        Dim dtExcludeTaxPlan As New DataTable
        Dim dtNilTaxPlan As New DataTable
        Dim dtNonGstTaxPlan As New DataTable
        Dim dtCatTaxPlan As New DataTable
        ' y1 is set by ExNilAll or ExAll, and y2 by ExNilAll or NilAll. Together they decide which
        ' zero-rate tax names from real invoices are added to temp.
        Dim y1 As Boolean = False
        Dim y2 As Boolean = False
        Dim y3 As Boolean = False

        str1 = ""
        str2 = ""
        strQuery4 = ""
        strQuery5 = ""
        strInvoiceQry2 = ""
        strInvoiceQry3 = ""
        ' The flags are applied in a fixed order, and each set flag overwrites strInvoiceQry2.
        ' With ExNilAll and NilAll both set, for example, the filter ends as category 2 only,
        ' while y1 and y2 both stay True. strInvoiceQry2 is spliced into the PMS/JMS WHERE clause
        ' as extra OR terms on gstProdCategory.
        If ExNilAll = True Then
            strInvoiceQry2 = " or product.gstProdCategory=3 or product.gstProdCategory=2 "
            y1 = True
            y2 = True
        End If
        ' The Hsn variants and NonOpt only clear the extra category terms. They leave y1 and y2 as
        ' earlier flags set them.
        If ExNilHsn = True Then
            strInvoiceQry2 = ""
            str1 = ""
            str2 = ""
            strQuery4 = ""
            strQuery5 = ""

        End If
        If ExAll = True Then
            strInvoiceQry2 = " or product.gstProdCategory=3 "
            y1 = True
        End If
        If ExHsn = True Then
            strInvoiceQry2 = ""
            str1 = ""
            str2 = ""
            strQuery4 = ""
            strQuery5 = ""
        End If
        If NilAll = True Then
            strInvoiceQry2 = " or product.gstProdCategory=2 "
            y2 = True
        End If
        If NilHsn = True Then
            strInvoiceQry2 = ""
            str1 = ""
            str2 = ""
            strQuery4 = ""
            strQuery5 = ""
        End If
        ' NonGstAll widens the PMS/JMS category filter to 4 but sets neither y1 nor y2, so no
        ' invoice-derived tax names are added to temp for it.
        If NonGstAll = True Then
            strInvoiceQry2 = " or product.gstProdCategory=4 "

        End If
        If NonGstHsn = True Then
            strInvoiceQry2 = ""
            str1 = ""
            str2 = ""
            strQuery4 = ""
            strQuery5 = ""
        End If
        If NonOpt = True Then
            strInvoiceQry2 = ""
            str1 = ""
            str2 = ""
            strQuery4 = ""
            strQuery5 = ""
        End If
        ' temp is a shared database table. Emptying it first stops names from an earlier run from
        ' joining to this run's invoices, and the rows written here stay in it after the method
        ' returns.
        strQr1 = "delete * from temp"
        dtCatTaxPlan = pmsFillTable(strQr1, asCon) 'dtCatTaxPlan Start
        ' strQr1 lists plans whose account has no structure row with GSTTYPE 1, at their full
        ' percent. strQr3 lists plans that do have such a row, at half the percent: a plan at 18
        ' gives per1 9. Both produce one row per distinct name, rate and gsttype, so a name can
        ' appear more than once.
        strQr1 = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0 and percent > 0 "
        strQr3 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) and percent > 0 order by per1,taxname"
        ' This source choice also runs for TRA and HMS. For those projects it still reads the sale
        ' and Transferout tables, with intCusDecide at the value set above. Each query keeps only
        ' names with percent 0 and TAXINQTY 0 that appear on detail lines of the period.
        If intCusDecide = 1 Then
            If y1 = True And y2 = False Then
                ' Zero-rate tax names actually used in the period on category 3 products are
                ' tagged with gsttype 555 in temp.dinteger. When y1 and y2 are both set, the
                ' last branch takes categories 2 and 3 together.
                strSaleTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "
            Else
                If y2 = True And y1 = False Then
                    strSaleTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "
                Else
                    If y1 = True And y2 = True Then
                        strSaleTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "
                    End If
                End If
            End If
            ' When neither y1 nor y2 is set, strSaleTaxQry is never assigned. strInvoiceQry3 is
            ' then not used in the temp fill.
            strInvoiceQry3 = strSaleTaxQry
        ElseIf intCusDecide = 2 Then
            If y1 = True And y2 = False Then
                strTrOutTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "

            Else
                If y2 = True And y1 = False Then
                    strTrOutTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "

                Else
                    If y1 = True And y2 = True Then
                        strTrOutTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "

                    End If


                End If
            End If
            strInvoiceQry3 = strTrOutTaxQry
        ElseIf intCusDecide = 3 Then
            If y1 = True And y2 = False Then
                strSaleTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "

            Else
                If y2 = True And y1 = False Then
                    strSaleTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "

                Else
                    If y1 = True And y2 = True Then
                        strSaleTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((sale left join saledetail on sale.invno=saledetail.invno)left join product on saledetail.pno1=product.pno1)left join taxplan on saledetail.taxper=taxplan.taxname where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0  and taxplan.TAXINQTY=0 "

                    End If

                End If
            End If

            If y1 = True And y2 = False Then
                strTrOutTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and  product.gstProdCategory=3 and taxplan.percent=0 and taxplan.TAXINQTY=0 "

            Else
                If y2 = True And y1 = False Then
                    strTrOutTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and product.gstProdCategory=2  and taxplan.percent=0 and taxplan.TAXINQTY=0 "

                Else
                    If y1 = True And y2 = True Then
                        strTrOutTaxQry = "Select distinct taxname,percent as per1,555 as gsttype from ((Transferout left join Transferoutdetail on Transferout.invno=Transferoutdetail.invno)left join product on Transferoutdetail.pno1=product.pno1)left join taxplan on Transferoutdetail.taxper=taxplan.taxname where Transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=2 or product.gstProdCategory=3) and taxplan.percent=0 and taxplan.TAXINQTY=0 "

                    End If
                End If
            End If
            ' Sale and transfer-out names are merged, and the outer DISTINCT removes names used in
            ' both.
            strInvoiceQry3 = "Select distinct taxname,per1,gsttype from (" & strSaleTaxQry & " union all " & strTrOutTaxQry & ")"
        End If
        ' The invoice-derived zero-rate names are added only when y1 or y2 is set. The two
        ' plan lists are always loaded. strQr3 comes last, as its ORDER BY sorts the whole union.
        If y1 = True Or y2 = True Then
            dtCatTaxPlan = pmsFillTable(strQr1 & " union all " & strInvoiceQry3 & " union all " & strQr3, asCon)
        Else
            dtCatTaxPlan = pmsFillTable(strQr1 & " union all " & strQr3, asCon)
        End If
        ' Each listed row becomes one temp row: the name goes to dstring with single quotes
        ' doubled, the rate to ddouble, and the gsttype to dinteger. For example, a plan at 18
        ' listed by strQr3 with gsttype 1 is stored as ddouble 9 and dinteger 1.
        For i = 0 To dtCatTaxPlan.Rows.Count - 1
            strQr1 = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtCatTaxPlan.Rows(i).Item(0).ToString, "'", "''") & "'," & dtCatTaxPlan.Rows(i).Item(1) & "," & dtCatTaxPlan.Rows(i).Item(2) & ")"
            dtExcludeTaxPlan = pmsFillTable(strQr1, asCon)
        Next
        ' Each temp row is paired with its plan account, and the result is passed to every
        ' pmsCalTaxAmt call as dtTempTaxRec.
        strQr1 = "Select temp.*,Taxplan.account from temp left join Taxplan on temp.dstring=Taxplan.taxname"
        dtTempTaxRec = pmsFillTable(strQr1, asCon) 'dtCatTaxPlan End
        dtCatTaxPlan.Dispose()
        dtExcludeTaxPlan.Dispose()
        'Taxrec_Start
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' Sale lines are grouped per invoice, product, batch, tax name, discount percent and
            ' rate, with quantities, tax and discounts summed. Only parties with a non-empty bstno
            ' are included. A line whose tax name is not in temp gets a NULL dinteger, and
            ' "temp.dinteger <> 4" is then not true, so that line is dropped as well as gsttype 4
            ' lines. Lines without a product pass through the "is null" term.
            strQr2 = "SELECT  'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, sum(saledetail.quantity) as quantity,  sum(saledetail.freequantity) as freequantity, sum(saledetail.repqty) as repqty, saledetail.taxper, sum(saledetail.tax) as tax,  sale.orderno, sale.orderdate, saledetail.discountper, sum(saledetail.discountrs) as discountrs, sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON saledetail.taxper = temp.dstring where party.bstno <>'' and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strInvoiceQry2 & " " & str1 & " " & str2 & "  or product.gstProdCategory is null ) and temp.dinteger <> 4   group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper,  sale.orderno, sale.orderdate, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype, temp.ddouble , temp.dinteger"
            ' Transfer-outs count only when postinginaccount is -1, which is True in Access. The
            ' series name is a constant empty string, so it is left out of the GROUP BY. The
            ' column order matches the sale query, because UNION ALL pairs columns by position.
            strQr3 = " SELECT  'T' as doctype,transferout.invno,'' as seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, transferout.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, sum(transferoutdetail.quantity) as quantity,  sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, sum(transferoutdetail.tax) as tax,  transferout.orderno, transferout.orderdate, transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, sum(transferoutdetail.DisForNet) as DisForNet , transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1)  LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring where party.bstno <>'' and transferout.postinginaccount=-1 AND transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & strInvoiceQry2 & " " & str1 & " " & str2 & " or product.gstProdCategory is null ) and temp.dinteger <> 4  group by transferout.invno,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, transferout.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper,  transferout.orderno, transferout.orderdate, transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype, temp.ddouble , temp.dinteger"
            If intCusDecide = 3 Then
                strInvoiceQry3 = strQr2 & " union all " & strQr3
            ElseIf intCusDecide = 2 Then
                strInvoiceQry3 = strQr3

            ElseIf intCusDecide = 1 Then
                strInvoiceQry3 = strQr2

            End If
            ' The ORDER BY keeps all rows of one document and rate next to each other. The
            ' grouping loops below compare each row only with the one before it, so they depend on
            ' this.
            dtTPB2B = pmsFillTable(strInvoiceQry3 & " order by  invdate,seriesname,csno, temp.ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "TRA" Then
            Dim L1 As Integer, L2 As Integer, L3 As String, L4 As String, Rc As Integer

            Dim dt1 As DataTable

            L1 = 0
            ' TAXAMTFORGST sets L1, a gross threshold: only documents with gross strictly above L1
            ' are reported. It stays 0 when the parameter is missing or empty.
            dt1 = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If dt1.Rows.Count > 0 Then
                If dt1.Rows(0).Item("FieldValue1").ToString <> "" Then
                    L1 = Val(dt1.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                L1 = 0
            End If
            dt1.Dispose()

            L2 = 5
            ' L2 is the TAXPERCENTFORB2B parameter, 5 when absent. Untaxed sales and
            ' consignments are reported at L2 / 2, under the first tax name in name order
            ' whose percent equals that half, or no name when there is none. For example, 5
            ' gives 2.5.
            dt1 = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If dt1.Rows.Count > 0 Then
                If dt1.Rows(0).Item("FieldValue1").ToString <> "" Then
                    L2 = Val(dt1.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                L2 = 5
            End If
            dt1.Dispose()

            ' Taxed TRA bills take the party name from address3 and the party code from faxno, and
            ' the quantity from TotalPks. gtotal is TaxAmountOn when it is present and positive,
            ' otherwise total. DISTINCT collapses the copies that the chalan and chalandetail
            ' joins produce.
            strInvoiceQry2 = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax,  saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON sale.TAXPLAN = temp.dstring where party.faxno <>'' and sale.taxper<>0 and sale.gross > " & L1 & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
            ' Val(L2 / 2) places the half rate directly into the SQL text: the default 5 gives
            ' "percent=2.5".
            str1 = " select distinct taxname from taxplan where percent=" & Val(L2 / 2) & " order by taxname"
            dtTaxRec3 = pmsFillTable(str1, asCon)
            ' Untaxed bills do not join temp, so the gsttype 4 filter does not apply to them. Each
            ' gets the fixed tax name found above, ddouble L2 / 2 and dinteger 0. When no plan
            ' matches, the tax name is an empty string.
            L4 = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & Replace(If(dtTaxRec3.Rows.Count > 0, dtTaxRec3.Rows(0).Item("taxname").ToString, ""), "'", "''") & "'  AS TAXPER, saledetail.tax, " & " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal,0 as  ReverseChargeBasis, " & Val(L2 / 2) & " as ddouble , 0 as dinteger" & " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & " where party.faxno <>'' and sale.taxper=0 and sale.gross > " & L1 & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            ' Consignments count only while billno is '0'. They use doctype 'U', csno 0, rtotal as
            ' gross, and their own gtotal column.
            str2 = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax,  0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)   LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring where party.faxno <>'' and chalan.billno='0' and chalan.taxper<>0 and chalan.rtotal > " & L1 & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
            ' Untaxed consignments get the same fixed tax name and half rate as untaxed bills.
            strQuery4 = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, '" & Replace(If(dtTaxRec3.Rows.Count > 0, dtTaxRec3.Rows(0).Item("taxname").ToString, ""), "'", "''") & "'  AS TAXPER, 0 as tax, " & " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal,0 as  ReverseChargeBasis, " & Val(L2 / 2) & " as ddouble , 0 as dinteger" & " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " & " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & " where party.faxno <>'' and chalan.billno='0' and chalan.taxper=0 and chalan.rtotal > " & L1 & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            ' Sale bills, taxed and untaxed, belong to choice 1, and consignments to choice 2. All
            ' four queries share one column order so that they can be combined with UNION ALL.
            If intCusDecide = 3 Then
                strInvoiceQry3 = strInvoiceQry2 & " union all " & L4 & " union all " & str2 & " union all " & strQuery4
            ElseIf intCusDecide = 2 Then
                strInvoiceQry3 = str2 & " union all " & strQuery4
            ElseIf intCusDecide = 1 Then
                strInvoiceQry3 = strInvoiceQry2 & " union all " & L4

            End If
            ' After a UNION the sort must use the output column names, which is why ddouble
            ' appears here without the temp prefix.
            dtTPB2B = pmsFillTable(strInvoiceQry3 & " order by  invdate,seriesname,csno, ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "HMS" Then
            Dim strRestBillQry As String = ""
            Dim strRestQry As String, strServiceQry As String
            ' Checkout rows take the party code and name from checkin and use days as the
            ' quantity. Rate fills both rate and mrp, and the room's gstProdCategory must be 0, 1
            ' or NULL.
            str2 = "SELECT  'C' as doctype, Checkout.CheckOutNo as invno , Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno,checkin.name as PartyName, checkin.statecode AS STATECODE,  StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity,  0 as freequantity, checkoutdetail.TaxPer,  checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,0 as ReverseChargeBasis,temp.ddouble , temp.dinteger FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno)  LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring where checkin.bstno <>'' and Checkout.CheckOutDate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' The series prefix is stripped before Val when BILLSERIES is set. For example, series
            ' "RB" and bill "RB125" give MID from position 3, which is "125", and invno 125.
            strRestBillQry = " SELECT  'R' as doctype, val(IIF(ISNULL(BILLSERIES),RestaurentBill.BILLNO,MID(RestaurentBill.BILLNO,LEN(BILLSERIES)+1,LEN(RestaurentBill.BILLNO)))) as invno , restaurentbill.Billdate as invdate, restaurentbill.bstno,'' as PartyName, restaurentbill.STATECODE,  StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity,   0  as freequantity, RestaurentBilldetail.taxper,  RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger FROM ((((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno)  left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring)LEFT JOIN RESTAURENT ON RestaurentBill.RestaurentNo=RESTAURENT.SNO  where restaurentbill.bstno <>''  AND restaurentbill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' The outer select reorders the restaurant columns and inserts ReverseChargeBasis 0,
            ' which the inner query lacks. UNION ALL with the checkout and food queries pairs
            ' columns by position, so all three need the same column order.
            strRestQry = "SELECT  doctype, invno , invdate, bstno, PartyName, STATECODE, StateName, gross, quantity, freequantity, taxper,  discountper, discountrs, DisForNet, rate, mrp, 0 as ReverseChargeBasis, ddouble , dinteger from (" & strRestBillQry & ")as mr"
            str1 = " SELECT  'F' as doctype,val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno,'' as PartyName, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,   0  as freequantity, FoodBilldetail.taxper,  Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, 0 as ReverseChargeBasis, temp.ddouble , temp.dinteger FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno)  left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring where FoodNServiceBill.bstno <>''  AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            strServiceQry = " SELECT  'F' as doctype, val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno,'' as PartyName, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,   0  as freequantity, ServiceBilldetail.taxper,  ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, 0 as ReverseChargeBasis, temp.ddouble , temp.dinteger FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno)  left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring where FoodNServiceBill.bstno <>''  AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' Food and service details share doctype 'F' and are joined with UNION ALL, so two
            ' identical rows from them both stay.
            str1 = str1 & " union all " & strServiceQry
            strInvoiceQry2 = ""

            ' These branches follow the i3 codes worked out above: 7 is all three kinds, 6
            ' checkout and restaurant, 5 checkout and food/service, 4 checkout only, 3 restaurant
            ' and food/service, 2 restaurant only, 1 food/service only.
            If i3 = 7 Then
                If strRestQry <> "" And str1 <> "" Then
                    strInvoiceQry2 = str2 & " union all " & strRestQry & " union all " & str1 & " order by  invdate,invno, temp.ddouble,taxper"
                Else
                    strInvoiceQry2 = str2 & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If

            ElseIf i3 = 6 Then
                If strRestQry <> "" Then
                    strInvoiceQry2 = str2 & " union all " & strRestQry & " order by  invdate,invno, temp.ddouble,taxper"
                Else
                    strInvoiceQry2 = str2 & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If
            ElseIf i3 = 5 Then
                If (str1 <> "") Then
                    strInvoiceQry2 = str2 & " union all " & str1 & " order by  invdate,invno, temp.ddouble,taxper"
                Else
                    strInvoiceQry2 = str2 & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If
            ElseIf i3 = 4 Then
                strInvoiceQry2 = str2 & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
            ElseIf i3 = 3 Then
                If strRestQry <> "" And str1 <> "" Then
                    strInvoiceQry2 = strRestQry & " union all " & str1 & " order by  invdate,invno, temp.ddouble,taxper"
                End If
            ElseIf i3 = 2 Then
                If strRestQry <> "" Then
                    strInvoiceQry2 = strRestQry & " order by invdate,invno, ddouble,taxper"
                End If
            ElseIf i3 = 1 Then
                If (str1 <> "") Then
                    strInvoiceQry2 = str1 & " order by  invdate,invno, temp.ddouble,taxper"
                End If
            End If

            dtTPB2B = pmsFillTable(strInvoiceQry2, asCon)
        End If
        'Taxrec_end
        Dim strGSTN As String = "", strGSTN2 As String = "", strGSTN3 As String = "", strGSTN4 As String = "", strGSTN5 As String = "", strGSTN6 As String = "", strGSTN7 As String = "", strGSTN8 As String = ""
        Dim i4 As Integer = 0, i5 As Integer = 0, i6 As Integer = 0, i1 As Integer = 0
        Dim dbltot3 As Double = 0, dbltot5 As Double = 0, dbltot4 As Double = 0
        i6 = 0
        ' First pass: one blank row is added to dtMain for each run of consecutive rows that share
        ' party code, invoice, gross and rate. The comparison ignores case. For example, invoice
        ' 101 with lines at rates 9 and 6 adds two rows.
        For i1 = 0 To dtTPB2B.Rows.Count - 1
            strGSTN = dtTPB2B.Rows(i1)("bstno").ToString & " " & dtTPB2B.Rows(i1)("InvNo").ToString & " " & dtTPB2B.Rows(i1)("gross").ToString & " " & dtTPB2B.Rows(i1)("ddouble").ToString
            If UCase(strGSTN) <> UCase(strGSTN2) Then
                Dim pnewRowB2B As DataRow = dtMain.NewRow
                dtMain.Rows.Add(pnewRowB2B)
            End If
            strGSTN2 = dtTPB2B.Rows(i1)("bstno").ToString & " " & dtTPB2B.Rows(i1)("InvNo").ToString & " " & dtTPB2B.Rows(i1)("gross").ToString & " " & dtTPB2B.Rows(i1)("ddouble").ToString
        Next
        strGSTN = "" : strGSTN2 = ""
        ' i2 starts at 2, so the first key change moves it to row 3, the first row added above.
        ' This matches only if dtMain held exactly three rows on entry.
        i2 = 2 : Dim blnFrPack As Boolean = False
        Dim col9 As Integer = 3
        i3 = 0 : i5 = 0
        ' Second pass over the same rows with the same key test, so i2 steps through the added
        ' rows in the order they were created.
        For i1 = 0 To dtTPB2B.Rows.Count - 1
            strGSTN = dtTPB2B.Rows(i1)("bstno").ToString & " " & dtTPB2B.Rows(i1)("InvNo").ToString & " " & dtTPB2B.Rows(i1)("gross").ToString & " " & dtTPB2B.Rows(i1)("ddouble").ToString
            If UCase(strGSTN) <> UCase(strGSTN2) Then
                i2 = i2 + 1
                ' The taxable sum (dbltot4) and the gsttype 3/4 sum (dbltot3) restart for each
                ' output row. dbltot5 restarts for each source row.
                dbltot4 = 0 : dbltot3 = 0
            End If
            strGSTN2 = dtTPB2B.Rows(i1)("bstno").ToString & " " & dtTPB2B.Rows(i1)("InvNo").ToString & " " & dtTPB2B.Rows(i1)("gross").ToString & " " & dtTPB2B.Rows(i1)("ddouble").ToString
            dbltot5 = 0
            ' Columns 0 to 9 are rewritten by every source row of a group, so the last row of the
            ' group decides their values.
            dtMain.Rows(i2)(0) = dtTPB2B.Rows(i1)("bstno")
            dtMain.Rows(i2)(1) = dtTPB2B.Rows(i1)("PartyName")

            '_InvNo
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                dtMain.Rows(i2)(2) = dtTPB2B.Rows(i1)("InvNo")
            ElseIf UCase(prjname) = "HMS" Then
                ' HMS invoice numbers are prefixed by document type, because checkout, restaurant
                ' and food numbers can coincide. Any other doctype leaves column 2 empty.
                If UCase(dtTPB2B.Rows(i1)("doctype").ToString) = "C" Then
                    dtMain.Rows(i2)(2) = "CHKOUT-" & dtTPB2B.Rows(i1)("InvNo")
                ElseIf UCase(dtTPB2B.Rows(i1)("doctype").ToString) = "R" Then
                    dtMain.Rows(i2)(2) = "RES-" & dtTPB2B.Rows(i1)("InvNo")
                ElseIf UCase(dtTPB2B.Rows(i1)("doctype").ToString) = "F" Then
                    dtMain.Rows(i2)(2) = "F&S-" & dtTPB2B.Rows(i1)("InvNo")
                End If

            End If
            '_InvDate
            dtMain.Rows(i2)(3) = Format(dtTPB2B.Rows(i1)("InvDate"), "dd-MMM-yyyy")
            '_InvAmt
            dtMain.Rows(i2)(4) = Format(dtTPB2B.Rows(i1)("Gross"), "########0.00")
            ' Gross is added to dblTAmt only when the invoice number or doctype changes from the
            ' previous row. An invoice split over two rates therefore adds its gross once. For
            ' TRA, gtotal is passed to pmsCalTaxAmt only on that first row and 0 on the rest.
            strGSTN3 = dtTPB2B.Rows(i1)("InvNo") : strGSTN5 = dtTPB2B.Rows(i1)("doctype")
            dblGTotal = 0
            If strGSTN3 <> strGSTN4 Or strGSTN5 <> strGSTN6 Then
                dblTAmt = dblTAmt + dtTPB2B.Rows(i1)("Gross")
                If UCase(prjname) = "TRA" Then
                    dblGTotal = Val(dtTPB2B.Rows(i1)("gtotal").ToString)
                End If
            End If
            strGSTN6 = dtTPB2B.Rows(i1)("doctype") : strGSTN4 = dtTPB2B.Rows(i1)("InvNo")
            ' The place-of-supply column is filled only when both the state code and the state
            ' name are present. Otherwise it keeps its earlier value.
            If Not IsDBNull(dtTPB2B.Rows(i1)("StateCode")) And Not IsDBNull(dtTPB2B.Rows(i1)("StateName")) Then
                '_POS
                dtMain.Rows(i2)(5) = dtTPB2B.Rows(i1)("StateCode") & "-" & dtTPB2B.Rows(i1)("StateName")
            End If
            ' Every query in this method selects ReverseChargeBasis as 0, so this column is "N"
            ' for every row they produce.
            If dtTPB2B.Rows(i1)("ReverseChargeBasis") = 0 Then
                '_ReverseChargeBasis
                dtMain.Rows(i2)(6) = "N"
            Else
                dtMain.Rows(i2)(6) = "Y"
            End If
            '_InvType
            dtMain.Rows(i2)(8) = "Regular"
            dtMain.Rows(i2)(9) = ""

            Dim strTaxDetail As String = ""
            Dim dblNetdisc As Double = 0
            ' The net discount passed on is the sum of the rupee discount and DisForNet.
            dblNetdisc = txcNum(dtTPB2B.Rows(i1)("discountrs")) + txcNum(dtTPB2B.Rows(i1)("DisForNet"))
            ' strTaxDetail is read back after the call and parsed below as entries separated by
            ' "|PMS|". Each entry has fields separated by ";". Of these, field 0 is a base amount,
            ' field 1 an amount, field 2 a gsttype 3/4 amount, field 3 a party code, field 5 a
            ' gsttype and field 6 a complement of the rate.
            Dim dblGtot As Double = mdlCommon.pmsCalTaxAmt(asCon, dtTPB2B.Rows(i1)("taxper"), dtTPB2B.Rows(i1)("quantity"), dtTPB2B.Rows(i1)("rate"), dtTPB2B.Rows(i1)("mrp"), dtTPB2B.Rows(i1)("freequantity"), dtTPB2B.Rows(i1)("discountper"), 0, 0, 0, dblNetdisc, strTaxDetail, dtTaxRec1, dtTaxRec2, prjname, dblGTotal, dtTempTaxRec)
            Dim dblGtot1 As Double = 0
            Dim dblGtot2 As Double = 0
            dbltot5 = 0
            If strTaxDetail <> "" Then
                Dim pstrTxC1() As String
                Dim pstrTxC() As String = Split(strTaxDetail, "|PMS|")
                For i = 0 To pstrTxC.Length - 1
                    pstrTxC1 = Split(pstrTxC(i), ";")
                    Dim strPartyname As String = ""
                    ' Field 3 is converted with Val and then CLng, so a non-numeric field looks up
                    ' code 0. An entry with fewer than seven fields raises an index error, which
                    ' ends the report.
                    strPartyname = asFilterParty(dtParty, CLng(Val(pstrTxC1(3))))
                    '_TaxRate--multiple
                    If Val(pstrTxC1(6)) > 0 Then
                        ' The rate column is 100 minus field 6 whenever field 6 is positive. For
                        ' example, a field 6 value of 82 gives "18.00". With several entries, the
                        ' last positive one wins.
                        dtMain.Rows(i2)(7) = Format(100 - Val(pstrTxC1(6)), "#######0.00")
                    End If
                    dblGtot1 += Val(pstrTxC1(1))
                    ' Only the first entry's field 0 is kept as this row's taxable base, unless
                    ' that value is 0, in which case a later non-zero one is used.
                    If dblGtot2 = 0 Then
                        dblGtot2 = Val(pstrTxC1(0))
                    End If
                    ' The extra empty-string test stops a blank gsttype field from being read as 0
                    ' by Val. Types 0 and 2 are summed within one source row, while types 1 and
                    ' 555 overwrite column 10 with their own amount.
                    If (((Val(pstrTxC1(5)) = 0 Or Val(pstrTxC1(5)) = 2) And pstrTxC1(5) <> "")) Then
                        '_TaxRateAmt--Multiple
                        dbltot5 += Val(pstrTxC1(1))
                        dtMain.Rows(i2)(10) = Format(dbltot5, "#######0.00")
                    ElseIf Val(pstrTxC1(5)) = 1 Then
                        dtMain.Rows(i2)(10) = Format((Val(pstrTxC1(1))), "#######0.00")
                    ElseIf Val(pstrTxC1(5)) = 555 Then
                        dtMain.Rows(i2)(10) = Format((Val(pstrTxC1(1))), "#######0.00")
                    End If
                    If pstrTxC1(5) <> "" Then
                        ' Types 3 and 4 add field 2 to the row's column 12 total and to the grand
                        ' total dblTTaxAmt.
                        If Val(pstrTxC1(5)) = 4 Or Val(pstrTxC1(5)) = 3 Then
                            '_Cess
                            dbltot3 += Val(pstrTxC1(2))
                            dtMain.Rows(i2)(12) = Format(dbltot3, "#######0.00")
                            dblTTaxAmt += Val(pstrTxC1(2))
                        End If
                    End If
                Next
            End If
            '_TaxableVal
            dbltot4 = dbltot4 + Val(dblGtot2)
            dtMain.Rows(i2)(11) = Format((dbltot4), "#######0.00")
            'B2BAmt
            dblTQty = dblTQty + Val(dblGtot2)
        Next
        i4 = 0 : i5 = 0
        '_InvSr
        Dim dtTemp As DataTable, dtTemp1 As DataTable
        ' The counts of distinct values in the two named columns, minus 3 for the three rows
        ' present on entry, go into row 1. For example, 10 distinct values give 7. The subtraction
        ' is exact only when each of those three rows holds a value that no data row repeats.
        dtTemp = dtMain.DefaultView.ToTable(True, "Summary For B2B(4)")
        i4 = dtTemp.Rows.Count
        dtTemp1 = dtMain.DefaultView.ToTable(True, "A2")
        i5 = dtTemp1.Rows.Count
        dtMain.Rows(1).Item(0) = i4 - 3
        dtMain.Rows(1).Item(2) = i5 - 3
        ' Row 1 receives the totals: gross once per document in column 4, the taxable value in
        ' column 11, and the gsttype 3/4 amount in column 12.
        dtMain.Rows(1).Item(4) = Format(dblTAmt, "#######0.00")
        dtMain.Rows(1).Item(11) = Format(dblTQty, "#######0.00")
        dtMain.Rows(1).Item(12) = Format(dblTTaxAmt, "#######0.00")
        ' Leaves before the handler, so a run that succeeds shows no message.
        Exit Sub
DataFailed:
        ' Rows already added to dtMain and rows written to temp stay as they are when an error
        ' ends the run.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
End Module
