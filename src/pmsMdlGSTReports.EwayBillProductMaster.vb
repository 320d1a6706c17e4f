' Builds the e-way bill product master, one row per product, from GST sales and posted
' transfer-outs in a date range. It reads the intra- and inter-state gross thresholds from
' parameter2 and rebuilds the temp tax table. It then queries invoice lines sorted by product,
' adds one blank row per run of lines that share a product key, and fills those rows in a second
' pass over the same key sequence. Tax amounts come from pmsCalTaxAmt and are spread into the
' CGST, SGST, IGST, CESS and Cess Advol columns. MR_EWAYBILLCLIENT opens the connection, builds a
' table through its client counterparts and binds it to a grid.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    Private Sub MR_EWAYBILLGSTR1PROD(dtMain As DataTable, FromDate As Date, ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional useCusParty As Boolean = True, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flagg As Boolean = False, Optional ByVal qtype As Integer = 1)
        ' Any failing statement is skipped and the next one runs, so a missing row or bad field
        ' leaves a cell unset instead of stopping the report.
        On Error Resume Next
        Dim dtACMaster As New DataTable
        Dim dtGModel As New DataTable
        Dim dtEWayBill As New DataTable
        Dim dtpartyName As New DataTable
        Dim avgGross As Double
        Dim dblTaxSum, amountsum, grossAmt As Double
        Dim gproup1sum, gproup2sum, gproup3sum, gproup4sum As Double
        Dim per1, per2, per3, per4, remPer, fstPer As Integer
        Dim groupamountsum As Double
        Dim curQry, newQry, newQry1, newQry2, newQry3, ssql1, ssql2, ssql3, ssql4 As String
        Dim SQls, RefNo1, group1, group2, groupamt As String
        Dim dtTaxPlan, dtTaxPlanStructure, dtPartyMaster, dtCompany As New DataTable
        ' With flagg set, dtmain2 loses both its rows and its columns here, and gets a full copy
        ' of dtMain at the end.
        If flagg Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If
        avgGross = 0
        dblTaxSum = 0
        amountsum = 0
        ' These tables are loaded once and passed into pmsCalTaxAmt and asFilterParty for every
        ' line. Row 0 of Company supplies the state code and GSTIN used later.
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxPlanStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtPartyMaster = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)
        Dim conStr As String = ""
        curQry = ""
        ssql1 = ""
        ssql2 = ""
        ssql3 = ""
        ssql4 = ""
        SQls = ""
        group1 = ""
        remPer = 0
        fstPer = 0
        Dim dtPlan, dtFilteredtaxplan, dtTemp As New DataTable
        Dim i, j As Integer
        i = 0
        j = 0
        ' i is the intra-state gross threshold. A missing or blank value leaves it 0, so any
        ' invoice with gross above 0 passes. For example, a stored "50000" makes Val give 50000.
        dtEWayBill = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTRAGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If dtEWayBill.Rows.Count > 0 Then
            If Not dtEWayBill.Rows(0)("FieldValue1").ToString = "" Then
                i = Val(dtEWayBill.Rows(0)("FieldValue1").ToString())
            End If
        Else
            i = 0
        End If
        dtEWayBill.Dispose()
        ' j is the inter-state threshold, read the same way as i.
        dtEWayBill = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='INTERGROSS' AND FieldValue1 IS NOT NULL", asCon)
        If dtEWayBill.Rows.Count > 0 Then
            If Not dtEWayBill.Rows(0)("FieldValue1").ToString = "" Then
                j = Val(dtEWayBill.Rows(0)("FieldValue1").ToString())
            End If
        Else
            j = 0
        End If
        dtEWayBill.Dispose()
        'temp
        newQry = "delete * from temp"
        ' The temp table is emptied first so the inserts below do not pile up on earlier runs.
        dtFilteredtaxplan = pmsFillTable(newQry, asCon)

        ' Accounts that appear with GSTTYPE=1 in taxplanstructure get their percent halved, so an
        ' 18 becomes 9. All other accounts with a non-zero GST type keep the full percent, and the
        ' two sets are unioned.
        newQry = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        newQry1 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        dtFilteredtaxplan = pmsFillTable(newQry & " union all " & newQry1, asCon)
        ' Each insert is a new parameterized command. OleDb binds "?" by position, so the three
        ' AddWithValue calls must stay in column order.
        For iRow = 0 To dtFilteredtaxplan.Rows.Count - 1
            newQry = "insert into temp(dstring,ddouble,dinteger) values (?,?,?)"
            Dim cmdTemp As New OleDbCommand(newQry, asCon)
            cmdTemp.Parameters.AddWithValue("@dstring", dtFilteredtaxplan.Rows(iRow)(0).ToString)
            cmdTemp.Parameters.AddWithValue("@ddouble", dtFilteredtaxplan.Rows(iRow)(1))
            cmdTemp.Parameters.AddWithValue("@dinteger", dtFilteredtaxplan.Rows(iRow)(2))
            cmdTemp.ExecuteNonQuery()
            cmdTemp.Dispose()
        Next
        dtFilteredtaxplan.Dispose()
        dtTemp.Dispose()
        ' Queries are built only for PMS or JMS. For any other project dtPlan stays an empty
        ' table, and both loops below do nothing.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' Sale lines whose party has a GSTIN are kept. The iif picks the threshold by state:
            ' with company state A, party state B and INTERGROSS 50000, a gross of 60000 passes.
            ' The \/ in the format forces a literal slash whatever the culture, as Access
            ' #MM/dd/yyyy# literals need. Only product categories 0, 1, 3 or null are included.
            newQry2 = "SELECT  'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, sum(sale.gross) as gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, sum(saledetail.quantity) as quantity,  sum(saledetail.freequantity) as freequantity, sum(saledetail.repqty) as repqty, saledetail.taxper, sum(saledetail.tax) as tax,  saledetail.discountper, sum(saledetail.discountrs) as discountrs, " & _
                      "sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, 0 as  ReverseChargeBasis FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
            " where party.bstno <>'' " & _
            " and iif(Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',sale.gross > " & j & " ,sale.gross > " & i & " ) and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
            " and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0  or product.gstProdCategory is null )  " & _
            " group by sale.invno,sale.SeriesName,sale.csno,sale.invdate, sale.pcode, party.pname , party.bstno, Party.STATECODE,StateMaster.StateName, product.pno1,product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper," & _
                        "saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype"

            ' Transfer-outs follow the same shape, with postinginaccount=-1 (Access True) so only
            ' posted ones count. An empty seriesname keeps the column list aligned with the sale
            ' query for the union.
            newQry3 = " SELECT  'T' as doctype,transferout.invno,'' as seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sum(transferout.gross) as gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, sum(transferoutdetail.quantity) as quantity,  sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, sum(transferoutdetail.tax) as tax,  transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, " & _
                      "sum(transferoutdetail.DisForNet) as DisForNet, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype as StateType, 0 as  ReverseChargeBasis FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1)  LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
            " where party.bstno <>'' " & _
            " and transferout.postinginaccount=-1 and iif(Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "',transferout.gross > " & j & " ,transferout.gross > " & i & " ) AND transferout.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=3 or product.gstProdCategory=0 or product.gstProdCategory is null )  " & _
            " group by transferout.invno,transferout.invdate,transferout.csno, transferout.pcode, party.pname , party.bstno, Party.STATECODE,StateMaster.StateName, product.pno1,product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper," & _
                        "transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype"

            ' qtype 3 unions sales and transfers, 2 takes transfers only, and 1 takes sales only.
            ' Any other value leaves conStr empty. The union sorts by output aliases because the
            ' table-qualified names only apply to a single query.
            If qtype = 3 Then
                conStr = newQry2 & " union all " & newQry3 & " order by  ProductName, ProductCode, HSNCode"
            ElseIf qtype = 2 Then
                conStr = newQry3 & " order by  product.pname, product.pno1, product.ProdPack"
            ElseIf qtype = 1 Then
                conStr = newQry2 & " order by  product.pname, product.pno1, product.ProdPack"
            End If
            dtPlan = pmsFillTable(conStr, asCon)

        End If
        RefNo1 = ""
        group1 = ""
        group2 = ""
        groupamt = ""
        per1 = 0
        per2 = 0
        per3 = 0
        per4 = 0
        Dim productName As String = ""
        Dim productNameChk As String = ""
        ' One blank row is added each time the key (code, name, HSN, compared case-insensitively)
        ' differs from the previous line. The sort must keep a product's lines adjacent: keys A,
        ' A, B give two rows.
        For itemProd = 0 To dtPlan.Rows.Count - 1
            productName = dtPlan.Rows(itemProd)("ProductCode").ToString() & " " & dtPlan.Rows(itemProd)("ProductName").ToString() & " " & dtPlan.Rows(itemProd)("HSNCode").ToString()
            If UCase(productName) <> UCase(productNameChk) Then
                Dim dtRow As DataRow
                dtRow = dtMain.NewRow()
                dtMain.Rows.Add(dtRow)
            End If
            productNameChk = dtPlan.Rows(itemProd)("ProductCode").ToString() & " " & dtPlan.Rows(itemProd)("ProductName").ToString() & " " & dtPlan.Rows(itemProd)("HSNCode").ToString()
        Next
        productName = ""
        productNameChk = ""
        'Fill Data
        Dim R As Integer = -1
        Dim c As Boolean = False
        Dim s As Integer = 3 'Start from Product name
        Dim j5 As Integer = 0
        Dim billdid As Integer = 0
        ' This pass changes R on the same key changes as the first pass, so R always points at the
        ' row added for the current run. For A, A, B, R goes 0, 0, 1.
        For j5 = 0 To dtPlan.Rows.Count - 1

            productName = dtPlan.Rows(j5)("ProductCode").ToString() & " " & dtPlan.Rows(j5)("ProductName").ToString() & " " & dtPlan.Rows(j5)("HSNCode").ToString()

            If UCase(productName) <> UCase(productNameChk) Then
                R = R + 1
                billdid = 0
                gproup1sum = 0
                gproup2sum = 0
                gproup3sum = 0
                gproup4sum = 0
                groupamountsum = 0
            End If
            productNameChk = dtPlan.Rows(j5)("ProductCode").ToString() & " " & dtPlan.Rows(j5)("ProductName").ToString() & " " & dtPlan.Rows(j5)("HSNCode").ToString()

            grossAmt = 0

            ' Every line in a run rewrites columns 0 to 8, so the last line's values remain. Only
            ' column 9 accumulates across the run.
            dtMain.Rows(R)(0) = dtCompany.Rows(0)("bstno")
            dtMain.Rows(R)(1) = dtPlan.Rows(j5)("ProductName")
            ' ProductCode is concatenated unquoted into the SQL, so the lookup relies on pno1
            ' being numeric.
            newQry = "select last([unit].unitname) as unitname from unit left join product on product.unit=[unit].unitno where pno1=" & dtPlan.Rows(j5)("ProductCode")
            dtTemp = pmsFillTable(newQry, asCon)
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then

                ' The unit text is split on "-" and the second part is kept, so "X-Y" gives "Y".
                ' With no hyphen, or no unit row, kj(1) raises and column 2 keeps its prior value.
                Dim kj() As String = (Split(MR_findstrEWay(dtTemp.Rows(0)("unitname")), "-"))
                dtMain.Rows(R)(2) = kj(1).ToString

            End If

            dtTemp.Dispose()
            dtMain.Rows(R)(3) = dtPlan.Rows(j5)("ProductName")
            dtMain.Rows(R)(4) = dtPlan.Rows(j5)("HSNCode")
            Dim q1TaxStr As String = ""
            Dim q1TotalDA As Double = 0
            ' Both discount amounts are passed as one total, so 10 plus 2.5 gives 12.5.
            q1TotalDA = txcNum(dtPlan.Rows(j5)("discountrs")) + txcNum(dtPlan.Rows(j5)("DisForNet"))
            ' After the call, q1TaxStr is read as entries separated by "|PMS|", each a ";" list.
            ' Field 1 is the amount, field 3 a party code, field 5 the tax type and field 7 a cess
            ' amount.
            Dim q1SumTaxRate As Double = pmsCalTaxAmt(asCon, dtPlan.Rows(j5)("taxper"), dtPlan.Rows(j5)("quantity"), dtPlan.Rows(j5)("rate"), dtPlan.Rows(j5)("mrp"), dtPlan.Rows(j5)("freequantity"), dtPlan.Rows(j5)("discountper"), 0, 0, 0, q1TotalDA, q1TaxStr, dtTaxPlan, dtTaxPlanStructure, "PMS", 0, Nothing)
            Dim taxTemp1 As Double = 0
            Dim taxperT As Double = 0

            gproup1sum = 0
            gproup2sum = 0
            gproup3sum = 0
            gproup4sum = 0
            ' An empty tax string leaves the tax columns of this row untouched.
            If Not q1TaxStr = "" Then
                Dim TaxLogic() As String = Nothing
                Dim fullStr() As String = Split(q1TaxStr, "|PMS|")
                For j2 = 0 To fullStr.Length - 1
                    TaxLogic = Split(fullStr(j2), ";")
                    Dim companyStCode As String = ""

                    companyStCode = asFilterParty(dtPartyMaster, CLng(Val(TaxLogic(3))))


                    taxTemp1 = taxTemp1 + Val(TaxLogic(1))

                    If taxperT = 0 Then
                        taxperT = Val(TaxLogic(0))
                    End If


                    ' Tax type 0 goes to SGST (column 6), 1 to IGST (column 7) and 2 to CGST
                    ' (column 5), each formatted with two decimals. For example, 9 becomes "9.00".
                    If Val(TaxLogic(5)) = 0 Then
                        dtMain.Rows(R)(6) = Format(Val(TaxLogic(1)), "#######0.00")
                    ElseIf Val(TaxLogic(5)) = 1 Then
                        dtMain.Rows(R)(7) = Format(Val(TaxLogic(1)), "#######0.00")
                    ElseIf Val(TaxLogic(5)) = 2 Then
                        dtMain.Rows(R)(5) = Format(Val(TaxLogic(1)), "#######0.00")
                    End If
                    If Not TaxLogic(5) = "" Then
                        ' Type 4 is cess. It is written to column 8 only if CGST or IGST is
                        ' already positive in this row, so entry order matters: a cess entry met
                        ' before any GST entry on a product's first line is not written.
                        If Val(TaxLogic(5)) = 4 Then

                            If Val(dtMain.Rows(R)(5).ToString) > 0 And Val(TaxLogic(1)) > 0 Then
                                dtMain.Rows(R)(8) = Val(TaxLogic(1))
                            ElseIf Val(dtMain.Rows(R)(7).ToString) > 0 And Val(TaxLogic(1)) > 0 Then
                                dtMain.Rows(R)(8) = Val(TaxLogic(1))
                            End If

                            If Not IsDBNull(TaxLogic(7)) Then
                                If Val(TaxLogic(7)) > 0 Then
                                    ' groupamountsum is a Double, so fractions are kept. For
                                    ' example, 12.6 plus 3.4 gives 16, shown as
                                    ' "16.00". The sum resets only when the product changes, so
                                    ' column 9 is a running total across the product's lines.
                                    groupamountsum = groupamountsum + Val(TaxLogic(7))
                                    dtMain.Rows(R)(9) = Format(groupamountsum, "#######0.00")
                                    ' amountsum keeps adding across every product and is not reset
                                    ' inside the loop.
                                    amountsum = amountsum + Val(TaxLogic(7))
                                End If
                            End If

                        End If
                    End If

                Next
            End If

        Next

        ' The copy holds both schema and data, so later changes to dtMain do not reach dtmain2.
        If flagg Then
            dtmain2 = dtMain.Copy()
        End If
    End Sub
    ''' <summary>
    ''' Column order is fixed because the fill routine writes by index: 0 GSTIN through 9 Cess
    ''' Advol. The Object type lets formatted strings and the numeric cess value share columns.
    ''' </summary>
    Private Sub MR_CreateColumnEWAYBILLPROD(dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("GSTIN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Product Name", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Measuring Unit", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Description", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("HSN Code", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CGST Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SGST Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("IGST Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CESS", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Cess Advol", GetType(Object)))

    End Sub

    ''' <summary>
    ''' This entry point owns the connection. It builds a "SaleTable", fills it through the client
    ''' routines and binds it to the grid, with src and qtype passed through as options.
    ''' </summary>
    Public Sub MR_EWAYBILLCLIENT(ByVal dg As DataGridView, ByVal prjname As String, ByVal p_Dt11 As Date, ByVal p_Dt22 As Date, Optional ByVal src As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False, Optional ByVal qtype As Integer = 1)
        On Error Resume Next

        Dim dtGModel As New DataTable
        Dim dtEWayBill As New DataTable
        Dim dtpartyName As New DataTable
        Dim dtACMaster As New DataTable
        Dim asCon As New OleDbConnection
        ' The connection opened here is shared by every helper below and closed at the end of this
        ' method.
        pmsOpenConnection(asCon)
        dtGModel = New DataTable
        dtEWayBill = New DataTable
        dtpartyName = New DataTable
        dtACMaster = New DataTable

        dtACMaster.Rows.Clear()
        dtACMaster.Columns.Clear()
        dtACMaster = pmsFillTable("Select * from company", asCon)

        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()

        dtAdv = New DataTable
        dtAdv.TableName = "SaleTable"

        pmsLoadGrossGSTR1(asCon)

        MR_CreateColumnEWAYBILLCLIENT(dtAdv)

        ' src 0 passes True for useCusParty, and any other value passes False. All other arguments
        ' are the same in both branches.
        If src = 0 Then
            MR_EWAYBILLGSTR1CLIENT(dtAdv, p_Dt11, p_Dt22, prjname, asCon, True, dtmain2, flag, qtype)
        Else
            MR_EWAYBILLGSTR1CLIENT(dtAdv, p_Dt11, p_Dt22, prjname, asCon, False, dtmain2, flag, qtype)
        End If

        ' DataSource is cleared first because a bound DataGridView refuses direct Rows.Clear.
        ' Dropping the old columns then lets the new table's columns be generated afresh.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()


        dg.DataSource = dtAdv

        ' Under On Error Resume Next this Close is still reached when an earlier step failed.
        asCon.Close()


    End Sub

End Module
