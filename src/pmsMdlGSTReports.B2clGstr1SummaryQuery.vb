' Builds a GST summary of sales to unregistered buyers in other states whose document gross is
' above a configured value, and writes it into a table the caller supplies. The one routine first
' stages every tax name with its effective percent and GST type in the temp table. It then builds
' project-specific SQL for PMS/JMS, TRA or HMS; each query joins document lines to temp and sorts
' them so that lines of one invoice and rate sit together. Two passes over the sorted rows follow:
' the first adds one output row per invoice, gross and rate group, and the second fills those
' rows. The tax split for each line comes from the text that pmsCalTaxAmt returns through RowToEx,
' and the grand totals go in row 1.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Drawing.Printing
Imports System.Data.Sql
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain from index 3 onward, one row per run of consecutive result rows sharing InvNo,
    ''' Gross and ddouble, and writes grand totals into row 1. dtMain must already hold exactly
    ''' three rows and at least ten columns, because added rows are addressed by index starting at
    ''' 3. prjname picks the query family. Any value other than PMS, JMS, TRA or HMS leaves Rs
    ''' empty, so no rows are added and row 1 gets zero totals.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR2(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False,
                                          Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)

        ' Each failing statement is skipped and execution goes on at the next line, so a failed
        ' query or a missing column leaves earlier values in place and the report still completes.
        On Error Resume Next
        Dim rsFilter As New DataTable
        Dim Rs1 As New DataTable
        Dim RsGtype As New DataTable
        Dim rsFilter1 As New DataTable
        Dim TotGross, purttltaxbl, tottaxbl, TotalSplitRate, totalleast, GetNow, ugross As Double
        Dim GT, ScnNo, ntotal, count2, rowno, Sno As Integer
        Dim prepareSQL, tmp, salestr, tostr, sqlstr2 As String
        Dim nowinvno, nowseriesname, nowinvsale, invsale, doctype, nowdoctype, refe, nowrefe As String

        Dim rsplan, rsstr, rsparty, rscompany As New DataTable
        ' Tax plans and structures are loaded once here and handed to pmsCalTaxAmt for every
        ' result row, instead of being queried again per line.
        rsplan = pmsFillTable("Select * from taxplan", asCon)
        ' Only documents with gross strictly above this value are reported. A missing parameter
        ' row, or a value of zero or less, falls back to 250000.
        prepareSQL = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        rsFilter = pmsFillTable(prepareSQL, asCon)
        If rsFilter.Rows.Count > 0 Then
            If Val(rsFilter.Rows(0).Item("ugross")) > 0 Then
                ugross = rsFilter.Rows(0).Item("ugross")
                rsFilter.Dispose()
            Else
                ugross = 250000.0#
            End If
        Else
            ugross = 250000.0#
        End If
        rsstr = pmsFillTable("select * from taxplanstructure", asCon)
        rsparty = pmsFillTable("select * from Party", asCon)
        ' The first Company row supplies the home state code. Every query keeps only parties or
        ' bills whose state code differs from it.
        rscompany = pmsFillTable("select * from Company", asCon)

        Dim sqlstr As String = ""
        ' The date arguments are overwritten with P_Dt1 and P_Dt2, so every range filter below
        ' uses those values, whatever the caller passed.
        FromDate = P_Dt1
        ToDate = P_Dt2
        ' For PMS, JMS and TRA, useparty chooses the sources: 1 is the first list entry, 2 the
        ' second and 3 both. It stays 1 when neither entry is ticked.
        Dim useparty As Integer = 1
        Dim Add3 As String = ""
        ' Used only for HMS, as a three-bit mask: 4 is checkout, 2 is restaurant and 1 is food and
        ' service. For example, ticking checkout and food gives 5.
        Dim SaleNullGts As Integer = 0
        If useCusParty = True Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then ''''GSTR2
                Dim lc, colheaders, colwidth, cf As String
                lc = "|SL|SALE,TRANSFEROUT"
                colheaders = "Select All"
                colwidth = "1000"
                cf = "1"
                ' The grid rows follow the list order, so row 0 is SALE and row 1 is TRANSFEROUT.
                ' If the form is closed with JK_Close set, the routine exits before temp is
                ' changed.
                JK_LoadCusparty(lc, 1, colheaders, colwidth, cf, 1, asCon)
                If JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    useparty = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        useparty = 1
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            useparty = 2
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "TRA" Then
                Dim lc, colheaders, colwidth, cf As String
                lc = "|SL|BILL,CONSIGNMENT"
                colheaders = "Select All"
                colwidth = "1000"
                cf = "1"
                ' Same selection as above, with row 0 meaning BILL (sales) and row 1 meaning
                ' CONSIGNMENT (chalans).
                JK_LoadCusparty(lc, 1, colheaders, colwidth, cf, 1, asCon)
                If JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    useparty = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        useparty = 1
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            useparty = 2
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then
                Dim lc, colheaders, colwidth, cf As String
                lc = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                colheaders = "Select All"
                colwidth = "1000"
                cf = "1"
                ' The three grid rows map to the mask bits in the order CHECKOUT, RESTAURENT,
                ' FOOD&SERVICE.
                JK_LoadCusparty(lc, 1, colheaders, colwidth, cf, 1, asCon)
                If JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            SaleNullGts = 7
                        Else
                            SaleNullGts = 6
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            SaleNullGts = 5
                        Else
                            SaleNullGts = 4
                        End If
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            SaleNullGts = 3
                        Else
                            SaleNullGts = 2
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            SaleNullGts = 1
                        Else
                            ' With nothing ticked, all three sources are used instead of producing
                            ' an empty report.
                            SaleNullGts = 7
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            End If
        Else
            ' Without the dialog, PMS, JMS and TRA report only the first source and HMS reports
            ' all three.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                useparty = 1
            ElseIf UCase(prjname) = "HMS" Then
                SaleNullGts = 7
            End If

        End If

        Dim Rs, rsGstR2, rstmp As New DataTable
        ' temp is emptied first so that tax names left from an earlier run cannot join to the
        ' document lines below.
        prepareSQL = "delete * from temp"
        rsGstR2 = pmsFillTable(prepareSQL, asCon)

        Dim straa() As String
        Dim dtrow As DataRow
        ' Plans under accounts whose structure has GSTTYPE 1 are stored at half their percent; for
        ' example, a plan of 18 under such an account is stored as 9. All other plans are stored
        ' at full percent, and GSTTYPE 0 is left out.
        prepareSQL = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo " _
            & "where account not in (select s.AccountNo from taxplanstructure as s where s.GSTTYPE=1) and gsttype<>0 and percent > 0 "
        tmp = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo " _
            & "where account in (select s.AccountNo from taxplanstructure as s where s.GSTTYPE=1) and percent > 0 order by per1,taxname"
        rsGstR2 = pmsFillTable(prepareSQL & " union all " & tmp, asCon)

        ' Each staged row puts the tax name in dstring, the effective percent in ddouble and the
        ' GST type in dinteger. The queries join line tax names to dstring, sort by ddouble and
        ' drop GST type 4. The percent is written with the invariant culture so a decimal comma
        ' never reaches the SQL; for example, 2.5 stays 2.5.
        For ty As Integer = 0 To rsGstR2.Rows.Count - 1
            prepareSQL = "insert into temp(dstring,ddouble,dinteger) " _
                & "values ('" & rsGstR2.Rows(ty)(0).ToString.Replace("'", "''") & "'," & Convert.ToString(rsGstR2.Rows(ty)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & rsGstR2.Rows(ty)(2) & ")"
            rstmp = pmsFillTable(prepareSQL, asCon)
        Next
        rsGstR2.Dispose()
        rstmp.Dispose()

        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then ''''GSTR2

            ' One row per invoice, product, batch, tax name, discount percent, rate and MRP, with
            ' quantities, tax and discounts summed. The WHERE clause needs a blank party GST
            ' number, a party state different from the company's, gross above the threshold, the
            ' date range and product category 0, 1 or null. Because NULL <> 4 is not true, lines
            ' whose tax name has no match in temp drop out as well.
            salestr = "SELECT  'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
               & " StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " _
               & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, sum(saledetail.quantity) as quantity, " _
               & " sum(saledetail.freequantity) as freequantity, sum(saledetail.repqty) as repqty, saledetail.taxper, sum(saledetail.tax) as tax, " _
               & " sale.orderno, sale.orderdate, saledetail.discountper, sum(saledetail.discountrs) as discountrs, sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble, temp.dinteger" _
               & " FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " _
               & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON saledetail.taxper = temp.dstring" _
               & " where (party.bstno IS NULL OR " _
               & " party.bstno = '') and Party.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and sale.gross > " & ugross & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
               & " and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) and temp.dinteger <> 4 " _
               & " group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper, " _
               & " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype, temp.ddouble , temp.dinteger"
            ' Transfers follow the same rules as sales but also need postinginaccount = -1.
            ' SeriesName is blank, so these rows sort by date and then csno.
            tostr = "SELECT  'T' as doctype,transferout.invno,'' as SeriesName,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
               & " StateMaster.StateName, transferout.gross, product.pno1 as ProductCode, " _
               & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, sum(transferoutdetail.quantity) as quantity, " _
               & " sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, sum(transferoutdetail.tax) as tax, " _
               & " transferout.orderno, transferout.orderdate, transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, sum(transferoutdetail.DisForNet) as DisForNet, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis," _
               & " temp.ddouble, temp.dinteger FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) " _
               & " LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring" _
               & " where (party.bstno IS NULL OR " _
               & " party.bstno = '') and Party.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and transferout.gross > " & ugross & "  and transferout.postinginaccount=-1 and transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
               & "  and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null) and temp.dinteger <> 4 " _
               & " group by transferout.invno,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, transferout.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper, " _
               & " transferout.orderno, transferout.orderdate, transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype, temp.ddouble , temp.dinteger"
            ' The final ORDER BY sorts the union by date, series, csno, rate and tax name. That
            ' order keeps all lines of one invoice and rate next to each other, which the grouping
            ' loops below depend on.
            If useparty = 3 Then
                sqlstr = salestr & " union all " & tostr
            Else
                If useparty = 2 Then
                    sqlstr = tostr
                Else
                    If useparty = 1 Then
                        sqlstr = salestr
                    End If
                End If
            End If
            Rs = pmsFillTable(sqlstr & " order by  " & "invdate,SeriesName,csno, temp.ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "TRA" Then
            Dim taxexp As Integer = 0
            Rs1 = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If Rs1.Rows.Count > 0 Then
                If Not Rs1.Rows(0).Item("FieldValue1").ToString = "" Then
                    taxexp = Val(Rs1.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                taxexp = 0
            End If
            Rs1.Dispose()
            ' GT is the percent read from TAXPERCENTFORB2B, with a default of 5; Val turns a
            ' non-numeric setting into 0. Half of GT is used for sales and chalans that carry no
            ' tax percent.
            GT = 5
            Rs1 = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If Rs1.Rows.Count > 0 Then
                If Not Rs1.Rows(0).Item("FieldValue1").ToString = "" Then
                    GT = Val(Rs1.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                GT = 5
            End If
            Rs1.Dispose()
            ' TRA sales take the tax name from sale.TAXPLAN and the pack count as quantity, and
            ' use party.address3 and party.faxno as name and GST number. gtotal is TaxAmountOn
            ' when it is positive, otherwise sale.total. DISTINCT folds the identical rows that
            ' the chalan joins can repeat.
            salestr = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " _
               & " StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax, " _
               & " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal,0 as  ReverseChargeBasis," _
               & " temp.ddouble , temp.dinteger FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno) " _
               & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON sale.TAXPLAN = temp.dstring where (party.faxno IS NULL OR " _
               & " party.faxno = '') and Party.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and sale.gross > " & ugross & " and sale.taxper<>0 " _
               & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
               & " and temp.dinteger <> 4 "
            ' halfTaxName is the alphabetically first tax name whose percent equals GT/2; with GT
            ' = 5 that is the first plan at 2.5. When none matches, the name stays blank.
            prepareSQL = " select distinct taxname from taxplan where percent=" & Convert.ToString(GT / 2, System.Globalization.CultureInfo.InvariantCulture) & " order by taxname"
            RsGtype = pmsFillTable(prepareSQL, asCon)
            Dim halfTaxName As String = ""
            If RsGtype.Rows.Count > 0 Then halfTaxName = RsGtype.Rows(0).Item("taxname").ToString.Replace("'", "''")
            ' Zero-tax sales get halfTaxName and ddouble = GT/2 as literals, with dinteger 0. They
            ' do not join temp, so the GST type 4 filter does not apply to them.
            tmp = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " _
            & " StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & halfTaxName & "' " _
            & " AS TAXPER, saledetail.tax, " _
            & " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal,0 as  ReverseChargeBasis, " _
            & Convert.ToString(GT / 2, System.Globalization.CultureInfo.InvariantCulture) & " as ddouble , 0 as dinteger" _
           & " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno) " _
           & " " _
           & " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " _
           & " where (party.faxno IS NULL OR " _
           & " party.faxno = '') and Party.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and sale.gross > " & ugross & " and sale.taxper=0 " _
           & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
           & "  "
            ' Consignments are chalans with billno '0'. Their rtotal is compared with the
            ' threshold, and they are reported with doctype U, a blank series and csno 0.
            tostr = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " _
              & " StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax, " _
              & " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal,0 as  ReverseChargeBasis," _
              & " temp.ddouble , temp.dinteger FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno) " _
              & "  LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring where (party.faxno IS NULL OR " _
              & " party.faxno = '') and Party.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and chalan.rtotal > " & ugross & " and chalan.billno='0' and chalan.taxper<>0 and " _
              & " chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "

            ' Same pattern as the zero-tax sale query, applied to chalans with taxper 0.
            sqlstr2 = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE, " _
            & " StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, '" & halfTaxName & "' " _
            & " AS TAXPER, 0 as tax, " _
            & " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal,0 as  ReverseChargeBasis, " _
            & Convert.ToString(GT / 2, System.Globalization.CultureInfo.InvariantCulture) & " as ddouble , 0 as dinteger" _
          & " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno) " _
          & " " _
          & " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " _
          & " where (party.faxno IS NULL OR " _
          & " party.faxno = '') and Party.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and chalan.rtotal > " & ugross & " and chalan.billno='0' and chalan.taxper=0 " _
          & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
          & "  "
            ' Each choice combines the taxed and the zero-tax query of the chosen source.
            If useparty = 3 Then
                sqlstr = salestr & " union all " & tmp & " union all " & tostr & " union all " & sqlstr2
            Else
                If useparty = 2 Then
                    sqlstr = tostr & " union all " & sqlstr2
                Else
                    If useparty = 1 Then
                        sqlstr = salestr & " union all " & tmp
                    End If
                End If
            End If
            Rs = pmsFillTable(sqlstr & " order by  " & "invdate,seriesname,csno, ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "HMS" Then ''''GSTR2

            ' Checkout rows take GST number and state from the check-in record, use days as
            ' quantity and the room rate as both rate and MRP. Room category takes the place of
            ' product category in the filter.
            tostr = "SELECT  'C' as doctype,Checkout.CheckOutNo as invno , Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, checkin.statecode AS STATECODE, " _
               & " StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity, " _
               & " 0 as freequantity, checkoutdetail.TaxPer, " _
               & " checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp," _
               & "temp.ddouble , temp.dinteger" _
               & " FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno) " _
               & " LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring" _
               & " where (checkin.bstno IS NULL OR checkin.bstno='') and checkin.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and Checkout.gross > " & ugross & " and Checkout.CheckOutDate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " _
               & " and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' Restaurant bill numbers may start with the series; MID drops LEN(BILLSERIES)
            ' characters and val converts the rest. For example, series RB and bill RB15 give 15.
            ' GST number and state come from the bill itself.
            salestr = " SELECT  'R' as doctype,val(IIF(ISNULL(BILLSERIES),RestaurentBill.BILLNO,MID(RestaurentBill.BILLNO,LEN(BILLSERIES)+1,LEN(RestaurentBill.BILLNO)))) as invno , restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE, " _
               & " StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity,   0  as freequantity, RestaurentBilldetail.taxper, " _
               & " RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger" _
               & " FROM ((((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno) " _
               & " left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring)" _
               & "LEFT JOIN RESTAURENT ON RestaurentBill.RestaurentNo=RESTAURENT.SNO  where (restaurentbill.bstno IS NULL OR restaurentbill.bstno='') and restaurentbill.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and RestaurentBill.gross > " & ugross & " AND restaurentbill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            sqlstr = " SELECT  'F' as doctype, val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE, " _
               & " StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,   0  as freequantity, FoodBilldetail.taxper, " _
               & " Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
               & " FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno) " _
               & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and FoodNServiceBill.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and FoodNServiceBill.gross > " & ugross & " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' Service lines of food-and-service bills share doctype F with food lines and are
            ' appended to them, so both come out with the F&S- prefix.
            tmp = " SELECT  'F' as doctype,val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE, " _
              & " StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,   0  as freequantity, ServiceBilldetail.taxper, " _
              & " ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, temp.ddouble , temp.dinteger" _
              & " FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno) " _
              & " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and FoodNServiceBill.STATECODE <> '" & rscompany.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and FoodNServiceBill.gross > " & ugross & " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "

            sqlstr = sqlstr & " union all " & tmp
            prepareSQL = ""
            ' Each mask value combines the matching sources. When several queries are combined,
            ' the sort uses output aliases; when checkout or restaurant stands alone, it uses
            ' table-qualified names.
            If SaleNullGts = 7 Then
                If salestr <> "" And sqlstr <> "" Then
                    prepareSQL = tostr & " union all " & salestr & " union all " & sqlstr & " order by  " & "invdate,invno, temp.ddouble,taxper"
                Else
                    prepareSQL = tostr & " order by  " & "Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If
            ElseIf SaleNullGts = 6 Then
                If salestr <> "" Then
                    prepareSQL = tostr & " union all " & salestr & " order by  " & "invdate,invno, temp.ddouble,taxper"
                Else
                    prepareSQL = tostr & " order by  " & "Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If
            ElseIf SaleNullGts = 5 Then
                If sqlstr <> "" Then
                    prepareSQL = tostr & " union all " & sqlstr & " order by  " & "invdate,invno, temp.ddouble,taxper"
                Else
                    prepareSQL = tostr & " order by  " & "Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If
            ElseIf SaleNullGts = 4 Then
                prepareSQL = tostr & " order by  " & "Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
            ElseIf SaleNullGts = 3 Then
                If salestr <> "" And sqlstr <> "" Then
                    prepareSQL = salestr & " union all " & sqlstr & " order by  " & "invdate,invno, temp.ddouble,taxper"
                End If
            ElseIf SaleNullGts = 2 Then
                If salestr <> "" Then
                    prepareSQL = salestr & " order by  " & "restaurentbill.BillDate,restaurentbill.Billno, temp.ddouble,RestaurentBilldetail.taxper"
                End If
            ElseIf SaleNullGts = 1 Then
                If sqlstr <> "" Then
                    prepareSQL = sqlstr & " order by  " & "invdate,invno, temp.ddouble,taxper"
                End If
            End If

            Rs = pmsFillTable(prepareSQL, asCon)
        End If

        ' A new output row starts whenever InvNo, Gross or ddouble differs from the previous row,
        ' compared case-insensitively. For example, an invoice with lines at 9 and 14 gives two
        ' rows, while two lines at 9 share one.
        nowinvno = ""
        nowseriesname = ""
        nowinvsale = ""
        invsale = ""
        doctype = ""
        nowdoctype = ""
        refe = ""
        nowrefe = ""
        ScnNo = 0
        Sno = 0
        ntotal = 0
        TotGross = 0.0#
        purttltaxbl = 0.0#
        tottaxbl = 0.0#
        count2 = 0
        TotalSplitRate = 0.0#
        totalleast = 0.0#
        ' The first pass only appends one blank row per group, so the second pass can address the
        ' rows by index.
        For count2 = 0 To Rs.Rows.Count - 1
            refe = Rs.Rows(count2)("InvNo").ToString & " " & Rs.Rows(count2)("Gross") & " " & Rs.Rows(count2)("ddouble")
            If UCase(refe) <> UCase(nowrefe) Then
                dtrow = dtMain.NewRow
                dtMain.Rows.Add(dtrow)
            End If
            nowrefe = Rs.Rows(count2)("InvNo").ToString & " " & Rs.Rows(count2)("Gross") & " " & Rs.Rows(count2)("ddouble")
        Next count2
        refe = ""
        nowrefe = ""
        ' rowno starts at 2 and goes up on the first group, so group rows begin at index 3. Rows 0
        ' to 2 must already exist, and row 1 holds the totals.
        rowno = 2
        For count2 = 0 To Rs.Rows.Count - 1
            refe = Rs.Rows(count2)("InvNo").ToString & " " & Rs.Rows(count2)("Gross") & " " & Rs.Rows(count2)("ddouble")
            If UCase(refe) <> UCase(nowrefe) Then
                rowno = rowno + 1
                ' Columns 6 and 7 accumulate only within one group, so their running values
                ' restart here.
                totalleast = 0.0#
                TotalSplitRate = 0.0#
            End If

            nowrefe = Rs.Rows(count2)("InvNo").ToString & " " & Rs.Rows(count2)("Gross") & " " & Rs.Rows(count2)("ddouble")
            GetNow = 0
            ' HMS prefixes the number with the document kind, because checkout, restaurant and
            ' food bills can share numbers.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then ''''GSTR2
                dtMain.Rows(rowno)(0) = Rs.Rows(count2)("InvNo")
            ElseIf UCase(prjname) = "HMS" Then ''''GSTR2
                If UCase(Rs.Rows(count2)("doctype").ToString) = "C" Then
                    dtMain.Rows(rowno)(0) = "CHKOUT-" & Rs.Rows(count2)("InvNo")
                Else
                    If UCase(Rs.Rows(count2)("doctype").ToString) = "R" Then
                        dtMain.Rows(rowno)(0) = "RES-" & Rs.Rows(count2)("InvNo")
                    Else
                        If UCase(Rs.Rows(count2)("doctype").ToString) = "F" Then
                            dtMain.Rows(rowno)(0) = "F&S-" & Rs.Rows(count2)("InvNo")
                        End If
                    End If
                End If
            End If

            dtMain.Rows(rowno)(1) = Format(Rs.Rows(count2)("InvDate"), "dd-MMM-yyyy")
            dtMain.Rows(rowno)(2) = Format(Rs.Rows(count2)("Gross"), "########0.00")
            ' ntotal counts changes of InvNo between consecutive rows. A number that appears again
            ' after a different invoice is counted again.
            nowinvsale = Rs.Rows(count2)("InvNo")
            If nowinvsale <> invsale Then
                ntotal = ntotal + 1
            End If
            doctype = Rs.Rows(count2)("doctype")
            Dim totunregttl As Double = 0
            ' Gross is added when the invoice number or the document type changes; for example,
            ' sale 5 followed by transfer 5 adds both. Only on those TRA rows is gtotal passed to
            ' pmsCalTaxAmt; every other row passes 0.
            If nowinvsale <> invsale Or doctype <> nowdoctype Then
                TotGross = TotGross + Rs.Rows(count2)("Gross")
                If UCase(prjname) = "TRA" Then
                    totunregttl = Val(Rs.Rows(count2)("gtotal").ToString)
                End If
            End If
            nowdoctype = Rs.Rows(count2)("doctype")
            invsale = Rs.Rows(count2)("InvNo")
            If Not IsDBNull(Rs.Rows(count2)("StateCode")) And Not IsDBNull(Rs.Rows(count2)("StateName")) Then
                dtMain.Rows(rowno)(3) = Rs.Rows(count2)("StateCode") & "-" & Rs.Rows(count2)("StateName")
            End If

            dtMain.Rows(rowno)(8) = ""
            dtMain.Rows(rowno)(9) = "N"
            Dim RowToEx As String = ""
            Dim ToBeTaxed As Double = 0.0#
            ' The two rupee discounts are summed into ToBeTaxed and passed with percent, quantity,
            ' rate, MRP, free quantity and percent discount.
            ToBeTaxed = txcNum(Rs.Rows(count2)("discountrs")) + txcNum(Rs.Rows(count2)("DisForNet"))
            ' pmsCalTaxAmt reports its split through RowToEx: entries separated by |PMS|, each a
            ' semicolon list whose fields 0, 1, 2, 5 and 6 drive the columns below.
            Dim TaxAmt As Double = pmsCalTaxAmt(asCon, Rs.Rows(count2)("taxper"), Rs.Rows(count2)("quantity"), Rs.Rows(count2)("rate"), Rs.Rows(count2)("mrp"), Rs.Rows(count2)("freequantity"), Rs.Rows(count2)("discountper"), 0.0, 0, 0.0, ToBeTaxed, RowToEx, rsplan, rsstr, prjname, totunregttl)

            Dim totalamount As Double = 0
            Dim slab As Double = 0
            GetNow = 0.0#
            If RowToEx <> "" Then
                Dim strarr() As String = Split(RowToEx, "|PMS|")
                For xcount As Integer = 0 To strarr.Length - 1
                    straa = Split(strarr(xcount), ";")
                    Dim party As String = ""
                    party = asFilterParty(rsparty, Val(straa(3)))
                    totalamount = totalamount + Val(straa(1))
                    ' slab takes field 0 of the first entry whose value is nonzero; later entries
                    ' do not change it.
                    If slab = 0.0 Then
                        slab = Val(straa(0))
                    End If
                    ' A positive field 6 is written as its complement to 100; for example, 35
                    ' becomes 65.00.
                    If Val(straa(6)) > 0.0 Then
                        dtMain.Rows(rowno)(4) = Format(100 - Val(straa(6)), "#######0.00")
                    End If

                    ' Type 0 or 2 adds field 1 into column 5, and type 1 writes its own field 1
                    ' there. GetNow restarts for each source row, so column 5 ends up holding the
                    ' last row of the group. The empty-string check stops Val("") from reading a
                    ' missing type as 0.
                    If (Val(straa(5)) = 0.0 Or Val(straa(5)) = 2) And straa(5) <> "" Then
                        GetNow = GetNow + Val(straa(1))
                        dtMain.Rows(rowno)(5) = Format(GetNow, "#######0.00")
                    ElseIf Val(straa(5)) = 1 Then
                        dtMain.Rows(rowno)(5) = Format(Val(straa(1)), "#######0.00")
                    End If

                    If straa(5) <> "" Then
                        ' Types 3 and 4 add field 2 both to the group total in column 7 and to the
                        ' grand total written to row 1.
                        If Val(straa(5)) = 4 Or Val(straa(5)) = 3 Then
                            totalleast = totalleast + Val(straa(2))
                            dtMain.Rows(rowno)(7) = Format(totalleast, "#######0.00")
                            purttltaxbl = purttltaxbl + Val(straa(2))
                        End If
                    End If
                Next
            End If
            ' Column 6 sums slab over the source rows of the group; for example, two lines each
            ' with slab 9 give 18.00. tottaxbl keeps the same sum across all groups.
            TotalSplitRate = TotalSplitRate + slab
            dtMain.Rows(rowno)(6) = Format(TotalSplitRate, "#######0.00")
            tottaxbl = tottaxbl + Val(slab)

        Next count2

        ' Row 1 gets the report totals: invoice count, gross, summed slabs and summed type 3 and 4
        ' amounts.
        dtMain.Rows(1)(0) = ntotal ''invnos
        dtMain.Rows(1)(2) = Format(TotGross, "#######0.00")
        dtMain.Rows(1)(6) = Format(tottaxbl, "#######0.00")
        dtMain.Rows(1)(7) = Format(purttltaxbl, "#######0.00")

    End Sub

End Module
