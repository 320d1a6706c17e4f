' Collects large interstate sales to buyers with no GST number and writes them into dtMain as one
' row per invoice and tax rate, with a summary in row 1. The sales can be sale invoices, stock
' transfers, transport bills and chalans, or hotel checkout, restaurant and food-and-service
' bills, depending on the project name. The routine loads the tax plans, parties and company, then
' asks JK_FrmCusparty which document kinds to include. It then rebuilds the temp table as a lookup
' from tax name to rate and GST type, because every report query joins that table. The chosen
' union query fills dt3. Consecutive dt3 rows with the same invoice, gross and rate are merged
' into one dtMain row. Each source row is priced through pmsCalTaxAmt, whose '|PMS|'-separated
' result supplies the rate, taxable value and cess columns.
Imports System.Data.OleDb
Imports System.Math
Imports Newtonsoft.Json
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain with one row per invoice and rate for interstate sales to unregistered buyers
    ''' above the gross threshold. Row 1 holds the summary. Columns: 0 invoice, 1 date, 2 gross, 3
    ''' state, 4 field-6 percentage, 5 rate, 6 taxable value, 7 cess, 8 e-commerce GSTIN, 9 reverse
    ''' charge.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR2_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDb.OleDbConnection, Optional ByVal useCusParty As Boolean = True)
        ' With this handler, any statement that raises an error is skipped and execution continues
        ' with the next line. A failed query, an empty Company table or a bad value in a source
        ' row therefore leaves variables and dtMain cells at their earlier values instead of
        ' stopping the report.
        On Error Resume Next
        ' Several of these locals are reused for other meanings further down. strqury, ReCheckout,
        ' strlastssaccount and strqryservice hold different source queries for each project.
        ' lastcuscode and laststatecode hold the previous dt3 row's doctype and invoice number.
        Dim dtparam As New DataTable
        Dim dtparam2 As New DataTable
        Dim dtParam3 As New DataTable
        Dim dtTemp3 As New DataTable
        Dim unreggrosstotal As Double
        Dim cusopt As Integer
        Dim dsquery As String
        Dim intslno As Integer
        Dim gCusValue As Integer
        Dim intsale As Integer
        Dim strquery As String
        Dim gCusPara As String
        Dim strcusname As String
        Dim gcussubtext As String
        Dim strcusvalue As String
        Dim strcusfull As String
        Dim gcusdefault As String
        Dim straccount As String
        Dim strcusallvalue As String
        Dim intfirst As Integer
        Dim strTaxname As String
        Dim intcountno As Integer
        Dim straleady As String
        Dim grosstotal As Double
        Dim cnotaxtotal As Double
        Dim reversechargetotal As Double
        Dim intcount As Integer
        Dim intlast As Integer
        Dim straleady3 As String
        Dim gtotalamt As Double
        Dim straleady2 As String
        Dim totaltaxamt As Double
        Dim straccstruct As String
        Dim strqry1 As String
        Dim strqry2 As String
        Dim strinvno As String
        Dim strretinvno As String
        Dim straccarray As String
        Dim striamt As Double
        Dim staramt As Double
        Dim stricamt As Double
        Dim intrecno As Integer
        Dim dttaxplan1 As New DataTable 'dt of taxplan
        Dim dttaxplanst As New DataTable 'dt of tax plan structure
        Dim dtparty As New DataTable 'dt of party
        Dim dtcompany As New DataTable 'dt of Company
        Dim arrayTaxAmount() As String
        Dim arrayTaxAmount2() As String
        Dim lastinvnono As String
        Dim intinvnocount As Integer
        Dim intinvlineno As Integer
        Dim lastinvrow As Integer
        Dim lastinvno As String
        Dim lastcuscode As String
        Dim laststatename As String
        Dim laststatecode As String
        Dim intstatecode As Integer
        Dim nextinvnono As String
        Dim lastinvtotal As Double
        Dim lasttotalTax As Double
        Dim lastIAmt As Double
        Dim lastDoctype As String
        Dim lastinvrowtotal As Double
        Dim Covertotalamt As Double
        Dim ReCheckout As String
        Dim Rebill As String
        Dim Retravelenity As String
        Dim cusquery As String
        Dim intlastcusvalue As Integer
        Dim cusoptcount As Integer
        Dim lastcusoptcount As Integer
        Dim strlastssaccount As String
        Dim strqryservice As String
        Dim strqryservice2 As String
        Dim intTaxPercentageAmount As Integer
        Dim intTaxPercentageAmountForB2B As Integer
        Dim strTotalTaxAmount As String
        '//get taxplan
        dttaxplan1 = pmsFillTable("Select * from taxplan", asCon)
        '//default custom
        cusquery = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        ' The invoice-value threshold comes from the GSTUNREGINVOICEVALUE row of parameter2. Every
        ' report query compares each document's gross with it.
        dtparam2 = pmsFillTable(cusquery, asCon)

        ' Only a positive stored value is used. A missing row, or a value that is empty,
        ' non-numeric or zero, falls back to 250000. The queries use a strict greater-than, so
        ' with the default a gross of exactly 250000 is left out and 250000.01 is included.
        If dtparam2.Rows.Count > 0 Then
            If Val(dtparam2.Rows(0).Item("ugross")) > 0 Then
                unreggrosstotal = dtparam2.Rows(0).Item("ugross")
                dtparam2.Dispose()
            Else
                unreggrosstotal = 250000
            End If
        Else
            unreggrosstotal = 250000
        End If
        '//get taxplan structure
        dttaxplanst = pmsFillTable("select * from taxplanstructure", asCon)

        '//get party
        dtparty = pmsFillTable("select * from Party", asCon)
        '//get company
        dtcompany = pmsFillTable("select * from Company", asCon)

        Dim strTotaltaxperQry As String = ""
        ' Every date condition below uses P_Dt1 and P_Dt2, because these assignments replace
        ' whatever range the caller passed.
        FromDate = P_Dt1
        ToDate = P_Dt2

        '//get the parameter
        cusopt = 1
        strlastssaccount = ""
        intlastcusvalue = 0
        ' For PMS, JMS and TRA, cusopt selects the sources: 1 is the first kind, 2 is the second
        ' and 3 is both. It starts at 1, so if neither checkbox is ticked the first kind is used.
        ' For HMS, intlastcusvalue carries the choice instead.
        If useCusParty Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                gCusPara = "|SL|SALE,TRANSFEROUT"
                gcusdefault = "Select All"
                strcusvalue = "1000"
                gcussubtext = "1"
                ' The kinds listed after the prefix become the choices. The code below reads them
                ' back from the first cell of rows 0 and 1 of JK_FrmCusparty.DataGridView1. Row 0
                ' drives the sale query and row 1 the transferout query.
                JK_LoadCusparty(gCusPara, 1, gcusdefault, strcusvalue, gcussubtext, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' When JK_Close is set, the routine returns before the temp table is cleared or
                ' dtMain gets any row, so the caller's table is left untouched.
                If JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                ' Both rows ticked gives 3 and a union of both queries. Only row 0 gives 1, and
                ' only row 1 gives 2.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    cusopt = 3
                ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    cusopt = 1
                ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    cusopt = 2
                End If


                JK_FrmCusparty.Close()


            ElseIf UCase(prjname) = "TRA" Then


                ' For TRA, row 0 selects the bill queries (taxed and untaxed sales) and row 1
                ' selects the chalan queries. They map to cusopt 1, 2 and 3 as for PMS.
                gCusPara = "|SL|BILL,CONSIGNMENT"
                gcusdefault = "Select All"
                strcusvalue = "1000"
                gcussubtext = "1"
                JK_LoadCusparty(gCusPara, 1, gcusdefault, strcusvalue, gcussubtext, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    cusopt = 3
                ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    cusopt = 1
                ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    cusopt = 2
                End If

                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then

                gCusPara = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                gcusdefault = "Select All"
                strcusvalue = "1000"
                gcussubtext = "1"
                JK_LoadCusparty(gCusPara, 1, gcusdefault, strcusvalue, gcussubtext, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                ' For HMS the three checkboxes form a three-bit value: checkout 4, restaurant 2,
                ' food and service 1. For example, checkout plus food gives 5. The selection
                ' further down picks the matching union.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then

                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            intlastcusvalue = 7
                        Else
                            intlastcusvalue = 6
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            intlastcusvalue = 5
                        Else
                            intlastcusvalue = 4
                        End If
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            intlastcusvalue = 3
                        Else
                            intlastcusvalue = 2
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            intlastcusvalue = 1
                        Else
                            ' With nothing ticked, the value is 7, so all three HMS sources are
                            ' included, not none.
                            intlastcusvalue = 7
                        End If
                    End If
                End If

                JK_FrmCusparty.Close()
            End If
        Else
            ' Without the selection form, PMS, JMS and TRA report only their first source kind and
            ' HMS reports all three.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                cusopt = 1

            ElseIf UCase(prjname) = "HMS" Then

                intlastcusvalue = 7

            End If


        End If

        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Dim strqury As String
        Dim dttemp As New DataTable
        Dim dtnew As New DataTable
        Dim intTotalTaxAmount As Integer
        Dim drnew As DataRow

        '//clear the temp table
        strqury = "delete * from temp"
        ' pmsFillTable runs the delete here and its returned table is not read. Temp must be
        ' emptied before refilling, because the report queries LEFT JOIN on temp.dstring, and any
        ' leftover row with the same tax name would duplicate the joined lines.
        dt2 = pmsFillTable(strqury, asCon)

        '//DELETE  unit tax

        ' dt3 keeps these account rows until a project branch below refills it with report rows.
        ' For a project other than PMS, JMS, TRA or HMS, or when that query fails, the loops over
        ' dt3 further down run on the account rows.
        dt3 = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)
        ' Plans on accounts whose structure has GSTTYPE=1 are loaded at half their percent, so an
        ' 18 plan is stored as 9.
        ' Plans on all other accounts keep their full percent. Zero-percent plans and GST type 0
        ' are left out, and the report queries also drop rows whose type is 4.
        strqury = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0 and percent > 0 "

        '//union query for one plan
        strqry2 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) and percent > 0 order by per1,taxname"
        '//copy that union query to a  datatable
        dtnew = pmsFillTable(strqury & " union all " & strqry2, asCon)

        '#######################################################
        '//copy that union query to a temp table
        For intsubgridRow = 0 To dtnew.Rows.Count - 1
            ' Each temp row stores the tax name in dstring, the reporting rate in ddouble and the
            ' GST type in dinteger. Quotes in the name are doubled so the literal stays valid; the
            ' two numbers are written unquoted.
            strqury = "insert into temp(dstring,ddouble,dinteger) values ('" & dtnew.Rows(intsubgridRow).Item(0).ToString.Replace("'", "''") & "'," & dtnew.Rows(intsubgridRow).Item(1) & "," & dtnew.Rows(intsubgridRow).Item(2) & ")"
            dttemp = pmsFillTable(strqury, asCon)
        Next
        dtnew.Dispose()
        dttemp.Dispose()
        '------------------------------------------------------------------
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then


            ' A PMS or JMS sale qualifies when the party has no bstno, its STATECODE differs from
            ' the first Company row's, its gross is above the threshold, its date is in range and
            ' the product category is 0, 1 or null. The query sums quantities, tax and discounts
            ' for each invoice, product, batch, tax plan, rate and MRP.
            strqury = "SELECT  'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, " &
        "party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " &
        " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, " &
        "sum(saledetail.quantity) as quantity,  sum(saledetail.freequantity) as freequantity, sum(saledetail.repqty) as repqty, saledetail.taxper, " &
        "sum(saledetail.tax) as tax,  sale.orderno, sale.orderdate, saledetail.discountper, sum(saledetail.discountrs) as discountrs, " &
        "sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate," &
                "0 as  ReverseChargeBasis, temp.ddouble, temp.dinteger FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) " &
        "LEFT JOIN product ON saledetail.pno1 = product.pno1)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp " &
                    "ON saledetail.taxper = temp.dstring where (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and sale.gross > " & unreggrosstotal &
                    " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
        " and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) and temp.dinteger <> 4 " &
        " group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack , " &
        "product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper, " &
        " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype, temp.ddouble , temp.dinteger"

            ' Stock transfers use the same filters and columns under doctype 'T' with an empty
            ' series. Only transfers whose postinginaccount equals -1 are taken.
            strlastssaccount = "SELECT  'T' as doctype,transferout.invno,'' as SeriesName,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, " &
    "party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, transferout.gross, product.pno1 as ProductCode, " &
    " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, " &
    "sum(transferoutdetail.quantity) as quantity,  sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, " &
    "sum(transferoutdetail.tax) as tax,  transferout.orderno, transferout.orderdate, transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, " &
    "sum(transferoutdetail.DisForNet) as DisForNet, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype as StateType, '' as RetInvno, Null as RetInvDate," &
            "0 as  ReverseChargeBasis, temp.ddouble, temp.dinteger FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) " &
    "LEFT JOIN product ON transferoutdetail.pno1 = product.pno1)  LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp " &
                    "ON transferoutdetail.taxper = temp.dstring where (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and transferout.gross > " & unreggrosstotal &
            "  and transferout.postinginaccount=-1 and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
    "  and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null) and temp.dinteger <> 4 " &
    " group by transferout.invno,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, transferout.gross, product.pno1 , product.pname , product.ProdPack , " &
    "product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper, " &
    " transferout.orderno, transferout.orderdate, transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype, temp.ddouble , temp.dinteger"


            ' Both queries expose the same column list in the same order, which UNION ALL needs.
            ' The ORDER BY is added once, after the union.
            If cusopt = 3 Then
                ReCheckout = strqury & " union all " & strlastssaccount
            ElseIf cusopt = 2 Then
                ReCheckout = strlastssaccount
            ElseIf cusopt = 1 Then
                ReCheckout = strqury
            End If
            ' Ordering by date, series, number and then rate places all lines of one invoice and
            ' rate next to each other. The grouping loops below depend on that, because they only
            ' compare each row with the one before it.
            dt3 = pmsFillTable(ReCheckout & " order by  invdate,SeriesName,csno, temp.ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "TRA" Then
            ' The TAXAMTFORGST setting is read into intTaxPercentageAmount and defaults to 0 when
            ' it is absent or empty.
            intTaxPercentageAmount = 0
            dtparam = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If dtparam.Rows.Count > 0 Then
                If dtparam.Rows(0).Item("FieldValue1").ToString <> "" Then
                    intTaxPercentageAmount = Val(dtparam.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                intTaxPercentageAmount = 0
            End If
            dtparam.Dispose()

            ' The TAXPERCENTFORB2B setting defaults to 5. It is held as an Integer, so a
            ' fractional stored value is rounded to a whole number before it is halved below.
            intTaxPercentageAmountForB2B = 5
            dtparam = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If dtparam.Rows.Count > 0 Then
                If dtparam.Rows(0).Item("FieldValue1").ToString <> "" Then
                    intTaxPercentageAmountForB2B = Val(dtparam.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                intTaxPercentageAmountForB2B = 5
            End If
            ' The TRA bill query takes party.faxno as the registration number and party.address3
            ' as the name. It reads quantity from sale.TotalPks and the tax name from
            ' sale.TAXPLAN. Its gtotal is TaxAmountOn when that is present and positive, and
            ' sale.total otherwise. Only bills with a non-zero taxper are included here.
            dtparam.Dispose()

            '//2= 19/2 sales

            strqury = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , " &
                "sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, " &
              "sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax, " &
              " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false " &
              "and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger " &
              "FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) " &
              "LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " &
              "LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp " &
              "ON sale.TAXPLAN = temp.dstring where (party.faxno IS NULL OR  party.faxno = '') and Party.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and sale.gross > " & unreggrosstotal &
              " and sale.taxper<>0  and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
              " and temp.dinteger <> 4 "
            ' The first plan name, alphabetically, whose percent equals that half rate is stamped
            ' on the untaxed bills and chalans below; with no such plan they carry no name.
            strqry2 = " select distinct taxname from taxplan where percent=" & Val(intTaxPercentageAmountForB2B / 2) & " order by taxname"

            dtParam3 = pmsFillTable(strqry2, asCon)
            Dim halfTaxName As String = ""
            ' With the default 5, the lookup asks for percent=2.5, and the untaxed queries also
            ' report ddouble 2.5 and dinteger 0. Those rows do not join temp, so the type-4 filter
            ' does not apply to them.
            If dtParam3.Rows.Count > 0 Then halfTaxName = dtParam3.Rows(0)("taxname").ToString.Replace("'", "''")
            '-----------------------------------------
            strqryservice = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , " &
            "sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, " &
          "sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & halfTaxName & "'  AS TAXPER, saledetail.tax, " &
          " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false " &
          "and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal,0 as  ReverseChargeBasis, " & Val(intTaxPercentageAmountForB2B / 2) & " as ddouble , 0 as dinteger" &
          " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) " &
          "LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " &
          " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
          " where (party.faxno IS NULL OR  party.faxno = '') and Party.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and sale.gross > " & unreggrosstotal &
          " and sale.taxper=0  and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            '//cnotes
            strlastssaccount = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, " &
                                        "0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax, " &
                                        " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal,0 as  ReverseChargeBasis, temp.ddouble , temp.dinteger" &
                                        " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " &
                                        " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp " &
                                        "ON chalan.TAXPLAN = temp.dstring where (party.faxno IS NULL OR  party.faxno = '') and Party.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and chalan.rtotal > " & unreggrosstotal &
                                    " and chalan.billno='0' and chalan.taxper<>0 and  chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
                                    " and temp.dinteger <> 4 "
            ' Chalans qualify only while billno is '0'. Their rtotal acts as gross for the
            ' threshold and is reported as the gross column. They take doctype 'U' and csno 0.
            ' This second query covers the untaxed chalans and gives them the half-rate name.
            strqryservice2 = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, " &
                                        "0 as repqty, '" & halfTaxName & "'  AS TAXPER, 0 as tax, " &
                                        " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal,0 as  ReverseChargeBasis, " & Val(intTaxPercentageAmountForB2B / 2) & " as ddouble , 0 as dinteger" &
                                        " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " &
                                        " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                                        " where (party.faxno IS NULL OR  party.faxno = '') and Party.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and chalan.rtotal > " & unreggrosstotal &
                                    " and chalan.billno='0' and chalan.taxper=0  and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            ' Bills always come with their untaxed counterpart and chalans with theirs. For
            ' example, cusopt 2 yields only the taxed and untaxed chalan queries.
            If cusopt = 3 Then
                ReCheckout = strqury & " union all " & strqryservice & " union all " & strlastssaccount & " union all " & strqryservice2
            ElseIf cusopt = 2 Then
                ReCheckout = strlastssaccount & " union all " & strqryservice2
            ElseIf cusopt = 1 Then
                ReCheckout = strqury & " union all " & strqryservice
            End If

            ' The unqualified ORDER BY names refer to the output aliases, which all four queries
            ' share, so the sort also applies across the union.
            dt3 = pmsFillTable(ReCheckout & " order by  invdate,seriesname,csno, ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "HMS" Then

            '//checkout query for hms
            strqury = "SELECT  'C' as doctype,Checkout.CheckOutNo as invno , Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, checkin.statecode AS STATECODE,  StateMaster.StateName, " &
              "Checkout.gross,checkoutdetail.Days AS quantity,  0 as freequantity, checkoutdetail.TaxPer,  checkoutdetail.Disper as discountper, " &
              "0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,temp.ddouble , temp.dinteger " &
              "FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno)  " &
              "LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring " &
              "where (checkin.bstno IS NULL OR checkin.bstno='') and checkin.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and Checkout.gross > " & unreggrosstotal &
              " and Checkout.CheckOutDate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "

            '#########################################################################################
            '//restaurent query for hms
            ReCheckout = " SELECT  'R' as doctype,val(IIF(ISNULL(BILLSERIES),RestaurentBill.BILLNO,MID(RestaurentBill.BILLNO,LEN(BILLSERIES)+1,LEN(RestaurentBill.BILLNO)))) as invno , restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE,  StateMaster.StateName, " &
              "RestaurentBill.gross, RestaurentBilldetail.qty as quantity,   0  as freequantity, RestaurentBilldetail.taxper,  RestaurentBilldetail.Disper as discountper, " &
              "0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger " &
                         "FROM ((((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno)  left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring)LEFT JOIN RESTAURENT ON RestaurentBill.RestaurentNo=RESTAURENT.SNO  " &
                         "where (restaurentbill.bstno IS NULL OR restaurentbill.bstno='') and restaurentbill.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and RestaurentBill.gross > " & unreggrosstotal &
                         " AND restaurentbill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            '#########################################################################
            '//food and service

            '//foodbill query for hms
            strlastssaccount = " SELECT  'F' as doctype, val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, " &
              "FoodNServiceBill.gross, Foodbilldetail.qty as quantity,   0  as freequantity, FoodBilldetail.taxper,  Foodbilldetail.Disper as discountper, " &
              "0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, temp.ddouble , temp.dinteger " &
                         "FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno) " &
                         " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring " &
                         "where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and FoodNServiceBill.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and FoodNServiceBill.gross > " & unreggrosstotal &
                         " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            '//food cum service
            strqryservice = " SELECT  'F' as doctype,val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, " &
              "FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,   0  as freequantity, ServiceBilldetail.taxper,  ServiceBilldetail.Disper as discountper, " &
              "0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, temp.ddouble , temp.dinteger " &
                        "FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno) " &
                        " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring " &
                        "where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and FoodNServiceBill.STATECODE <> '" & dtcompany.Rows(0)("STATECODE").ToString.Replace("'", "''") & "' and FoodNServiceBill.gross > " & unreggrosstotal &
                        " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' Food lines and service lines of the same bill are merged with UNION ALL, which keeps
            ' repeated rows. strqryservice is then reused to hold the final statement.
            strlastssaccount = strlastssaccount & " union all " & strqryservice
            ' The restaurant query turns a bill number into a number by removing its BILLSERIES
            ' prefix. For series R and bill R125, MID starts at position 2 and gives '125', then
            ' 125; with no series, val takes the whole bill number. Food bills use val(Billno)
            ' directly. strqryservice is cleared here so that it can hold the chosen final
            ' statement.
            strqryservice = ""
            ' A value outside 1 to 7 leaves strqryservice empty, so the fill below runs an empty
            ' statement.
            If intlastcusvalue = 7 Then
                If ReCheckout <> "" And strlastssaccount <> "" Then
                    strqryservice = strqury & " union all " & ReCheckout & " union all " & strlastssaccount & " order by  invdate,invno, temp.ddouble,taxper"
                Else
                    ' A single source needs no union, so it can sort by qualified column names
                    ' rather than by the output aliases.
                    strqryservice = strqury & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"

                End If

            ElseIf intlastcusvalue = 6 Then
                If ReCheckout <> "" Then
                    strqryservice = strqury & " union all " & ReCheckout & " order by  invdate,invno, temp.ddouble,taxper"
                Else
                    strqryservice = strqury & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"

                End If
            ElseIf intlastcusvalue = 5 Then
                If strlastssaccount <> "" Then
                    strqryservice = strqury & " union all " & strlastssaccount & " order by  invdate,invno, temp.ddouble,taxper"
                Else
                    strqryservice = strqury & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"

                End If


            ElseIf intlastcusvalue = 4 Then
                strqryservice = strqury & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"

            ElseIf intlastcusvalue = 3 Then
                If ReCheckout <> "" And strlastssaccount <> "" Then
                    strqryservice = ReCheckout & " union all " & strlastssaccount & " order by  invdate,invno, temp.ddouble,taxper"

                End If

            ElseIf intlastcusvalue = 2 Then
                If ReCheckout <> "" Then
                    ' The restaurant query alone is also sorted by its qualified bill date and
                    ' bill number.
                    strqryservice = ReCheckout & " order by  restaurentbill.BillDate,restaurentbill.Billno, temp.ddouble,RestaurentBilldetail.taxper"

                End If

            ElseIf intlastcusvalue = 1 Then
                If strlastssaccount <> "" Then
                    strqryservice = strlastssaccount & " order by  invdate,invno, temp.ddouble,taxper"

                End If
            End If

            ' The HMS column set has no SeriesName or gtotal. The grouping and totals below read
            ' only columns these queries provide, apart from gtotal, which is read for TRA alone.
            dt3 = pmsFillTable(strqryservice, asCon)
        End If
        '#####################################################################################
        lastinvnono = ""
        ' These hold the previous row's values between loop passes. They must start empty so that
        ' the first dt3 row always opens a new group.
        lastcuscode = ""
        laststatename = ""
        laststatecode = ""
        nextinvnono = ""
        lastinvno = ""
        lastDoctype = ""
        strinvno = ""
        intinvnocount = 0
        intinvlineno = 0
        intstatecode = 0
        '#########################################
        '//get grand total net etc
        grosstotal = 0
        totaltaxamt = 0
        reversechargetotal = 0
        intlast = 0
        lasttotalTax = 0
        cnotaxtotal = 0
        '############################################################################
        For intlast = 0 To dt3.Rows.Count - 1
            '//first
            nextinvnono = dt3.Rows(intlast).Item("InvNo").ToString & " " & dt3.Rows(intlast).Item("Gross") & " " & dt3.Rows(intlast).Item("ddouble")
            ' The group key joins the invoice number, gross and rate, compared case-insensitively.
            ' For example, invoice 12 with gross 300000 and lines at 9 and 14 gives keys '12
            ' 300000 9' and '12 300000 14', which become two dtMain rows. This first pass only
            ' creates the rows so the second pass can index them.
            If UCase(lastinvnono) <> UCase(nextinvnono) Then
                drnew = dtMain.NewRow
                dtMain.Rows.Add(drnew)
            End If
            lastinvnono = dt3.Rows(intlast).Item("InvNo").ToString & " " & dt3.Rows(intlast).Item("Gross") & " " & dt3.Rows(intlast).Item("ddouble")
        Next
        lastinvnono = ""
        nextinvnono = ""
        ' lastinvrow is raised before its first use, so the first group is written to row 3. The
        ' rows added above only line up with these writes when dtMain arrives with exactly rows 0,
        ' 1 and 2.
        lastinvrow = 2
        For intlast = 0 To dt3.Rows.Count - 1
            nextinvnono = dt3.Rows(intlast).Item("InvNo").ToString & " " & dt3.Rows(intlast).Item("Gross") & " " & dt3.Rows(intlast).Item("ddouble")
            ' At each new group, the cess and taxable-value accumulators restart, so columns 6 and
            ' 7 show per-group sums.
            If UCase(lastinvnono) <> UCase(nextinvnono) Then
                lastinvrow = lastinvrow + 1
                cnotaxtotal = 0
                lasttotalTax = 0
            End If
            lastinvnono = dt3.Rows(intlast).Item("InvNo").ToString & " " & dt3.Rows(intlast).Item("Gross") & " " & dt3.Rows(intlast).Item("ddouble")

            gtotalamt = 0
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                ' Column 0 carries the raw invoice number for PMS, JMS and TRA. For TRA chalans,
                ' this is the chalan number.
                dtMain.Rows(lastinvrow).Item(0) = dt3.Rows(intlast).Item("InvNo")
            ElseIf UCase(prjname) = "HMS" Then
                If UCase(dt3.Rows(intlast).Item("doctype").ToString) = "C" Then
                    ' For HMS, a prefix keeps the three numbering schemes apart in column 0. A
                    ' doctype other than C, R or F leaves column 0 unset.
                    dtMain.Rows(lastinvrow).Item(0) = "CHKOUT-" & dt3.Rows(intlast).Item("InvNo")
                ElseIf UCase(dt3.Rows(intlast).Item("doctype").ToString) = "R" Then
                    dtMain.Rows(lastinvrow).Item(0) = "RES-" & dt3.Rows(intlast).Item("InvNo")
                ElseIf UCase(dt3.Rows(intlast).Item("doctype").ToString) = "F" Then
                    dtMain.Rows(lastinvrow).Item(0) = "F&S-" & dt3.Rows(intlast).Item("InvNo")
                End If
            End If
            ' Later rows of the same group rewrite columns 1 and 2 with the same date and gross,
            ' because gross is part of the key. For example, 300000 becomes '300000.00'.
            dtMain.Rows(lastinvrow).Item(1) = Format(dt3.Rows(intlast).Item("InvDate"), "dd-MMM-yyyy")
            dtMain.Rows(lastinvrow).Item(2) = Format(dt3.Rows(intlast).Item("Gross"), "########0.00")
            lastinvno = dt3.Rows(intlast).Item("InvNo")

            ' laststatecode holds the previous row's invoice number, so this counts changes of
            ' invoice number. An invoice split over two rates is counted once; the same number
            ' reappearing after a different invoice is counted again.
            If lastinvno <> laststatecode Then
                intstatecode = intstatecode + 1
            End If
            lastDoctype = (dt3.Rows(intlast).Item("doctype"))
            Covertotalamt = 0

            ' Gross is added once per invoice, on its first row or when the doctype changes.
            ' Covertotalamt is non-zero only on that first row, so TRA passes the invoice total to
            ' pmsCalTaxAmt once.
            If lastinvno <> laststatecode Or lastDoctype <> lastcuscode Then
                grosstotal = grosstotal + dt3.Rows(intlast).Item("Gross")
                If UCase(prjname) = "TRA" Then
                    Covertotalamt = Val(dt3.Rows(intlast).Item("gtotal").ToString)

                End If
            End If
            lastcuscode = dt3.Rows(intlast).Item("doctype")
            laststatecode = dt3.Rows(intlast).Item("InvNo")
            '4 state name
            If Not IsDBNull(dt3.Rows(intlast).Item("StateCode")) And Not IsDBNull(dt3.Rows(intlast).Item("StateName")) Then
                ' The state column is written only when both the code and the name are present;
                ' otherwise any earlier value in that cell stays.
                dtMain.Rows(lastinvrow).Item(3) = dt3.Rows(intlast).Item("StateCode") & "-" & dt3.Rows(intlast).Item("StateName")
            End If
            '5 Ecoommerce gstin
            dtMain.Rows(lastinvrow).Item(8) = ""
            '6 reverse charge
            dtMain.Rows(lastinvrow).Item(9) = "N"

            ' straccarray must be empty before the call. pmsCalTaxAmt fills it, and the parsing
            ' below runs only when it comes back non-empty.
            straccarray = ""
            Dim dblratediscount As Double = 0
            ' The rupee discount and the net discount are added into one amount that is passed to
            ' pmsCalTaxAmt beside the percentage discount.
            dblratediscount = txcNum(dt3.Rows(intlast).Item("discountrs")) + txcNum(dt3.Rows(intlast).Item("DisForNet"))

            '//get taxamuunt account code wise
            striamt = pmsCalTaxAmt(asCon, dt3.Rows(intlast).Item("taxper"), dt3.Rows(intlast).Item("quantity"), dt3.Rows(intlast).Item("rate"), dt3.Rows(intlast).Item("mrp"), dt3.Rows(intlast).Item("freequantity"), dt3.Rows(intlast).Item("discountper"), 0, 0, 0, dblratediscount, straccarray, dttaxplan1, dttaxplanst, prjname, Covertotalamt, Nothing)
            Dim totaltaxamtnonloc As Double = 0
            Dim pertotal As Double = 0
            gtotalamt = 0
            If straccarray <> "" Then
                ' Entries are separated by '|PMS|' and fields by ';'. The code reads field 0 as
                ' the taxable value, field 1 as the percent, field 2 as the cess amount, field 3
                ' as a party code, field 5 as the entry type and field 6 for column 4.
                arrayTaxAmount = Split(straccarray, "|PMS|")
                For intsubgrid = 0 To arrayTaxAmount.Length - 1
                    arrayTaxAmount2 = Split(arrayTaxAmount(intsubgrid), ";")

                    'get party
                    Dim strtaxpartycode As String = ""
                    ' Field 3 is read as a number and then as a Long, so a non-numeric field looks
                    ' up party 0.
                    strtaxpartycode = asFilterParty(dtparty, CLng(Val(arrayTaxAmount2(3))))

                    totaltaxamtnonloc = totaltaxamtnonloc + Val(arrayTaxAmount2(1))
                    ' Only the first entry's field 0 is kept as this line's taxable value. The
                    ' fields of later entries do not change it.
                    If pertotal = 0 Then
                        pertotal = Val(arrayTaxAmount2(0))
                    End If
                    If Val(arrayTaxAmount2(6)) > 0 Then
                        ' When several entries have a positive field 6, the last one wins. For
                        ' example, a field 6 of 40 writes '60.00'.
                        dtMain.Rows(lastinvrow).Item(4) = Format(100 - Val(arrayTaxAmount2(6)), "#######0.00")
                    End If
                    ' Field 5 decides where an entry's percent (field 1) goes. Values 0 and 2 add it
                    ' into the rate of this source line, so 9 and 9 give 18, and value 1 writes it
                    ' alone. gtotalamt restarts at zero for every source row.
                    If (Val(arrayTaxAmount2(5)) = 0 Or Val(arrayTaxAmount2(5)) = 2) And arrayTaxAmount2(5) <> "" Then
                        gtotalamt = gtotalamt + Val(arrayTaxAmount2(1))
                        dtMain.Rows(lastinvrow).Item(5) = Format(gtotalamt, "#######0.00")
                    ElseIf Val(arrayTaxAmount2(5)) = 1 Then

                        ' Type 1 writes its percent alone and replaces any sum built so far for
                        ' this row.
                        dtMain.Rows(lastinvrow).Item(5) = Format(Val(arrayTaxAmount2(1)), "#######0.00")

                    End If
                    ' Values 3 and 4 in field 5 add field 2 to the group's cess column and to the
                    ' grand cess total. An empty field 5 is skipped, because Val("") would read as
                    ' 0.
                    If arrayTaxAmount2(5) <> "" Then
                        If Val(arrayTaxAmount2(5)) = 4 Or Val(arrayTaxAmount2(5)) = 3 Then

                            ' cnotaxtotal is reset at each new group, so column 7 holds the cess
                            ' of the current invoice and rate only. totaltaxamt keeps running
                            ' across all groups.
                            cnotaxtotal = cnotaxtotal + Val(arrayTaxAmount2(2))


                            dtMain.Rows(lastinvrow).Item(7) = Format(cnotaxtotal, "#######0.00")

                            totaltaxamt = totaltaxamt + Val(arrayTaxAmount2(2))


                        End If
                    End If

                Next
            End If

            ' Column 6 adds each source row's taxable value across the group. For example, two
            ' lines of 1000 show 2000.00.
            lasttotalTax = lasttotalTax + pertotal
            dtMain.Rows(lastinvrow).Item(6) = Format(lasttotalTax, "#######0.00")
            ' The same taxable values, summed over every source row, become the summary value in
            ' row 1, column 6.
            reversechargetotal = reversechargetotal + Val(pertotal)
        Next

        ' Row 1 is the summary row: invoice count, gross total, taxable total and cess total.
        dtMain.Rows(1).Item(0) = intstatecode
        ' Each invoice's gross enters this total once, even when the invoice spans several rate
        ' rows.
        dtMain.Rows(1).Item(2) = Format(grosstotal, "#######0.00")
        dtMain.Rows(1).Item(6) = Format(reversechargetotal, "#######0.00")

        ' The cess total adds field 2 from every type-3 and type-4 entry over all source rows.
        dtMain.Rows(1).Item(7) = Format(totaltaxamt, "#######0.00")
    End Sub

End Module
