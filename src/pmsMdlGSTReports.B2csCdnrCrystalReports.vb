' Builds two tax reports from an OLE DB database and shows them in a Crystal Reports viewer. B2CS
' covers sales, reverse-charge purchases and credit notes for parties with no registration number,
' and CDNR covers credit and debit note lines. The report routine opens the connection and loads
' the tax plan, structure and party lookup tables. It runs a UNION query whose rows carry zeroed
' tax placeholder columns, asks pmsCalTaxAmt for each row's delimited tax-structure string, and
' spreads its entries into state, integrated, central and cess columns. It then binds the rows and
' the company table to a .rpt file and shows it modally. CDNR_REPORT and AT_REPORT create a
' connection, hand it to a report routine and close it afterwards.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine

Partial Module pmsMdlGSTReports

    '----------------------------------------------------------------------------------------------------------------------------------------------------------
    ' B2CS REPORT

    Private Sub MR_B2CS_REPORT(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Con As OleDbConnection)

        ' Every runtime error is skipped and the next statement runs. A failed query, an
        ' unexpected column value or a missing .rpt file therefore does not stop the routine, and
        ' later steps work with whatever state was left.
        On Error Resume Next

        Dim rsTaxPlan As New DataTable
        Dim rsStruct As New DataTable
        Dim rsParty As New DataTable
        Dim rsCompany As New DataTable
        Con.ConnectionString = pmsConnectionString
        Con.Open()
        ' The tax plan and tax plan structure tables are read once, before the row loop, and
        ' passed into pmsCalTaxAmt for every row. The party table is used to turn tax account
        ' codes into names.
        rsTaxPlan = pmsFillTable("Select * from taxplan", Con)
        rsStruct = pmsFillTable("select * from taxplanstructure", Con)
        rsParty = pmsFillTable("select * from Party", Con)
        rsCompany = pmsFillTable("select * from Company", Con)

        Dim VoucherTbl As DataTable
        ' Appended to each SELECT of the union so that every row already has the tax columns the
        ' loop writes into. Text columns start as '' and amounts as 0, so a row with no tax
        ' structure still reports zeros.
        Dim Str2 = "'' as TaxType,0 as TaxPercent,0 as TaxOnAmount_Invoice, '' as IntegratedTaxStructureName, 0 as IntegratedTaxAccount,'' as IntegratedTaxAccountName, 0.0 as IntegratedTaxPercent, 0.0 as IntegratedTaxOnAmount,0.0 as IntegratedTaxAmount, '' as CentralTaxStructureName, 0 as CentralTaxAccount,'' as CentralTaxAccountName, 0.0 as CentralTaxPercent, 0.0 as CentralTaxOnAmount,0.0 as CentralTaxAmount, '' as StateTaxStructureName, 0 as StateTaxAccount,'' as StateTaxAccountName, 0.0 as StateTaxPercent, 0.0 as StateTaxOnAmount,0.0 as StateTaxAmount, '' as CessTaxStructureName, 0 as CessTaxAccount,'' as CessTaxAccountName, 0.0 as CessTaxPercent, 0.0 as CessTaxOnAmount,0.0 as CessTaxAmount"
        Dim SQKStr As String
        ' Three SELECTs are UNIONed with identical column lists: sales, reverse-charge purchases
        ' (ReverseChargeBasis=1) and credit notes. Each keeps only parties whose bstno is null or
        ' empty and whose document amount is under 250000. Because party is LEFT JOINed, a
        ' document with no matching party has a null bstno and is included. Purchases filter on
        ' sdate but return invdate, and use ReverseChargeBasisAmount as gross. The dates are
        ' written as Access #MM/dd/yyyy# literals, with the slash escaped so the culture separator
        ' is not used. BETWEEN includes both end dates. UNION drops rows that are identical in
        ' every column.
        SQKStr = "SELECT  sale.invno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, " &
                "party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, " &
                "saledetail.batchno, saledetail.quantity,  saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax,  sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis," & Str2 &
                " FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " &
                " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON sale.STATECODE = StateMaster.StateCode) where (party.bstno is null or party.bstno ='') and sale.gross < 250000 and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" &
                " Union " &
                " SELECT  Purchase.invno , Purchase.invdate, Purchase.pcode as PartyCode, party.pname as PartyName, " &
                "party.bstno, party.STATECODE,  StateMaster.StateName, Purchase.ReverseChargeBasisAmount as gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, " &
                "Purchasedetail.batchno, Purchasedetail.qtybilled as quantity,  purchasedetail.qtyfree as freequantity, 0 as repqty, purchasedetail.taxper, purchasedetail.tax,  '' as orderno, Null as orderdate, purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp,0 as StateType, '' as RetInvno, Null as RetInvDate,Purchase.ReverseChargeBasis ," & Str2 &
                " FROM ((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1) " &
                " LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON purchase.STATECODE = StateMaster.StateCode) where (party.bstno is null or party.bstno ='') and Purchase.ReverseChargeBasisAmount < 250000 and purchase.ReverseChargeBasis=1 and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#" &
                " Union " &
                " SELECT  credit.creditno as invno , credit.creditdate as invdate  , credit.pcode as PartyCode, party.pname as PartyName, " &
                "party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, " &
                "creditdetail.batchno, creditdetail.quantity,  creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,  '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,0 as  ReverseChargeBasis," & Str2 &
                " FROM ((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
                " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) where (party.bstno is null or party.bstno ='') and credit.gross < 250000 and credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        Dim DetailStr As String
        DetailStr = "select * from company"

        VoucherTbl = New DataTable()

        ' ORDER BY applies to the whole union, so rows come out by date, then document number,
        ' then HSN code.
        VoucherTbl = pmsFillTable(SQKStr & " order by invdate,invno,HSNCode", Con)
        Dim I As Integer
        For I = 0 To VoucherTbl.Rows.Count - 1
            Dim isStructure As String
            isStructure = ""
            Dim cGross As Double
            cGross = 0
            ' For sales rows, discountrs and DisForNet come from saledetail. For purchase and
            ' credit rows, both are literal 0 in the query, so cGross is 0 there.
            cGross = txcNum(VoucherTbl.Rows(I).Item("discountrs")) + txcNum(VoucherTbl.Rows(I).Item("DisForNet"))
            Dim TaxAmtOnInvoice As Double
            ' The row's rate, quantities, discount and cGross go in with the lookup tables. The
            ' loop below relies only on isStructure being filled with the row's tax breakdown
            ' afterwards.
            TaxAmtOnInvoice = pmsCalTaxAmt(Con, VoucherTbl.Rows(I).Item("taxper"), VoucherTbl.Rows(I).Item("quantity"), VoucherTbl.Rows(I).Item("rate"), VoucherTbl.Rows(I).Item("mrp"), VoucherTbl.Rows(I).Item("freequantity"), VoucherTbl.Rows(I).Item("discountper"), 0, 0, 0, cGross, isStructure, rsTaxPlan, rsStruct, "PMS", 0, Nothing)
            Dim pmsTG As Double
            pmsTG = 0
            Dim TaxOnAmount_Invoice As Double
            pmsTG = 0
            TaxOnAmount_Invoice = 0
            ' When isStructure comes back empty, the row keeps the zero placeholders from Str2,
            ' and TaxOnAmount_Invoice stays 0.
            If isStructure <> "" Then
                Dim TaxStr() As String
                ' Entries are separated by "|PMS|", and each entry holds ';'-separated fields. The
                ' code reads them as 0 = amount taxed, 1 = percent, 2 = tax amount, 3 = account
                ' code, 4 = structure name and 5 = tax kind. For example, "1000;9;90.456;45;X;0"
                ' fills the state columns with base 1000, 9 percent, amount 90.46, account 45 and
                ' structure X.
                TaxStr = Split(isStructure, "|PMS|")
                Dim iTax As Integer
                For iTax = 0 To TaxStr.Length - 1
                    Dim ItemTax() As String
                    ItemTax = Split(TaxStr(iTax), ";")
                    Dim PartyDetail As String = ""
                    ' The account code in field 3 is looked up in the party table, and the result
                    ' is stored as the tax account name of whichever tax kind this entry fills.
                    PartyDetail = asFilterParty(rsParty, Val(ItemTax(3)))
                    pmsTG = pmsTG + Val(ItemTax(1))
                    ' Only the first entry with a nonzero taxed amount sets the invoice-level
                    ' base. Later entries, usually on the same base, do not overwrite it.
                    If TaxOnAmount_Invoice = 0 Then
                        TaxOnAmount_Invoice = Val(ItemTax(0))
                    End If
                    ' Field 5 picks the column group: 0 state, 1 integrated, 2 central, 3 cess. An
                    ' entry with any other value is ignored. A second entry of the same kind
                    ' overwrites the first.
                    If Val(ItemTax(5)) = 0 Then
                        'StateTax
                        VoucherTbl.Rows(I).Item("StateTaxStructureName") = ItemTax(4)
                        VoucherTbl.Rows(I).Item("StateTaxAccount") = Val(ItemTax(3))
                        VoucherTbl.Rows(I).Item("StateTaxAccountName") = PartyDetail
                        VoucherTbl.Rows(I).Item("StateTaxPercent") = Val(ItemTax(1))
                        VoucherTbl.Rows(I).Item("StateTaxOnAmount") = Val(ItemTax(0))
                        ' Format then Val rounds the tax amount to two decimals, so 90.456 becomes
                        ' the string "90.46" and then the number 90.46.
                        VoucherTbl.Rows(I).Item("StateTaxAmount") = Val(Format(Val(ItemTax(2)), "#######0.00"))


                    ElseIf Val(ItemTax(5)) = 1 Then

                        'IntegratedTax
                        VoucherTbl.Rows(I).Item("IntegratedTaxStructureName") = ItemTax(4)
                        VoucherTbl.Rows(I).Item("IntegratedTaxAccount") = Val(ItemTax(3))
                        VoucherTbl.Rows(I).Item("IntegratedTaxAccountName") = PartyDetail
                        VoucherTbl.Rows(I).Item("IntegratedTaxPercent") = Val(ItemTax(1))
                        VoucherTbl.Rows(I).Item("IntegratedTaxOnAmount") = Val(ItemTax(0))
                        VoucherTbl.Rows(I).Item("IntegratedTaxAmount") = Val(Format(Val(ItemTax(2)), "#######0.00"))

                    ElseIf Val(ItemTax(5)) = 2 Then

                        'CentralTax
                        VoucherTbl.Rows(I).Item("CentralTaxStructureName") = ItemTax(4)
                        VoucherTbl.Rows(I).Item("CentralTaxAccount") = Val(ItemTax(3))
                        VoucherTbl.Rows(I).Item("CentralTaxAccountName") = PartyDetail
                        VoucherTbl.Rows(I).Item("CentralTaxPercent") = Val(ItemTax(1))
                        VoucherTbl.Rows(I).Item("CentralTaxOnAmount") = Val(ItemTax(0))
                        VoucherTbl.Rows(I).Item("CentralTaxAmount") = Val(Format(Val(ItemTax(2)), "#######0.00"))

                    ElseIf Val(ItemTax(5)) = 3 Then

                        ' CessTax
                        VoucherTbl.Rows(I).Item("CessTaxStructureName") = ItemTax(4)
                        VoucherTbl.Rows(I).Item("CessTaxAccount") = Val(ItemTax(3))
                        VoucherTbl.Rows(I).Item("CessTaxAccountName") = PartyDetail
                        VoucherTbl.Rows(I).Item("CessTaxPercent") = Val(ItemTax(1))
                        VoucherTbl.Rows(I).Item("CessTaxOnAmount") = Val(ItemTax(0))
                        VoucherTbl.Rows(I).Item("CessTaxAmount") = Val(Format(Val(ItemTax(2)), "#######0.00"))

                    End If
                Next
                ' Written only for rows that had a structure, again rounded to two decimals.
                VoucherTbl.Rows(I).Item("TaxOnAmount_Invoice") = Val(Format(TaxOnAmount_Invoice, "#######0.00"))
            End If
        Next
        ' Table 0 of the DataSet is the voucher table and table 1 is the company table. The report
        ' binds its tables by these positions below.
        Dim oDS As New DataSet
        Dim oDA As OleDbDataAdapter
        oDA = New OleDbDataAdapter(SQKStr, Con)
        ' Runs the union again, without ORDER BY, through a data adapter into the same DataTable
        ' that the loop filled.
        oDA.Fill(VoucherTbl)
        oDS.Tables.Add(VoucherTbl)

        ' The company rows go into the second report table.
        Dim CompanyTbl As DataTable
        CompanyTbl = New DataTable()
        oDA = New OleDbDataAdapter(DetailStr, Con)
        oDA.Fill(CompanyTbl)
        oDS.Tables.Add(CompanyTbl)


        Dim oRpt As New ReportDocument

        ' The report layout is loaded from B2CS.rpt in the application's startup folder.
        oRpt.FileName = Application.StartupPath & "\B2CS.rpt"
        ' The title is the two dates joined by " TO ", using the default Date-to-String
        ' conversion.
        oRpt.SummaryInfo.ReportTitle = FromDate & " TO " & ToDate

        ' Report tables 0 and 1 receive the voucher and company tables by position. Swapping the
        ' order in which the tables were added to oDS would swap the report's data.
        oRpt.Database.Tables(0).SetDataSource(oDS.Tables(0))
        oRpt.Database.Tables(1).SetDataSource(oDS.Tables(1))

        ' Refresh and VerifyDatabase run after the data sources are set, so the report reads the
        ' bound DataTables.
        oRpt.Refresh()

        oRpt.VerifyDatabase()

        ' ShowDialog is modal, so this routine returns only after the user closes the viewer.
        With pmsReportViewer
            .CrystalReportViewer1.ShowGroupTreeButton = False
            .CrystalReportViewer1.ReportSource = oRpt
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
        End With

    End Sub

    '----------------------------------------------------------------------------------------------------------------------------------------------------------
    ' CDNR REPORT
    Public Sub CDNR_REPORT(ByVal Fromdate, ByVal todate)
        On Error Resume Next
        Dim Con As OleDbConnection
        Con = New OleDbConnection
        pmsOpenConnection(Con)
        MR_CDNR_REPORT(Fromdate, todate, Con)
        Con.Close()
    End Sub
    ''' <summary>
    ''' Follows the same steps as MR_B2CS_REPORT, with a different query and report file.
    ''' </summary>
    Private Sub MR_CDNR_REPORT(ByVal FromDate As Date, ByVal ToDate As Date, ByVal Con As OleDbConnection)

        ' As in the B2CS routine, any failing statement is skipped rather than ending the report.
        On Error Resume Next

        Dim rsTaxPlan As New DataTable
        Dim rsStruct As New DataTable
        Dim rsParty As New DataTable
        Dim rsCompany As New DataTable
        Con.ConnectionString = pmsConnectionString
        Con.Open()
        rsTaxPlan = pmsFillTable("Select * from taxplan", Con)
        rsStruct = pmsFillTable("select * from taxplanstructure", Con)
        rsParty = pmsFillTable("select * from Party", Con)
        rsCompany = pmsFillTable("select * from Company", Con)

        Dim VoucherTbl As DataTable
        Dim Str2 = "'' as TaxType,0 as TaxPercent,0 as TaxOnAmount_Invoice, '' as IntegratedTaxStructureName, 0 as IntegratedTaxAccount,'' as IntegratedTaxAccountName, 0.0 as IntegratedTaxPercent, 0.0 as IntegratedTaxOnAmount,0.0 as IntegratedTaxAmount, '' as CentralTaxStructureName, 0 as CentralTaxAccount,'' as CentralTaxAccountName, 0.0 as CentralTaxPercent, 0.0 as CentralTaxOnAmount,0.0 as CentralTaxAmount, '' as StateTaxStructureName, 0 as StateTaxAccount,'' as StateTaxAccountName, 0.0 as StateTaxPercent, 0.0 as StateTaxOnAmount,0.0 as StateTaxAmount, '' as CessTaxStructureName, 0 as CessTaxAccount,'' as CessTaxAccountName, 0.0 as CessTaxPercent, 0.0 as CessTaxOnAmount,0.0 as CessTaxAmount"
        Dim SQKStr As String
        ' Credit note lines (doctype 'C') are UNIONed with debit note lines (doctype 'D'). The
        ' debit tables use the creditno and creditdate column names. Unlike B2CS, the only filter
        ' is the date range, so every party and amount is included. Both parts also return status
        ' and amount, and join StateMaster on the party's state code. discountrs and DisForNet are
        ' literal 0 in both SELECTs.
        SQKStr = " SELECT   'C' as doctype,creditdetail.status,credit.creditno as invno , credit.creditdate as invdate  , credit.pcode as PartyCode, party.pname as PartyName, " &
                "party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, " &
                "creditdetail.batchno, creditdetail.quantity,  creditdetail.quantityfree as freequantity, creditdetail.qtyrepl as repqty, creditdetail.taxtype as taxper, creditdetail.taxamount as tax,creditdetail.amount, " &
                " '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.mrp,0 as StateType," &
                " creditdetail.RetInvno, creditdetail.RetInvDate,0 as  ReverseChargeBasis, " & Str2 &
                " FROM ((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " &
                " LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) where " &
                " credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " &
                " union " &
                " SELECT   'D' as doctype,debitdetail.status,debit.creditno as invno , debit.creditdate as invdate  , debit.pcode as PartyCode, party.pname as PartyName, " &
                "party.bstno, party.STATECODE,  StateMaster.StateName, debit.gross, debitdetail.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, " &
                "debitdetail.batchno, debitdetail.quantity,  debitdetail.quantityfree as freequantity, 0 as repqty, debitdetail.taxtype as taxper, debitdetail.taxamount as tax,debitdetail.amount, " &
                " '' as orderno, Null as orderdate, debitdetail.discountper, 0 as discountrs, 0 as DisForNet, debitdetail.rate1 as rate, debitdetail.mrp,0 as StateType," &
                " debitdetail.RetInvno, debitdetail.RetInvDate,0 as  ReverseChargeBasis,  " & Str2 &
                " FROM ((((debit LEFT JOIN debitdetail ON debit.creditno = debitdetail.creditno) LEFT JOIN product ON debitdetail.pno1 = product.pno1) " &
                " LEFT JOIN party ON debit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) where " &
                " debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

        Dim DetailStr As String
        DetailStr = "select * from company"

        VoucherTbl = New DataTable()

        ' Sorted by date, note number and HSN code before the tax columns are filled.
        VoucherTbl = pmsFillTable(SQKStr & " order by invdate,invno,HSNCode", Con)
        Dim I As Integer
        For I = 0 To VoucherTbl.Rows.Count - 1
            Dim isStructure As String
            isStructure = ""
            Dim cGross As Double
            cGross = 0
            ' Both columns are the literal 0 from the query, so cGross is 0 + 0 = 0 for every row
            ' here. This line adds them directly, without txcNum.
            cGross = VoucherTbl.Rows(I).Item("discountrs") + VoucherTbl.Rows(I).Item("DisForNet")
            Dim TaxAmtOnInvoice As Double
            ' The inputs and the use of the returned isStructure string are the same as in the
            ' B2CS loop.
            TaxAmtOnInvoice = pmsCalTaxAmt(Con, VoucherTbl.Rows(I).Item("taxper"), VoucherTbl.Rows(I).Item("quantity"), VoucherTbl.Rows(I).Item("rate"), VoucherTbl.Rows(I).Item("mrp"), VoucherTbl.Rows(I).Item("freequantity"), VoucherTbl.Rows(I).Item("discountper"), 0, 0, 0, cGross, isStructure, rsTaxPlan, rsStruct, "PMS", 0, Nothing)
            Dim pmsTG As Double
            pmsTG = 0
            Dim TaxOnAmount_Invoice As Double
            pmsTG = 0
            TaxOnAmount_Invoice = 0
            If isStructure <> "" Then
                Dim TaxStr() As String
                ' Uses the same "|PMS|" and ';' entry format, with field 5 selecting state,
                ' integrated, central or cess columns.
                TaxStr = Split(isStructure, "|PMS|")
                Dim iTax As Integer
                For iTax = 0 To TaxStr.Length - 1
                    Dim ItemTax() As String
                    ItemTax = Split(TaxStr(iTax), ";")
                    Dim PartyDetail As String = ""
                    PartyDetail = asFilterParty(rsParty, Val(ItemTax(3)))
                    pmsTG = pmsTG + Val(ItemTax(1))
                    ' The first nonzero taxed amount becomes the row's TaxOnAmount_Invoice.
                    If TaxOnAmount_Invoice = 0 Then
                        TaxOnAmount_Invoice = Val(ItemTax(0))
                    End If
                    If Val(ItemTax(5)) = 0 Then
                        'StateTax
                        VoucherTbl.Rows(I).Item("StateTaxStructureName") = ItemTax(4)
                        VoucherTbl.Rows(I).Item("StateTaxAccount") = Val(ItemTax(3))
                        VoucherTbl.Rows(I).Item("StateTaxAccountName") = PartyDetail
                        VoucherTbl.Rows(I).Item("StateTaxPercent") = Val(ItemTax(1))
                        VoucherTbl.Rows(I).Item("StateTaxOnAmount") = Val(ItemTax(0))
                        ' Rounded to two decimals through Format and Val, for example 12.345
                        ' becomes 12.35.
                        VoucherTbl.Rows(I).Item("StateTaxAmount") = Val(Format(Val(ItemTax(2)), "#######0.00"))


                    ElseIf Val(ItemTax(5)) = 1 Then

                        'IntegratedTax
                        VoucherTbl.Rows(I).Item("IntegratedTaxStructureName") = ItemTax(4)
                        VoucherTbl.Rows(I).Item("IntegratedTaxAccount") = Val(ItemTax(3))
                        VoucherTbl.Rows(I).Item("IntegratedTaxAccountName") = PartyDetail
                        VoucherTbl.Rows(I).Item("IntegratedTaxPercent") = Val(ItemTax(1))
                        VoucherTbl.Rows(I).Item("IntegratedTaxOnAmount") = Val(ItemTax(0))
                        VoucherTbl.Rows(I).Item("IntegratedTaxAmount") = Val(Format(Val(ItemTax(2)), "#######0.00"))

                    ElseIf Val(ItemTax(5)) = 2 Then

                        'CentralTax
                        VoucherTbl.Rows(I).Item("CentralTaxStructureName") = ItemTax(4)
                        VoucherTbl.Rows(I).Item("CentralTaxAccount") = Val(ItemTax(3))
                        VoucherTbl.Rows(I).Item("CentralTaxAccountName") = PartyDetail
                        VoucherTbl.Rows(I).Item("CentralTaxPercent") = Val(ItemTax(1))
                        VoucherTbl.Rows(I).Item("CentralTaxOnAmount") = Val(ItemTax(0))
                        VoucherTbl.Rows(I).Item("CentralTaxAmount") = Val(Format(Val(ItemTax(2)), "#######0.00"))

                    ElseIf Val(ItemTax(5)) = 3 Then

                        ' CessTax
                        VoucherTbl.Rows(I).Item("CessTaxStructureName") = ItemTax(4)
                        VoucherTbl.Rows(I).Item("CessTaxAccount") = Val(ItemTax(3))
                        VoucherTbl.Rows(I).Item("CessTaxAccountName") = PartyDetail
                        VoucherTbl.Rows(I).Item("CessTaxPercent") = Val(ItemTax(1))
                        VoucherTbl.Rows(I).Item("CessTaxOnAmount") = Val(ItemTax(0))
                        VoucherTbl.Rows(I).Item("CessTaxAmount") = Val(Format(Val(ItemTax(2)), "#######0.00"))

                    End If
                Next
                VoucherTbl.Rows(I).Item("TaxOnAmount_Invoice") = Val(Format(TaxOnAmount_Invoice, "#######0.00"))
            End If
        Next
        Dim oDS As New DataSet
        Dim oDA As OleDbDataAdapter
        oDA = New OleDbDataAdapter(SQKStr, Con)
        ' Fills the sorted, tax-filled table again through a data adapter using the query without
        ' ORDER BY.
        oDA.Fill(VoucherTbl)
        oDS.Tables.Add(VoucherTbl)

        Dim CompanyTbl As DataTable
        CompanyTbl = New DataTable()
        oDA = New OleDbDataAdapter(DetailStr, Con)
        oDA.Fill(CompanyTbl)
        oDS.Tables.Add(CompanyTbl)


        Dim oRpt As New ReportDocument

        ' The layout is read from CDNR.rpt in the startup folder, and the tables are bound by
        ' position, vouchers first and company second.
        oRpt.FileName = Application.StartupPath & "\CDNR.rpt"
        oRpt.SummaryInfo.ReportTitle = FromDate & " TO " & ToDate

        oRpt.Database.Tables(0).SetDataSource(oDS.Tables(0))
        oRpt.Database.Tables(1).SetDataSource(oDS.Tables(1))

        oRpt.Refresh()

        oRpt.VerifyDatabase()

        With pmsReportViewer
            .CrystalReportViewer1.ShowGroupTreeButton = False
            .CrystalReportViewer1.ReportSource = oRpt
            .CrystalReportViewer1.Zoom(75)
            ' Modal, so CDNR_REPORT closes the connection only after this window is dismissed.
            .ShowDialog()
        End With

    End Sub

    ''' <summary>
    ''' Creates a connection, passes it to MR_AT_REPORT and closes it when that call returns, with
    ''' errors suppressed by On Error Resume Next.
    ''' </summary>
    Public Sub AT_REPORT(ByVal Fromdate, ByVal todate)
        On Error Resume Next
        Dim Con As OleDbConnection
        Con = New OleDbConnection
        pmsOpenConnection(Con)
        MR_AT_REPORT(Fromdate, todate, Con)
        Con.Close()
    End Sub

End Module
