' Builds the rows of a transport report for a date period from four kinds of stock movement: sales
' and transfers out as Outward documents, and purchases and transfers in as Inward ones. The
' single routine first loads tax plans, parties, the company row and two gross thresholds, and
' refills the temp table with tax names and rates. It then assembles one Access SQL union chosen
' by two type codes. It walks the result twice with the same grouping key: first to add one empty
' row per key change, then to fill those rows in order. On that second pass it calls the shared
' tax helper for each query row and spreads its result over the tax columns.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports Newtonsoft.Json
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dtMain by column index, so its columns must already exist in the order used below, up
    ''' to index 44. It should arrive with no rows, because the fill pass writes from row 0 upward.
    ''' qtype picks outward sources (1 sales, 2 transfers out, 3 both) and qtypes picks inward ones
    ''' (1 purchases, 2 transfers in, 3 both). When flagg is True, dtmain2 loses its rows and
    ''' columns at the start and is replaced by a copy of dtMain at the end.
    ''' </summary>
    Private Sub MR_EWAYBILLGSTR1SYSTEM(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flagg As Boolean = False, Optional ByVal qtype As Integer = 0, Optional ByVal qtypes As Integer = 0)
        ' Under On Error Resume Next, a statement that raises is skipped and the next one runs.
        ' Examples are reading Rows(0) of an empty table or converting a null with CDbl. A failure
        ' therefore leaves the affected cells as they were instead of stopping the report.
        On Error Resume Next
        Dim dtt11 As New DataTable, dtunit As New DataTable, dtmrp As New DataTable, dtfree As New DataTable, drno As DataRow
        Dim amt As Double, vs As Double, vx44 As Double, taxamt As Double, tax2Amt As Double, tax0Amt As Double, tax1Amt As Double, vdisc As Double
        Dim intra As Integer, inter As Integer, flg As Integer, sno As Integer, i As Integer, taxval As Double, cessval As Double, intragross As Integer, intergross As Integer, rowno As Integer, sCols As Integer, scount As Integer
        Dim sqlstr As String, SA_STR As String, sqlstr11 As String, Query_s As String, Str101 As String, Str1001 As String, Str11 As String, Str1 As String, Str2 As String, Str3 As String, Str_Name As String
        Dim tcno As String, tcno1 As String, dno As String, ccod As String, dattim As String, wstate As String, crtStr11 As String, preStr11 As String
        Dim dtplan As New DataTable, dtplanstr As New DataTable, dtParty As New DataTable, dtcomp As New DataTable
        If flagg = True Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If
        vs = 0
        vx44 = 0
        ' Tax plans, tax plan structures and parties are loaded once here and reused for every
        ' query row by the tax helper and the party lookup. The first Company row supplies the
        ' state code for the queries and the company side of each report row.
        dtplan = pmsFillTable("Select * from taxplan", asCon)
        dtplanstr = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtcomp = pmsFillTable("select * from Company", asCon)

        Dim Query_r As String = ""
        ' The FromDate and ToDate arguments are overwritten here, so only JK_ModCommonForAll.P_Dt1
        ' and P_Dt2 decide which documents fall in the period.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2

        Str1001 = "" : Str101 = "" : intra = 0 : inter = 0 : Str11 = "" : Str3 = "" : Str_Name = "" : Str1 = "" : Str2 = ""

        Dim dtgstSales As New DataTable
        Dim DTP2 As New DataTable
        Dim TEMP As New DataTable
        Dim qty As Double = 0

        intragross = 0
        intergross = 0
        ' The threshold stays 0 when no INTRAGROSS row exists or its value is blank, and Val also
        ' gives 0 for a value with no leading number. A 0 threshold lets every document with a
        ' positive gross pass the gross test.
        dtt11 = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTRAGROSS' AND FieldValue1 IS NOT NULL", asCon) ' for intra and inter sales
        If dtt11.Rows.Count > 0 Then
            If dtt11.Rows(0).Item("FieldValue1").ToString <> "" Then
                intragross = Val(dtt11.Rows(0).Item("FieldValue1").ToString)
            End If
        Else
            intragross = 0
        End If

        dtt11.Dispose()
        ' Same read for the threshold used when the party's state code differs from the company's.
        dtt11 = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTERGROSS' AND FieldValue1 IS NOT NULL", asCon) ' for intra and inter sales
        If dtt11.Rows.Count > 0 Then
            If dtt11.Rows(0).Item("FieldValue1").ToString <> "" Then
                intergross = Val(dtt11.Rows(0).Item("FieldValue1").ToString)
            End If
        Else
            intergross = 0
        End If

        dtt11.Dispose()

        ' The temp table is emptied before the insert loop, so afterwards it holds only the tax
        ' names and rates found on this run, with no rows left from an earlier one.
        sqlstr = "delete * from temp"
        DTP2 = pmsFillTable(sqlstr, asCon)

        Dim sa1(), sa2() As String
        Dim found As Boolean
        ' The first SELECT takes accounts with a nonzero gsttype that have no structure row of
        ' GSTTYPE 1, keeping their full percent. The second takes accounts that do have a GSTTYPE
        ' 1 row and halves the percent, so an 18 percent plan of that kind is stored as 9. UNION
        ' ALL keeps duplicates, so a name and rate found by both parts are inserted twice.
        sqlstr = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        SA_STR = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        DTP2 = pmsFillTable(sqlstr & " union all " & SA_STR, asCon)
        Dim l As Integer
        For l = 0 To DTP2.Rows.Count - 1
            ' Only the tax name is quoted, with each single quote doubled so a name containing an
            ' apostrophe stays valid SQL. The rate and type are written as bare numbers.
            sqlstr = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(DTP2.Rows(l).Item(0).ToString, "'", "''") & "'," & DTP2.Rows(l).Item(1) & "," & DTP2.Rows(l).Item(2) & ")"
            TEMP = pmsFillTable(sqlstr, asCon)
        Next
        DTP2.Dispose()
        TEMP.Dispose()

        ' Source queries are built only for the PMS and JMS project names. For any other name
        ' dtgstSales stays an empty table, both loops below do nothing, and dtMain gets no rows.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then

            ' All four source queries return the same column list in the same order, so they can
            ' be joined with UNION ALL. A document qualifies when its party's bstno is not empty,
            ' a vehicle number is set, its date lies in the period, and its products have
            ' gstProdCategory 0, 1, 3 or none. Its gross must also exceed intergross when the
            ' party's state code differs from the company's, otherwise intragross. With intergross
            ' 50000, a 60000 sale to another state passes while a 40000 one does not.
            Str101 = "SELECT distinct  'Outward' as suptype,'SALE' AS TYPE1,subsupplytype.subsupplyname,iif(sale.prodwisetax > 0,'Tax Invoie','Bill of Supply') as doctype ,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName,sale.VehicleNo,transmode.transmodename,sale.transport,sale.transid,transportmaster.transgstin as tid2,sale.lrno,sale.lrdate,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode,first(sale.PartyDistanceInKM) as distanc,first(party.PartyDistanceInKM) as pkm, first(sale.gross) as gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, sum(saledetail.quantity) as quantity,  sum(saledetail.freequantity) as freequantity, sum(saledetail.repqty) as repqty, saledetail.taxper, sum(saledetail.tax) as tax,first(sale.gross) as gross,  saledetail.discountper, sum(saledetail.discountrs) as discountrs, sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,productcategory.categoryname,productcategory.hsnno FROM (((((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) left join productcategory on product.prodpack=productcategory.hsnno) LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) left join subsupplytype on sale.SubSupplyNo=subsupplytype.sno) left join transmode on sale.TransModeNo=transmode.sno)left join transportmaster on sale.transid=transportmaster.transid  where party.bstno <>'' and (VehicleNo<>'' AND VehicleNo IS NOT NULL)  and iif(Party.STATECODE <> '" & Replace(dtcomp.Rows(0).Item("STATECODE").ToString, "'", "''") & "',sale.gross > " & intergross & " ,sale.gross > " & intragross & " ) and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0  or product.gstProdCategory is null )  " & _
                " group by subsupplytype.subsupplyname,sale.prodwisetax,sale.invno,sale.SeriesName,sale.csno ,sale.invdate , sale.pcode , party.pname , party.bstno,Party.STATECODE,StateMaster.StateName,sale.VehicleNo,transmode.transmodename,sale.transport,sale.transid,transportmaster.transgstin , " & _
                " sale.lrno,sale.lrdate,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode, product.pno1 ,product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper,saledetail.discountper, saledetail.rate, saledetail.mrp,productcategory.categoryname,productcategory.hsnno"

            ' Transfers out follow the sales query with two differences. Only documents with
            ' postinginaccount = -1, the Access value for True, are taken, and the state name is
            ' joined on the transfer's own STATECODE rather than the party's. As in every source,
            ' detail lines are grouped by product, batch, tax percent, discount percent, rate and
            ' MRP, with quantities, tax and discounts summed. One document can therefore give
            ' several query rows.
            Str1001 = " SELECT distinct  'Outward' as suptype,'TOUT' AS TYPE1,subsupplytype.subsupplyname,iif(transferout.prodwisetax > 0,'Tax Invoie','Bill of Supply') as doctype,transferout.invno,transferout.seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName,transferout.VehicleNo,transmode.transmodename,transferout.transport,transferout.transid,transportmaster.transgstin as tid2,transferout.lrno,transferout.lrdate,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode,first(transferout.PartyDistanceInKM) as distanc,first(party.PartyDistanceInKM) as pkm, first(transferout.gross) as gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, sum(transferoutdetail.quantity) as quantity,  sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, sum(transferoutdetail.tax) as tax,first(transferout.gross) as gross,  transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, sum(transferoutdetail.DisForNet) as DisForNet, transferoutdetail.rate, transferoutdetail.mrp,productcategory.categoryname,productcategory.hsnno FROM (((((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1) left join productcategory on product.prodpack=productcategory.hsnno)  LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON transferout.STATECODE = StateMaster.StateCode) left join subsupplytype on transferout.SubSupplyNo=subsupplytype.sno) left join transmode on transferout.TransModeNo=transmode.sno)left join transportmaster on transferout.transid=transportmaster.transid  where party.bstno <>'' and (VehicleNo<>'' AND VehicleNo IS NOT NULL)  and transferout.postinginaccount=-1 and iif(Party.STATECODE <> '" & Replace(dtcomp.Rows(0).Item("STATECODE").ToString, "'", "''") & "',transferout.gross > " & intergross & " ,transferout.gross > " & intragross & " ) AND transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0 or product.gstProdCategory is null )  " & _
                " group by subsupplytype.subsupplyname,transferout.prodwisetax,transferout.invno,transferout.SeriesName,transferout.csno ,transferout.invdate , transferout.pcode , party.pname , party.bstno,Party.STATECODE,StateMaster.StateName,transferout.VehicleNo,transmode.transmodename,transferout.transport,transferout.transid,transportmaster.transgstin , " & _
                " transferout.lrno,transferout.lrdate,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode, product.pno1 ,product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper,transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,productcategory.categoryname,productcategory.hsnno"

            ' Purchases supply Inward rows under the sales column names. sno is returned as invno,
            ' autoinc as csno, sdate as invdate and purchaserate as rate; SeriesName is blank and
            ' DisForNet is a constant 0. The loops below can then read every source the same way.
            Str1 = "SELECT  distinct 'Inward' as suptype,'PUR' AS TYPE1,subsupplytype.subsupplyname,iif(purchase.prodtax > 0,'Tax Invoie','Bill of Supply') as doctype,purchase.sno as invno,'' as SeriesName,purchase.autoinc as csno ,purchase.sdate as invdate, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno,   Party.STATECODE,StateMaster.StateName,purchase.VehicleNo,transmode.transmodename,purchase.transport,purchase.transid,transportmaster.transgstin as tid2,purchase.lrno,purchase.lrdate,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode,first(purchase.PartyDistanceInKM) as distanc,first(party.PartyDistanceInKM) as pkm, first(purchase.gross) as gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, sum(PURCHASEdetail.qtybilled) as quantity,  sum(purchasedetail.qtyfree) as freequantity, sum(purchasedetail.qtyrepl) as repqty, purchasedetail.taxper, sum(purchasedetail.tax) as tax,first(purchase.gross) as gross,  purchasedetail.discountper, sum(purchasedetail.discountamount) as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp,productcategory.categoryname,productcategory.hsnno FROM (((((((Purchase LEFT JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) LEFT JOIN product ON Purchasedetail.pno1 = product.pno1) left join productcategory on product.prodpack=productcategory.hsnno)  LEFT JOIN party ON Purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) left join subsupplytype on purchase.SubSupplyNo=subsupplytype.sno) left join transmode on purchase.TransModeNo=transmode.sno)left join transportmaster on purchase.transid=transportmaster.transid  where party.bstno <>'' and (VehicleNo<>'' AND VehicleNo IS NOT NULL)  and iif(Party.STATECODE <> '" & Replace(dtcomp.Rows(0).Item("STATECODE").ToString, "'", "''") & "',Purchase.gross > " & intergross & " ,Purchase.gross > " & intragross & " ) and Purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0  or product.gstProdCategory is null )  " & _
                " group by subsupplytype.subsupplyname,purchase.prodtax,purchase.sno ,purchase.autoinc ,purchase.sdate , Purchase.pcode , party.pname , party.bstno,Party.STATECODE,StateMaster.StateName,purchase.VehicleNo,transmode.transmodename,purchase.transport,purchase.transid,transportmaster.transgstin , " & _
                " purchase.lrno,purchase.lrdate,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode, product.pno1 ,product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper,purchasedetail.discountper, purchasedetail.purchaserate, purchasedetail.mrp,productcategory.categoryname,productcategory.hsnno"

            ' Transfers in are read like purchases, limited to postinginaccount = -1, with the
            ' state name joined on the transfer's own state code.
            Str2 = " SELECT distinct 'Inward' as suptype,'TIN' AS TYPE1,subsupplytype.subsupplyname,iif(transferin.prodtax > 0,'Tax Invoie','Bill of Supply') as doctype,transferin.sno as invno,'' as SeriesName,transferin.autoinc as csno ,transferin.sdate as invdate,  transferin.pcode as PartyCode, party.pname as PartyName, party.bstno,   party.STATECODE,StateMaster.StateName,transferin.VehicleNo,transmode.transmodename,transferin.transport,transferin.transid,transportmaster.transgstin as tid2,transferin.lrno,transferin.lrdate,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode,first(transferin.PartyDistanceInKM) as distanc,first(party.PartyDistanceInKM) as pkm, first(transferin.gross) as gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferindetail.batchno, sum(transferindetail.qtybilled) as quantity,  sum(transferindetail.qtyfree) as freequantity, sum(transferindetail.qtyrepl) as repqty, transferindetail.taxper, sum(transferindetail.tax) as tax,first(transferin.gross) as gross,  transferindetail.discountper, sum(transferindetail.discountamount) as discountrs, 0 as DisForNet, transferindetail.purchaserate as rate, transferindetail.mrp,productcategory.categoryname,productcategory.hsnno FROM (((((((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.Sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1) left join productcategory on product.prodpack=productcategory.hsnno)  LEFT JOIN party ON transferin.pcode = party.pcode) left JOIN StateMaster ON transferIN.STATECODE = StateMaster.StateCode) left join subsupplytype on transferin.SubSupplyNo=subsupplytype.sno) left join transmode on transferin.TransModeNo=transmode.sno)left join transportmaster on transferin.transid=transportmaster.transid  where party.bstno <>'' and (VehicleNo<>'' AND VehicleNo IS NOT NULL)  and transferin.postinginaccount=-1 and iif(Party.STATECODE <> '" & Replace(dtcomp.Rows(0).Item("STATECODE").ToString, "'", "''") & "',transferin.gross > " & intergross & " ,transferin.gross > " & intragross & " ) AND transferin.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0 or product.gstProdCategory is null )  " & _
                " group by subsupplytype.subsupplyname,transferin.prodtax,transferin.sno ,transferin.autoinc ,transferin.sdate , transferin.pcode , party.pname , party.bstno,Party.STATECODE,StateMaster.StateName,transferin.VehicleNo,transmode.transmodename,transferin.transport,transferin.transid,transportmaster.transgstin , " & _
                " transferin.lrno,transferin.lrdate,party.city,party.address1,party.address2,party.email,party.phone1,party.pincode, product.pno1 ,product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper,transferindetail.discountper, transferindetail.purchaserate, transferindetail.mrp,productcategory.categoryname,productcategory.hsnno"

            Query_r = ""
            ' A qtype other than 1, 2 or 3 leaves Query_r empty, and qtypes likewise leaves
            ' Query_s empty, so the default of 0 drops that direction from the report.
            If qtype = 3 Then
                Query_r = Str101 & " union all " & Str1001
            ElseIf qtype = 2 Then
                Query_r = Str1001
            ElseIf qtype = 1 Then
                Query_r = Str101
            End If
            Query_s = ""
            If qtypes = 3 Then
                Query_s = Str1 & " union all " & Str2
            ElseIf qtypes = 2 Then
                Query_s = Str2
            ElseIf qtypes = 1 Then
                Query_s = Str1
            End If

            ' The ORDER BY is appended once to the whole union. With both directions present it
            ' sorts on the shared output names, so sales, transfers and purchases of a day are
            ' interleaved by date, series, number and party.
            If Query_r <> "" Then
                If Query_s <> "" Then
                    Query_r = Query_r & " union all " & Query_s & " order by  invdate,seriesname,csno,Party.bstno,Partyname"
                Else
                    Query_r = Query_r & " order by  invdate,seriesname,csno,Party.bstno"
                End If
            Else
                ' With only inward sources, a single source is sorted on its own purchase or
                ' transfer-in column names, while the two-source union uses the output names. When
                ' neither direction is chosen, Query_r stays empty.
                If qtypes = 1 Then
                    Query_r = Query_s & " order by  sdate,Purchase.autoinc,Party.bstno"
                ElseIf qtypes = 2 Then
                    Query_r = Query_s & " order by  sdate,Transferin.autoinc,Party.bstno"
                ElseIf qtypes = 3 Then
                    Query_r = Query_s & " order by  invdate,csno,Party.bstno"
                End If
            End If

            sqlstr11 = ""

            dtgstSales = pmsFillTable(Query_r, asCon)
        End If

        tcno = ""
        tcno1 = ""
        dno = ""
        ccod = ""
        dattim = ""
        wstate = ""
        crtStr11 = ""
        preStr11 = ""
        flg = 0
        sno = 0
        i = 0
        taxval = 0
        cessval = 0
        'one report row for each document, party, HSN code and vehicle
        i = 0
        ' This pass only decides how many report rows exist: a row is added whenever the key
        ' differs, ignoring case, from the previous query row's key. Rows merge only when
        ' adjacent, so the ORDER BY above decides the grouping, and a key that reappears later
        ' starts another report row.
        For i = 0 To dtgstSales.Rows.Count - 1
            crtStr11 = dtgstSales.Rows(i).Item("suptype").ToString & " " & dtgstSales.Rows(i).Item("subsupplyname").ToString & " " & dtgstSales.Rows(i).Item("doctype").ToString & " " & dtgstSales.Rows(i).Item("invno").ToString & " " & dtgstSales.Rows(i).Item("bstno").ToString & " " & dtgstSales.Rows(i).Item("hsnno").ToString & " " & dtgstSales.Rows(i).Item("VehicleNo").ToString
            If UCase(crtStr11) <> UCase(preStr11) Then
                drno = dtMain.NewRow
                dtMain.Rows.Add(drno)
            End If
            preStr11 = dtgstSales.Rows(i).Item("suptype").ToString & " " & dtgstSales.Rows(i).Item("subsupplyname").ToString & " " & dtgstSales.Rows(i).Item("doctype").ToString & " " & dtgstSales.Rows(i).Item("invno").ToString & " " & dtgstSales.Rows(i).Item("bstno").ToString & " " & dtgstSales.Rows(i).Item("hsnno").ToString & " " & dtgstSales.Rows(i).Item("VehicleNo").ToString
        Next

        crtStr11 = ""
        preStr11 = ""
        rowno = -1
        found = False
        sCols = 3
        i = 0
        scount = 0
        i = 0
        ' The key here must be built exactly as in the first pass. rowno advances on the same key
        ' changes and indexes the rows added there, so a different key would send values to the
        ' wrong row or past the last one.
        For i = 0 To dtgstSales.Rows.Count - 1
            crtStr11 = dtgstSales.Rows(i).Item("suptype").ToString & " " & dtgstSales.Rows(i).Item("subsupplyname").ToString & " " & dtgstSales.Rows(i).Item("doctype").ToString & " " & dtgstSales.Rows(i).Item("invno").ToString & " " & dtgstSales.Rows(i).Item("bstno").ToString & " " & dtgstSales.Rows(i).Item("hsnno").ToString & " " & dtgstSales.Rows(i).Item("VehicleNo").ToString
            ' On a new key the per-row totals restart: quantity, the three tax amounts, cess and
            ' taxable value. taxamt is instead reset for every query row, just below this block.
            If UCase(crtStr11) <> UCase(preStr11) Then
                rowno = rowno + 1
                qty = 0
                tax2Amt = 0
                tax0Amt = 0
                tax1Amt = 0
                vdisc = 0
                amt = 0
                cessval = 0
                taxval = 0
                tax2Amt = 0
                tax0Amt = 0
                tax1Amt = 0
                vdisc = 0
            End If
            preStr11 = dtgstSales.Rows(i).Item("suptype").ToString & " " & dtgstSales.Rows(i).Item("subsupplyname").ToString & " " & dtgstSales.Rows(i).Item("doctype").ToString & " " & dtgstSales.Rows(i).Item("invno").ToString & " " & dtgstSales.Rows(i).Item("bstno").ToString & " " & dtgstSales.Rows(i).Item("hsnno").ToString & " " & dtgstSales.Rows(i).Item("VehicleNo").ToString
            taxamt = 0
            ' Columns 0 to 5 carry the company's identity and address on every row, rewritten for
            ' each query row merged into it.
            dtMain.Rows(rowno).Item(0) = dtcomp.Rows(0).Item("bstno")
            dtMain.Rows(rowno).Item(1) = dtcomp.Rows(0).Item("Name")
            dtMain.Rows(rowno).Item(2) = dtcomp.Rows(0).Item("address1")
            dtMain.Rows(rowno).Item(3) = dtcomp.Rows(0).Item("City")
            dtMain.Rows(rowno).Item(4) = dtcomp.Rows(0).Item("STATE")
            dtMain.Rows(rowno).Item(5) = dtcomp.Rows(0).Item("Pincode")
            dtMain.Rows(rowno).Item(6) = dtgstSales.Rows(i).Item("suptype")
            dtMain.Rows(rowno).Item(7) = dtgstSales.Rows(i).Item("subsupplyname")
            dtMain.Rows(rowno).Item(8) = dtgstSales.Rows(i).Item("doctype")
            dtMain.Rows(rowno).Item(9) = dtgstSales.Rows(i).Item("invno")
            dtMain.Rows(rowno).Item(10) = dtgstSales.Rows(i).Item("invdate")
            ' Outward documents put the company in the from columns 11 to 17 and the party in the
            ' to columns 18 to 24, and Inward documents swap them. The company side uses
            ' Company.STATE, while the party side uses the joined StateMaster name. A supply type
            ' that is neither leaves both blocks unset.
            If UCase(dtgstSales.Rows(i).Item("suptype").ToString) = "OUTWARD" Then
                dtMain.Rows(rowno).Item(11) = dtcomp.Rows(0).Item("Name")
                dtMain.Rows(rowno).Item(12) = dtcomp.Rows(0).Item("bstno")
                dtMain.Rows(rowno).Item(13) = dtcomp.Rows(0).Item("address1")
                dtMain.Rows(rowno).Item(14) = dtcomp.Rows(0).Item("address2")
                dtMain.Rows(rowno).Item(15) = dtcomp.Rows(0).Item("City")
                dtMain.Rows(rowno).Item(16) = dtcomp.Rows(0).Item("Pincode")
                dtMain.Rows(rowno).Item(17) = dtcomp.Rows(0).Item("STATE")
                dtMain.Rows(rowno).Item(18) = dtgstSales.Rows(i).Item("PartyName")
                dtMain.Rows(rowno).Item(19) = dtgstSales.Rows(i).Item("bstno")
                dtMain.Rows(rowno).Item(20) = dtgstSales.Rows(i).Item("address1")
                dtMain.Rows(rowno).Item(21) = dtgstSales.Rows(i).Item("address2")
                dtMain.Rows(rowno).Item(22) = dtgstSales.Rows(i).Item("city")
                dtMain.Rows(rowno).Item(23) = dtgstSales.Rows(i).Item("pincode")
                dtMain.Rows(rowno).Item(24) = dtgstSales.Rows(i).Item("statename")
            ElseIf UCase(dtgstSales.Rows(i).Item("suptype").ToString) = "INWARD" Then
                dtMain.Rows(rowno).Item(11) = dtgstSales.Rows(i).Item("PartyName")
                dtMain.Rows(rowno).Item(12) = dtgstSales.Rows(i).Item("bstno")
                dtMain.Rows(rowno).Item(13) = dtgstSales.Rows(i).Item("address1")
                dtMain.Rows(rowno).Item(14) = dtgstSales.Rows(i).Item("address2")
                dtMain.Rows(rowno).Item(15) = dtgstSales.Rows(i).Item("city")
                dtMain.Rows(rowno).Item(16) = dtgstSales.Rows(i).Item("pincode")
                dtMain.Rows(rowno).Item(17) = dtgstSales.Rows(i).Item("statename")
                dtMain.Rows(rowno).Item(18) = dtcomp.Rows(0).Item("Name")
                dtMain.Rows(rowno).Item(19) = dtcomp.Rows(0).Item("bstno")
                dtMain.Rows(rowno).Item(20) = dtcomp.Rows(0).Item("address1")
                dtMain.Rows(rowno).Item(21) = dtcomp.Rows(0).Item("address2")
                dtMain.Rows(rowno).Item(22) = dtcomp.Rows(0).Item("City")
                dtMain.Rows(rowno).Item(23) = dtcomp.Rows(0).Item("Pincode")
                dtMain.Rows(rowno).Item(24) = dtcomp.Rows(0).Item("STATE")
            End If
            dtMain.Rows(rowno).Item(25) = dtgstSales.Rows(i).Item("categoryname")
            dtMain.Rows(rowno).Item(26) = dtgstSales.Rows(i).Item("ProductName")
            dtMain.Rows(rowno).Item(27) = dtgstSales.Rows(i).Item("HSNCode")
            ' The unit is looked up again for each query row; last() in Access returns one unit
            ' name from the matching records.
            sqlstr = "select last([unit].unitname) as unitname from unit left join product on product.unit=[unit].unitno where pno1=" & dtgstSales.Rows(i).Item("ProductCode")
            dtt11 = pmsFillTable(sqlstr, asCon)
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                ' The unit name is passed through MR_findstrEWay, and the second hyphen-separated
                ' piece of the result goes to column 28. A result without a hyphen has no element
                ' 1, so the next line raises and the column is left unset.
                sa2 = Split(MR_findstrEWay(CStr(dtt11.Rows(0).Item("unitname"))), "-")
                dtMain.Rows(rowno).Item(28) = sa2(1).ToString
            End If
            dtt11.Dispose()
            ' Quantity is summed over the merged query rows. For example, 10 and 5.5 give "15.50".
            ' Gross is the document's own gross, the same on each merged query row, so it is taken
            ' once, not summed.
            qty += Val(dtgstSales.Rows(i).Item("quantity").ToString)
            dtMain.Rows(rowno).Item(29) = Format(qty, "#######0.00")
            amt = Val(dtgstSales.Rows(i).Item("gross").ToString)
            dtMain.Rows(rowno).Item(44) = Format(amt, "#######0.00")
            dtMain.Rows(rowno).Item(36) = dtgstSales.Rows(i).Item("transmodename")
            ' Distance comes from the document when it is present and above 0; otherwise the
            ' party's stored distance is used. For example, 0 on the sale and 120 on the party
            ' gives 120, and the same holds when the sale's value is null.
            If Not IsDBNull(dtgstSales.Rows(i).Item("distanc")) Then
                If Val(dtgstSales.Rows(i).Item("distanc")) > 0 Then
                    dtMain.Rows(rowno).Item(37) = dtgstSales.Rows(i).Item("distanc")
                Else
                    dtMain.Rows(rowno).Item(37) = dtgstSales.Rows(i).Item("pkm")
                End If
            Else
                dtMain.Rows(rowno).Item(37) = dtgstSales.Rows(i).Item("pkm")
            End If
            dtMain.Rows(rowno).Item(38) = dtgstSales.Rows(i).Item("transport")
            ' The transporter id is kept only when, with spaces trimmed on both ends, it equals
            ' the transgstin of the transport master row joined on transid. When no master row
            ' matches, tid2 is null and column 39 is blank.
            If Not IsDBNull(dtgstSales.Rows(i).Item("tid2")) Then
                If LTrim(RTrim(CStr(dtgstSales.Rows(i).Item("transid")))) = LTrim(RTrim(CStr(dtgstSales.Rows(i).Item("tid2")))) Then
                    dtMain.Rows(rowno).Item(39) = dtgstSales.Rows(i).Item("transid")
                Else
                    dtMain.Rows(rowno).Item(39) = ""
                End If
            Else
                dtMain.Rows(rowno).Item(39) = ""
            End If
            dtMain.Rows(rowno).Item(40) = dtgstSales.Rows(i).Item("lrno")
            dtMain.Rows(rowno).Item(41) = dtgstSales.Rows(i).Item("lrdate")
            dtMain.Rows(rowno).Item(42) = dtgstSales.Rows(i).Item("vehicleno")
            Dim taxstr As String = ""
            Dim discamt As Double = 0
            ' The rupee discount and the net discount are combined into one amount for the tax
            ' helper. For purchase and transfer-in rows DisForNet is the query's constant 0, so
            ' only the discount amount counts there.
            discamt = txcNum(dtgstSales.Rows(i).Item("discountrs")) + txcNum(dtgstSales.Rows(i).Item("DisForNet"))
            ' The tax helper receives this query row's summed quantity and free quantity, its
            ' rate, MRP, tax percent and discount percent, and the combined discount, together
            ' with the preloaded plan tables. The loop below then reads taxstr.
            Dim taxtotal As Double = pmsCalTaxAmt(asCon, CStr(dtgstSales.Rows(i).Item("taxper")), CDbl(dtgstSales.Rows(i).Item("quantity")), CDbl(dtgstSales.Rows(i).Item("rate")), CDbl(dtgstSales.Rows(i).Item("mrp")), CDbl(dtgstSales.Rows(i).Item("freequantity")), CDbl(dtgstSales.Rows(i).Item("discountper")), 0, 0, 0, discamt, taxstr, dtplan, dtplanstr, "PMS", 0, Nothing)
            Dim taxsum As Double = 0
            Dim taxrate As Double = 0
            taxamt = 0
            ' taxstr is read as entries joined by |PMS|, each a ;-separated list. Field 1 feeds
            ' column 31, field 2 feeds the per-kind amounts, field 3 is a party number, and field
            ' 5 picks the kind.
            If taxstr <> "" Then
                Dim taxparts() As String = Split(taxstr, "|PMS|")
                For j As Integer = 0 To taxparts.Length - 1
                    sa1 = Split(taxparts(j), ";")
                    Dim partyname As String = ""
                    partyname = asFilterParty(dtParty, CLng(Val(sa1(3))))
                    taxsum += Val(sa1(1))
                    ' Only the first entry's field 0, its taxable value, is taken for this query row.
                    If taxrate = 0 Then
                        taxrate = Val(sa1(0))
                    End If
                    ' Kinds 0 and 2 add field 1 to taxamt, which restarts for each query row, so
                    ' column 31 shows this query row's sum; two entries with field 1 of 9 each
                    ' give "18.00". Field 2 goes to tax0Amt (column 33) for kind 0 or to tax2Amt
                    ' (column 32) for kind 2. Those two totals keep summing across merged query
                    ' rows.
                    If Val(sa1(5)) = 0 Or Val(sa1(5)) = 2 Then
                        taxamt += Val(sa1(1))
                        dtMain.Rows(rowno).Item(31) = Format(taxamt, "#######0.00")
                        If Val(sa1(5)) = 0 Then
                            tax0Amt += Val(sa1(2))
                            dtMain.Rows(rowno).Item(33) = Format(Val(tax0Amt), "#######0.00")
                        End If
                        If Val(sa1(5)) = 2 Then
                            tax2Amt += Val(sa1(2))
                            dtMain.Rows(rowno).Item(32) = Format(Val(tax2Amt), "#######0.00")
                        End If
                    ElseIf Val(sa1(5)) = 1 Then
                        dtMain.Rows(rowno).Item(31) = Format(Val(sa1(1)), "#######0.00")
                        tax1Amt += Val(sa1(2))
                        dtMain.Rows(rowno).Item(34) = Format(Val(tax1Amt), "#######0.00")
                    End If
                    ' Kind 4 adds its field 1 to column 31 only when column 32 or column 34
                    ' already holds a positive amount. It depends on a kind 2 or kind 1 entry
                    ' having been seen for this report row first. Its field 2 is always added to
                    ' the cess total in column 35.
                    If sa1(5) <> "" Then
                        If Val(sa1(5)) = 4 Then
                            If Val(dtMain.Rows(rowno).Item(32).ToString) > 0 And Val(sa1(1)) > 0 Then
                                dtMain.Rows(rowno).Item(31) = dtMain.Rows(rowno).Item(31) + Val(sa1(1))
                            ElseIf Val(dtMain.Rows(rowno).Item(34).ToString) > 0 And Val(sa1(1)) > 0 Then
                                dtMain.Rows(rowno).Item(31) = dtMain.Rows(rowno).Item(31) + Val(sa1(1))
                            End If
                            cessval = cessval + Val(sa1(2))
                            dtMain.Rows(rowno).Item(35) = Format(cessval, "#######0.00")
                            vs += Val(sa1(2))
                        End If
                    End If
                Next
            End If
            If Not IsDBNull(sa1(5)) Then
                ' taxval sums the taxable values of the merged query rows into column 30, so two
                ' rows of 10000 and 1001.25 give "11001.25".
                taxval = taxval + Val(taxrate)
                dtMain.Rows(rowno).Item(30) = Format(taxval, "#######0.00")
                vx44 += Val(taxrate)
            End If
        Next
        ' When flagg is set, the caller's dtmain2 reference is replaced by a copy of the finished
        ' table, columns and rows included. Later edits to either table do not reach the other.
        If flagg = True Then
            dtmain2 = dtMain.Copy()
        End If
    End Sub
End Module
