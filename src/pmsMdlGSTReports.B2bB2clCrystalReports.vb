' Builds the B2B and B2CL GST reports from sale lines, reverse-charge purchase lines and
' credit-note lines, splits each line's tax into state, integrated, central and cess parts, and
' shows the result in a Crystal Reports viewer. Each worker routine loads the tax plan, tax plan
' structure and party tables once, then runs one UNION query whose three branches share a single
' column layout. It walks every row and writes back the tax figures that pmsCalTaxAmt returns as a
' delimited string. The line table and the company table are bound to the .rpt file by table
' position. B2CL_REPORT and B2CS_REPORT are the public entry points: each creates a connection,
' hands it to a worker routine and closes it afterwards.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Lists lines for parties that have a non-empty bstno, with each line's tax split by kind, and
    ''' opens B2B.rpt modally on the given connection.
    ''' </summary>
    Private Sub MR_B2B_REPORT(FromDate As Date, ToDate As Date, Con As OleDbConnection)
        '--------------< Start B2B Report >---------------------
        On Error Resume Next
        Dim Taxplan As New DataTable
        Dim taxplanstructure As New DataTable
        Dim Party As New DataTable
        Dim COM As New DataTable

        ' The connection string is set and the connection opened only when the connection is
        ' closed, so a connection the caller has already opened is reused as it is.
        If Con.State = ConnectionState.Closed Then
            Con.ConnectionString = pmsConnectionString
            Con.Open()
        End If
        ' These lookup tables are read once per report and passed into pmsCalTaxAmt and
        ' asFilterParty for every row, which avoids a query per line.
        Taxplan = pmsFillTable("Select * from taxplan", Con)
        taxplanstructure = pmsFillTable("select * from taxplanstructure", Con)
        Party = pmsFillTable("select * from Party", Con)
        COM = pmsFillTable("select * from Company", Con)
        ' Placeholder columns are appended to every UNION branch so each result row has empty
        ' slots for the tax breakdown that the loop below fills in. The same string goes into all
        ' three branches, which keeps the column count and order equal, as UNION requires.
        Dim TaxColumns As String = "'' as TaxType,0 as TaxPercent,0 as TaxOnAmount_Invoice, " & _
                                   "'' as IntegratedTaxStructureName, 0 as IntegratedTaxAccount,'' as IntegratedTaxAccountName, 0.0 as IntegratedTaxPercent, 0.0 as IntegratedTaxOnAmount,0.0 as IntegratedTaxAmount, " & _
                                   "'' as CentralTaxStructureName, 0 as CentralTaxAccount,'' as CentralTaxAccountName, 0.0 as CentralTaxPercent, 0.0 as CentralTaxOnAmount,0.0 as CentralTaxAmount, " & _
                                   "'' as StateTaxStructureName, 0 as StateTaxAccount,'' as StateTaxAccountName, 0.0 as StateTaxPercent, 0.0 as StateTaxOnAmount,0.0 as StateTaxAmount, " & _
                                   "'' as CessTaxStructureName, 0 as CessTaxAccount,'' as CessTaxAccountName, 0.0 as CessTaxPercent, 0.0 as CessTaxOnAmount,0.0 as CessTaxAmount"

        ' The three branches are sales, purchases flagged ReverseChargeBasis=1 (with
        ' ReverseChargeBasisAmount used as gross), and credit notes (creditno and creditdate used
        ' as invno and invdate). Dates are written as #MM/dd/yyyy# literals. The escaped slash
        ' keeps a literal slash whatever the locale's date separator is. Because party is
        ' left-joined, a line with no matching party has a null bstno, and "bstno <> ''" is then
        ' not true, so that line is dropped. UNION, unlike UNION ALL, also collapses rows that are
        ' identical in every column.
        Dim SqlStr As String = "SELECT  sale.invno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, sale.STATECODE, " & _
                               " StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " & _
                               " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity, " & _
                               " saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax, " & _
                               " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as " & _
                               " ReverseChargeBasis," & TaxColumns & " " & _
                               " FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" & _
                               " LEFT JOIN product ON saledetail.pno1 = product.pno1) " & _
                               " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON sale.STATECODE = StateMaster.StateCode) where party.bstno <>''" & _
                               " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & _
                               " Union  SELECT  Purchase.invno , Purchase.invdate, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, Purchase.STATECODE, " & _
                               " StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode, " & _
                               " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, Purchasedetail.batchno, Purchasedetail.qtybilled as quantity, " & _
                               " purchasedetail.qtyfree as freequantity, 0 as repqty, purchasedetail.taxper, purchasedetail.tax, " & _
                               " '' as orderno, Null as orderdate, purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,Purchase.ReverseChargeBasis, " & TaxColumns & " FROM ((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno)" & _
                               " LEFT JOIN product ON purchasedetail.pno1 = product.pno1) " & _
                               " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON purchase.STATECODE = StateMaster.StateCode) where party.bstno <>''" & _
                               " and purchase.ReverseChargeBasis=1 and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# Union  " & _
                               "SELECT  credit.creditno as invno , credit.creditdate as invdate  , credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                               " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " & _
                               " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " & _
                               " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax, " & _
                               " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,0 as " & _
                               " ReverseChargeBasis, " & TaxColumns & " FROM ((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" & _
                               " LEFT JOIN product ON creditdetail.pno1 = product.pno1) " & _
                               " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) where party.bstno <>''" & _
                               " and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        Dim PMSComSql As String
        PMSComSql = "select * from company"
        Dim S_Table As New DataTable
        ' Sorting by invdate, then invno, then HSNCode keeps the lines of one invoice together and
        ' in date order.
        S_Table = pmsFillTable(SqlStr & " order by invdate,invno,HSNCode", Con)
        For i As Integer = 0 To S_Table.Rows.Count - 1
            Dim Pmsfdat As String = "", Pmsdbsfrs As Double = 0
            ' The rupee discount passed to the tax calculation is the sum of discountrs and
            ' DisForNet. Purchase and credit rows carry 0 for both, so only sale rows have a rupee
            ' discount.
            Pmsdbsfrs = txcNum(S_Table.Rows(i).Item("discountrs")) + txcNum(S_Table.Rows(i).Item("DisForNet"))
            Dim TaxAmt As Double = 0
            ' Pmsfdat starts empty, and the block below reads it only when it is no longer empty
            ' after this call.
            TaxAmt = pmsCalTaxAmt(Con, S_Table.Rows(i).Item("taxper"), S_Table.Rows(i).Item("quantity"), S_Table.Rows(i).Item("rate"), S_Table.Rows(i).Item("mrp"), S_Table.Rows(i).Item("freequantity"), S_Table.Rows(i).Item("discountper"), 0, 0, 0, Pmsdbsfrs, Pmsfdat, Taxplan, taxplanstructure, "PMS", 0, Nothing)
            Dim Pmsfna As String() = Nothing
            Dim PmsfresVAr As Double = 0, PmsFRTax As Double = 0
            If Pmsfdat <> "" Then
                ' Pmsfdat holds one entry per tax component, separated by "|PMS|". Each entry
                ' holds fields separated by ";": 0 the amount taxed, 1 the percent, 2 the tax
                ' amount, 3 an account code, 4 the structure name and 5 the kind selector.
                Pmsfna = Split(Pmsfdat, "|PMS|")
                For iflag1 As Integer = 0 To Pmsfna.Length - 1
                    Dim Pmsfn1() As String = Split(Pmsfna(iflag1), ";")
                    Dim PartyName As String = ""
                    ' The account code in field 3 is turned into a name by looking it up in the
                    ' Party table. The code is read with Val, so a non-numeric field becomes 0.
                    PartyName = asFilterParty(Party, CLng(Val(Pmsfn1(3))))
                    PmsfresVAr = PmsfresVAr + Val(Pmsfn1(1))
                    ' Only the first non-zero taxed amount is kept, so the invoice-level taxable
                    ' value comes from the earliest component that has one.
                    If PmsFRTax = 0 Then PmsFRTax = Val(Pmsfn1(0))
                    ' The kind selector picks the column group: 0 is state, 1 is integrated, 2 is
                    ' central and 3 is cess. Any other value leaves the row's placeholders
                    ' unchanged. If two components have the same kind, the later one overwrites
                    ' the earlier.
                    Select Case Val(Pmsfn1(5))
                        Case 0
                            S_Table.Rows(i).Item("StateTaxStructureName") = Pmsfn1(4)
                            S_Table.Rows(i).Item("StateTaxAccount") = Val(Pmsfn1(3))
                            S_Table.Rows(i).Item("StateTaxAccountName") = PartyName
                            S_Table.Rows(i).Item("StateTaxPercent") = Val(Pmsfn1(1))
                            S_Table.Rows(i).Item("StateTaxOnAmount") = Val(Pmsfn1(0))
                            ' The tax amount is rounded to two decimals by formatting and then
                            ' reading back with Val. For example, 12.3456 becomes "12.35" and then
                            ' 12.35.
                            S_Table.Rows(i).Item("StateTaxAmount") = Val(Format(Val(Pmsfn1(2)), "#######0.00"))
                        Case 1
                            S_Table.Rows(i).Item("IntegratedTaxStructureName") = Pmsfn1(4)
                            S_Table.Rows(i).Item("IntegratedTaxAccount") = Val(Pmsfn1(3))
                            S_Table.Rows(i).Item("IntegratedTaxAccountName") = PartyName
                            S_Table.Rows(i).Item("IntegratedTaxPercent") = Val(Pmsfn1(1))
                            S_Table.Rows(i).Item("IntegratedTaxOnAmount") = Val(Pmsfn1(0))
                            S_Table.Rows(i).Item("IntegratedTaxAmount") = Val(Format(Val(Pmsfn1(2)), "#######0.00"))
                        Case 2
                            S_Table.Rows(i).Item("CentralTaxStructureName") = Pmsfn1(4)
                            S_Table.Rows(i).Item("CentralTaxAccount") = Val(Pmsfn1(3))
                            S_Table.Rows(i).Item("CentralTaxAccountName") = PartyName
                            S_Table.Rows(i).Item("CentralTaxPercent") = Val(Pmsfn1(1))
                            S_Table.Rows(i).Item("CentralTaxOnAmount") = Val(Pmsfn1(0))
                            S_Table.Rows(i).Item("CentralTaxAmount") = Val(Format(Val(Pmsfn1(2)), "#######0.00"))
                        Case 3
                            S_Table.Rows(i).Item("CessTaxStructureName") = Pmsfn1(4)
                            S_Table.Rows(i).Item("CessTaxAccount") = Val(Pmsfn1(3))
                            S_Table.Rows(i).Item("CessTaxAccountName") = PartyName
                            S_Table.Rows(i).Item("CessTaxPercent") = Val(Pmsfn1(1))
                            S_Table.Rows(i).Item("CessTaxOnAmount") = Val(Pmsfn1(0))
                            S_Table.Rows(i).Item("CessTaxAmount") = Val(Format(Val(Pmsfn1(2)), "#######0.00"))
                    End Select
                Next
                ' This is written only when pmsCalTaxAmt returned component data. Otherwise the
                ' row keeps the 0 placeholder.
                S_Table.Rows(i).Item("TaxOnAmount_Invoice") = Val(Format(PmsFRTax, "#######0.00"))
            End If
        Next
        Dim ds1 As New DataSet
        ' The adapter runs SqlStr, without the ORDER BY, and fills into the same S_Table that the
        ' loop just worked on, before the table is added to the DataSet.
        Dim da As New OleDbDataAdapter(SqlStr, Con)
        da.Fill(S_Table)
        ' The order in which tables are added matters: Tables(0) is the line table and Tables(1)
        ' the company table. The report binds its own tables by these indexes.
        ds1.Tables.Add(S_Table)
        Dim COMd1 As New DataTable
        da = New OleDbDataAdapter(PMSComSql, Con)
        da.Fill(COMd1)
        ds1.Tables.Add(COMd1)


        Dim rpt As New ReportDocument
        ' The report definition is loaded from the application's startup folder. If the file is
        ' missing, the following report calls fail and are skipped under On Error Resume Next.
        rpt.FileName = Application.StartupPath & "\B2B.rpt"
        ' The title is the two dates converted with CStr joined by " TO ", so the date text
        ' follows the current culture, not the MM/dd/yyyy form used in the query.
        rpt.SummaryInfo.ReportTitle = CStr(FromDate) & " TO " & CStr(ToDate)
        ' Report table 0 receives the line rows and report table 1 the company row. Swapping the
        ' order would bind each report table to the wrong columns.
        rpt.Database.Tables(0).SetDataSource(ds1.Tables(0))
        rpt.Database.Tables(1).SetDataSource(ds1.Tables(1))
        rpt.Refresh()
        rpt.VerifyDatabase()
        ' ShowDialog blocks until the viewer is closed, so the caller closes the connection only
        ' after the user has finished with the report.
        With pmsReportViewer
            .CrystalReportViewer1.ShowGroupTreeButton = False
            .CrystalReportViewer1.ReportSource = rpt
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
        End With
        '--------------< Stop B2B Report >----------------------
    End Sub


    '-------------------< Start GstR1 to R3 Reports >------------------------------- 
    Public Sub B2CL_REPORT(Fromdate, todate)
        ' Fromdate and todate are untyped, so they arrive as Object and are converted to Date when
        ' passed to MR_B2CL_REPORT. A value that cannot be converted makes that call fail, and the
        ' failure is skipped.
        On Error Resume Next
        Dim Con As New OleDbConnection
        ' The connection is prepared by pmsOpenConnection and then handed to the worker, which
        ' also sets the connection string and opens the connection.
        pmsOpenConnection(Con)
        MR_B2CL_REPORT(Fromdate, todate, Con)
        ' The connection is closed only after the worker returns, which is after its modal viewer
        ' has been closed.
        Con.Close()
    End Sub

    ''' <summary>
    ''' Works like MR_B2B_REPORT but keeps only unregistered parties, that is, with a null or empty
    ''' bstno, whose line gross is above 250000, and shows B2CL.rpt.
    ''' </summary>
    Private Sub MR_B2CL_REPORT(FromDate As Date, ToDate As Date, Con As OleDbConnection)
        '--------------< Start b2cl Report >---------------------
        On Error Resume Next
        Dim Taxplan As New DataTable
        Dim taxplanstructure As New DataTable
        Dim Party As New DataTable
        Dim COM As New DataTable

        ' Unlike the B2B routine, this sets the connection string and opens the connection without
        ' checking State. If the connection is already open, both statements fail, and under On
        ' Error Resume Next they are skipped, so the open connection is used as it is.
        Con.ConnectionString = pmsConnectionString
        Con.Open()

        Taxplan = pmsFillTable("Select * from taxplan", Con)
        taxplanstructure = pmsFillTable("select * from taxplanstructure", Con)
        Party = pmsFillTable("select * from Party", Con)
        COM = pmsFillTable("select * from Company", Con)
        Dim TaxColumns As String = "'' as TaxType,0 as TaxPercent,0 as TaxOnAmount_Invoice, " & _
                                   "'' as IntegratedTaxStructureName, 0 as IntegratedTaxAccount,'' as IntegratedTaxAccountName, 0.0 as IntegratedTaxPercent, 0.0 as IntegratedTaxOnAmount,0.0 as IntegratedTaxAmount, " & _
                                   "'' as CentralTaxStructureName, 0 as CentralTaxAccount,'' as CentralTaxAccountName, 0.0 as CentralTaxPercent, 0.0 as CentralTaxOnAmount,0.0 as CentralTaxAmount, " & _
                                   "'' as StateTaxStructureName, 0 as StateTaxAccount,'' as StateTaxAccountName, 0.0 as StateTaxPercent, 0.0 as StateTaxOnAmount,0.0 as StateTaxAmount, " & _
                                   "'' as CessTaxStructureName, 0 as CessTaxAccount,'' as CessTaxAccountName, 0.0 as CessTaxPercent, 0.0 as CessTaxOnAmount,0.0 as CessTaxAmount"

        ' The same three-branch union as B2B, with the party filter reversed to "bstno is null or
        ' bstno = ''". Each branch also needs a gross above 250000: sale.gross,
        ' Purchase.ReverseChargeBasisAmount or credit.gross. A gross of exactly 250000 is excluded
        ' and 250000.01 is included. Credit rows take StateCode from party rather than from the
        ' credit note.
        Dim SqlStr As String = "SELECT  sale.invno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, sale.STATECODE, " & _
                               " StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " & _
                               " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity, " & _
                               " saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax, " & _
                               " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as " & _
                               " ReverseChargeBasis," & TaxColumns & " " & _
                               " FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno)" & _
                               " LEFT JOIN product ON saledetail.pno1 = product.pno1) " & _
                               " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON sale.STATECODE = StateMaster.StateCode) where (party.bstno is null or party.bstno ='') and sale.gross > 250000" & _
                               " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" & _
                               " Union  SELECT  Purchase.invno , Purchase.invdate, Purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, Purchase.STATECODE, " & _
                               " StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode, " & _
                               " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, Purchasedetail.batchno, Purchasedetail.qtybilled as quantity, " & _
                               " purchasedetail.qtyfree as freequantity, 0 as repqty, purchasedetail.taxper, purchasedetail.tax, " & _
                               " '' as orderno, Null as orderdate, purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,Purchase.ReverseChargeBasis, " & TaxColumns & " FROM ((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno)" & _
                               " LEFT JOIN product ON purchasedetail.pno1 = product.pno1) " & _
                               " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON purchase.STATECODE = StateMaster.StateCode) where (party.bstno is null or party.bstno ='') and Purchase.ReverseChargeBasisAmount > 250000 and purchase.ReverseChargeBasis=1 and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# Union  " & _
                               "SELECT  credit.creditno as invno , credit.creditdate as invdate , credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                               " StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " & _
                               " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.quantity, " & _
                               " creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax, " & _
                               " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,0 as " & _
                               " ReverseChargeBasis, " & TaxColumns & "  FROM ((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" & _
                               " LEFT JOIN product ON creditdetail.pno1 = product.pno1) " & _
                               " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) where (party.bstno is null or party.bstno ='') and credit.gross > 250000" & _
                               " and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

        Dim PMSComSql As String
        PMSComSql = "select * from company"

        Dim S_Table As New DataTable
        ' As in B2B, rows are ordered by invdate, invno and HSNCode before the per-row tax
        ' breakdown.
        S_Table = pmsFillTable(SqlStr & " order by invdate,invno,HSNCode", Con)
        For i As Integer = 0 To S_Table.Rows.Count - 1
            Dim Pmsfdat As String = "", Pmsdbsfrs As Double = 0
            ' The rupee discount is again the sum of discountrs and DisForNet, which is non-zero
            ' only on sale rows.
            Pmsdbsfrs = txcNum(S_Table.Rows(i).Item("discountrs")) + txcNum(S_Table.Rows(i).Item("DisForNet"))
            Dim TaxAmt As Double = 0
            ' The same arguments are passed as in the B2B routine, so both reports get the same
            ' tax components for the same line.
            TaxAmt = pmsCalTaxAmt(Con, S_Table.Rows(i).Item("taxper"), S_Table.Rows(i).Item("quantity"), S_Table.Rows(i).Item("rate"), S_Table.Rows(i).Item("mrp"), S_Table.Rows(i).Item("freequantity"), S_Table.Rows(i).Item("discountper"), 0, 0, 0, Pmsdbsfrs, Pmsfdat, Taxplan, taxplanstructure, "PMS", 0, Nothing)
            Dim Pmsfna As String() = Nothing
            Dim PmsfresVAr As Double = 0, PmsFRTax As Double = 0
            ' Rows for which pmsCalTaxAmt leaves Pmsfdat empty keep every tax placeholder at its
            ' empty or zero value.
            If Pmsfdat <> "" Then
                Pmsfna = Split(Pmsfdat, "|PMS|")
                For iflag1 As Integer = 0 To Pmsfna.Length - 1
                    Dim Pmsfn1() As String = Split(Pmsfna(iflag1), ";")
                    Dim PartyName As String = ""
                    PartyName = asFilterParty(Party, CLng(Val(Pmsfn1(3))))
                    PmsfresVAr = PmsfresVAr + Val(Pmsfn1(1))
                    ' The first non-zero taxed amount among the components becomes the
                    ' invoice-level taxable value written after the loop.
                    If PmsFRTax = 0 Then PmsFRTax = Val(Pmsfn1(0))
                    ' The selector mapping is 0 state, 1 integrated, 2 central, 3 cess, matching
                    ' the B2B routine. The report relies on those column names.
                    Select Case Val(Pmsfn1(5))
                        Case 0
                            S_Table.Rows(i).Item("StateTaxStructureName") = Pmsfn1(4)
                            S_Table.Rows(i).Item("StateTaxAccount") = Val(Pmsfn1(3))
                            S_Table.Rows(i).Item("StateTaxAccountName") = PartyName
                            S_Table.Rows(i).Item("StateTaxPercent") = Val(Pmsfn1(1))
                            S_Table.Rows(i).Item("StateTaxOnAmount") = Val(Pmsfn1(0))
                            S_Table.Rows(i).Item("StateTaxAmount") = Val(Format(Val(Pmsfn1(2)), "#######0.00"))
                        Case 1
                            S_Table.Rows(i).Item("IntegratedTaxStructureName") = Pmsfn1(4)
                            S_Table.Rows(i).Item("IntegratedTaxAccount") = Val(Pmsfn1(3))
                            S_Table.Rows(i).Item("IntegratedTaxAccountName") = PartyName
                            S_Table.Rows(i).Item("IntegratedTaxPercent") = Val(Pmsfn1(1))
                            S_Table.Rows(i).Item("IntegratedTaxOnAmount") = Val(Pmsfn1(0))
                            S_Table.Rows(i).Item("IntegratedTaxAmount") = Val(Format(Val(Pmsfn1(2)), "#######0.00"))
                        Case 2
                            S_Table.Rows(i).Item("CentralTaxStructureName") = Pmsfn1(4)
                            S_Table.Rows(i).Item("CentralTaxAccount") = Val(Pmsfn1(3))
                            S_Table.Rows(i).Item("CentralTaxAccountName") = PartyName
                            S_Table.Rows(i).Item("CentralTaxPercent") = Val(Pmsfn1(1))
                            S_Table.Rows(i).Item("CentralTaxOnAmount") = Val(Pmsfn1(0))
                            S_Table.Rows(i).Item("CentralTaxAmount") = Val(Format(Val(Pmsfn1(2)), "#######0.00"))
                        Case 3
                            S_Table.Rows(i).Item("CessTaxStructureName") = Pmsfn1(4)
                            S_Table.Rows(i).Item("CessTaxAccount") = Val(Pmsfn1(3))
                            S_Table.Rows(i).Item("CessTaxAccountName") = PartyName
                            S_Table.Rows(i).Item("CessTaxPercent") = Val(Pmsfn1(1))
                            S_Table.Rows(i).Item("CessTaxOnAmount") = Val(Pmsfn1(0))
                            S_Table.Rows(i).Item("CessTaxAmount") = Val(Format(Val(Pmsfn1(2)), "#######0.00"))
                    End Select
                Next
                ' The taxable value is rounded to two decimals by the same Format-then-Val step
                ' used for each tax amount.
                S_Table.Rows(i).Item("TaxOnAmount_Invoice") = Val(Format(PmsFRTax, "#######0.00"))
            End If
        Next
        Dim ds1 As New DataSet
        ' As in B2B, SqlStr without the ORDER BY is filled into S_Table before it becomes table 0
        ' of the DataSet.
        Dim da As New OleDbDataAdapter(SqlStr, Con)
        da.Fill(S_Table)
        ds1.Tables.Add(S_Table)
        Dim COMd1 As New DataTable
        da = New OleDbDataAdapter(PMSComSql, Con)
        da.Fill(COMd1)
        ds1.Tables.Add(COMd1)


        Dim rpt As New ReportDocument
        ' The report definition is B2CL.rpt from the startup folder. Its table 0 and table 1 must
        ' match the line and company tables bound below.
        rpt.FileName = Application.StartupPath & "\B2CL.rpt"
        rpt.SummaryInfo.ReportTitle = CStr(FromDate) & " TO " & CStr(ToDate)
        ' Binding is by index: line rows to table 0 and company rows to table 1.
        rpt.Database.Tables(0).SetDataSource(ds1.Tables(0))
        rpt.Database.Tables(1).SetDataSource(ds1.Tables(1))
        rpt.Refresh()
        rpt.VerifyDatabase()
        With pmsReportViewer
            .CrystalReportViewer1.ShowGroupTreeButton = False
            .CrystalReportViewer1.ReportSource = rpt
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
        End With
        '--------------< Stop b2cl Report >----------------------
    End Sub

    ''' <summary>
    ''' The entry point for the B2CS report follows the same pattern: untyped dates, a connection
    ''' prepared by pmsOpenConnection, and errors skipped.
    ''' </summary>
    Public Sub B2CS_REPORT(Fromdate, todate)
        On Error Resume Next
        Dim Con As New OleDbConnection
        pmsOpenConnection(Con)
        ' The connection is closed after the worker returns. If opening the connection failed, the
        ' worker still runs, because On Error Resume Next skips the failure.
        MR_B2CS_REPORT(Fromdate, todate, Con)
        Con.Close()
    End Sub
End Module
