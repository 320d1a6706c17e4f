' Builds GST return reports as DataTables and binds them to a DataGridView: an export summary and
' a GSTR6 table, both taken from advance-tax adjustments linked to sales, plus a B2B grid and a
' sale-rate helper. Each public entry point opens one OleDb connection, reads the company row and
' calls pmsLoadGrossGSTR1. It then builds the table's columns, and for the export summary three
' heading rows, then fills data rows from a joined query and binds and styles the grid. The fill
' routines parse a tax breakdown string from pmsCalTaxAmt into fixed column indexes, so the column
' builders must run first. The query window comes from P_Dt1 and P_Dt2, and every routine uses On
' Error Resume Next, so a failing statement is skipped rather than stopping the report.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds five columns, and only the first has a title. The other four are added with empty
    ''' names, which the DataTable replaces with default names such as Column1, so the adds do not
    ''' clash.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR122(ByVal dtAdv As DataTable)
        On Error Resume Next
        ' Report are as Follows
        dtAdv.Columns.Add(New DataColumn("Summary of documents issued during the tax period (13) ", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Appends three rows that serve as headings inside the data. Row 0 labels the totals in
    ''' columns 3 and 4, row 1 holds only empty strings, and row 2 names every column. It needs at
    ''' least five columns and must run while the table is still empty so these rows sit at indexes
    ''' 0 to 2.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR12(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim rows As DataRow = Nothing
        ' Report are as Follows
        For K = 0 To 2
            ' Rows are added first and filled by index in the next loop; the indexes 0–2 assume no
            ' rows existed before this call.
            rows = dtAdv.NewRow
            dtAdv.Rows.Add(rows)
        Next

        For k = 0 To 2
            If (k = 2) Then
                dtAdv.Rows(k)(0) = "Nature  of Document"
                dtAdv.Rows(k)(1) = "Sr. No. From"
                dtAdv.Rows(k)(2) = "Sr. No. To"
                dtAdv.Rows(k)(3) = "Total Number"
                dtAdv.Rows(k)(4) = "Cancelled"
            Else
                If k = 0 Then
                    dtAdv.Rows(k)(0) = ""
                    dtAdv.Rows(k)(1) = ""
                    dtAdv.Rows(k)(2) = ""
                    dtAdv.Rows(k)(3) = "Total Number"
                    dtAdv.Rows(k)(4) = "Total Cancelled"

                Else
                    dtAdv.Rows(k)(0) = ""
                    dtAdv.Rows(k)(1) = ""
                    dtAdv.Rows(k)(2) = ""
                    dtAdv.Rows(k)(3) = ""
                    dtAdv.Rows(k)(4) = ""
                End If
            End If
        Next

        rows = Nothing
    End Sub
    ''' <summary>
    ''' Builds the export summary grid. The result is a nine-column table whose first three rows are
    ''' headings, followed by one row per line returned by the advance-tax query. The table is then
    ''' bound to dg and styled.
    ''' </summary>
    Public Sub MR_EXPORT(ByVal dg As DataGridView)
        On Error Resume Next
        Dim dtRateDiff As New DataTable
        Dim dtNewRateDiff As New DataTable
        Dim dtsale As New DataTable
        Dim dtSaleR As New DataTable
        Dim asCon As New OleDbConnection
        ' All queries below share this one connection, which stays open until the Close at the end
        ' of the method.
        pmsOpenConnection(asCon)
        dtRateDiff = New DataTable
        dtNewRateDiff = New DataTable
        dtsale = New DataTable
        dtSaleR = New DataTable
        Dim dtComp As New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        dtComp = pmsFillTable("Select * from company", asCon)
        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()


        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        pmsLoadGrossGSTR1(asCon)
        ' The columns must exist before MR_CreateColumnForEXPP writes rows 0–2 by index, and both
        ' must run before the fill so the data rows follow the heading rows.
        MR_CreateColumnForEXP(dtMain)
        MR_CreateColumnForEXPP(dtMain)
        ' The year range passed here is replaced inside the fill by P_Dt1 and P_Dt2. Reading
        ' Rows(0) needs a company row; without one the whole call is skipped under Resume Next and
        ' only the heading rows remain.
        MR_PrepairDataTableWithqueryGSTREXP(dtMain, dtComp.Rows(0)("yearfrom"), dtComp.Rows(0)("yearto"), asCon)

        ' The grid is unbound first because a bound grid's rows cannot be cleared directly. Its
        ' old columns are then removed so binding generates columns for the new table.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain


        ' Headers 1–8 are blanked because the visible headings are rows 0–2 of the table; column 0
        ' keeps its title.
        If dg.Columns.Count > 0 Then

            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(5).HeaderText = ""
            dg.Columns(6).HeaderText = ""
            dg.Columns(7).HeaderText = ""
            dg.Columns(8).HeaderText = ""
            dg.Columns(0).Width = 130
            dg.Columns(8).Width = 110


        End If
        ' Row 2 is the heading row, and cells 3, 7 and 8 hold the Invoice Value, Rate and Taxable
        ' Value titles. The Count check only covers an empty grid; with fewer than three rows the
        ' Rows(2) access errors and is skipped.
        If dg.Rows.Count > 0 Then
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleRight

        End If
        ' Because errors resume at the next statement, this Close still runs when an earlier step
        ' failed.
        asCon.Close()
    End Sub
    ''' <summary>
    ''' Fills dtMain from the advance-tax query. Each distinct joined sale-detail line gives one
    ''' row, so an invoice with several product lines appears several times with the same number.
    ''' Column 0 is never set here, so Export Type stays empty on data rows.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTREXP(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        On Error Resume Next
        Dim dtTaxPlan As New DataTable
        Dim dtTaxDetail As New DataTable
        Dim dtSaleDetailTemp As New DataTable
        Dim dtMoney As New DataTable

        Dim dr As DataRow
        Dim dtSale As New DataTable
        Dim dtSaleReturn As New DataTable
        Dim dtPayment As New DataTable
        Dim dtReceipt As New DataTable
        Dim dtAdvtaxP As New DataTable
        Dim dtAdvtaxR As New DataTable
        Dim i As Integer

        Dim dtTpMain As New DataTable
        Dim dtTpdMain As New DataTable
        Dim dtPty As New DataTable
        Dim dtCom As New DataTable
        Dim sqlStr As String
        ' The tax plan tables are read once and passed to pmsCalTaxAmt for every line instead of
        ' being queried per line; dtPty is the lookup table handed to asFilterParty.
        dtTpMain = pmsFillTable("Select * from taxplan", asCon)
        dtTpdMain = pmsFillTable("select * from taxplanstructure", asCon)
        dtPty = pmsFillTable("select * from Party", asCon)
        dtCom = pmsFillTable("select * from Company", asCon)
        Dim strtable As String
        strtable = ""
        ' The incoming arguments are overwritten unconditionally, so the query window comes from
        ' P_Dt1 and P_Dt2 and never from the caller's values.
        FromDate = P_Dt1
        ToDate = P_Dt2

        ' The joins start from advancetax, but the WHERE tests on adjustvalue.type and
        ' [money].mdate reject rows where those tables found no match, since a comparison with
        ' NULL is not true. Dates are written month-first between # marks. The escaped slashes
        ' keep a literal '/' whatever the machine's date separator is.
        strtable = "SELECT distinct  sale.invno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, sale.STATECODE,     StateMaster.StateName, sale.gross, product.pno1 as ProductCode,    product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity,  saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax,     sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType,   [money].mno,[money].mdate   FROM (((((((advancetax left join [money] on (advancetax.mno=[money].mno and advancetax.invtype=[money].type))left join adjustvalue on [money].mno=adjustvalue.tono)left   join  sale on adjustvalue.fromno=sale.invno )LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)    LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON sale.STATECODE = StateMaster.StateCode)   where adjustvalue.type=11 and [money].mdate   between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

        Dim dttemp As DataTable
        ' Ordering by date and then number keeps the lines of one invoice next to each other.
        dttemp = pmsFillTable(strtable & " order by sale.invdate,sale.invno", asCon)

        Dim counter As Integer

        For counter = 0 To dttemp.Rows.Count - 1
            dr = dtMain.NewRow
            ' The row is added before its cells are set; dr is the same object, so the later
            ' assignments still appear in the table. Data rows start at index 3, after the heading
            ' rows.
            dtMain.Rows.Add(dr)
            dr(1) = dttemp.Rows(counter)("InvNo")
            ' The invoice date is shown day-first.
            dr(2) = Format(CDate(dttemp.Rows(counter)("InvDate")), "dd/MM/yyyy")

            ' The pattern forces two decimals and at least one integer digit: 1234.5 becomes
            ' '1234.50' and 0 becomes '0.00'.
            dr(3) = Format(dttemp.Rows(counter)("gross"), "#######0.00")
            Dim StrTax As String = ""
            Dim TaxableValue As Double = 0
            TaxableValue = txcNum(dttemp.Rows(counter)("discountrs")) + txcNum(dttemp.Rows(counter)("DisForNet"))
            Dim Pramt As Double = 0
            ' The discount sum from the line above is passed as the tenth argument along with the
            ' line's tax percent, quantity, rate, mrp, free quantity and discount percent. The
            ' breakdown used below is read back from StrTax, not from the return value.
            Pramt = pmsCalTaxAmt(asCon, dttemp.Rows(counter)("taxper"), dttemp.Rows(counter)("quantity"), dttemp.Rows(counter)("rate"), dttemp.Rows(counter)("mrp"), dttemp.Rows(counter)("freequantity"), dttemp.Rows(counter)("discountper"), 0, 0, 0, +TaxableValue, StrTax, dtTpMain, dtTpdMain, "PMS")
            Dim StTaxPer As Double = 0
            Dim StTaxAmt As Double = 0

            ' StrTax is read after the call. When it is empty, the row keeps only columns 1–3 and
            ' the tax columns stay blank.
            If (StrTax <> "") Then
                Dim spCalc() As String
                ' Segments are split on '|PMS|' and each one on ';', then read by position. For
                ' example, '12;60;500;7;;1' gives field 0 = 12, field 1 = 60 and field 5 = 1, so
                ' dr(7) = 60 and dr(8) = '12.00'.
                spCalc = Split(StrTax, "|PMS|")
                For Tr = 0 To spCalc.Length - 1
                    Dim spCalcSp() As String
                    spCalcSp = Split(spCalc(Tr), ";")
                    Dim cParty As String = ""
                    cParty = asFilterParty(dtPty, Val(spCalcSp(3)))

                    ' Val gives 0 for text with no leading number, so a blank or non-numeric field
                    ' counts as 0. For field 5 that makes a blank selector act as code 0.
                    StTaxAmt += Val(spCalcSp(1))
                    ' StTaxPer keeps field 0 from the first segment where it is non-zero, while
                    ' StTaxAmt sums field 1 over all segments.
                    If (StTaxPer = 0) Then
                        StTaxPer = Val(spCalcSp(0))
                    End If
                    ' Field 5 picks the column pair: 0 fills 11–12, 1 (IGST) fills 7–8 with its rate
                    ' and taxable value, 2 fills 9–10 and 3 fills 13–14. Any other value writes
                    ' nothing. A later segment with the same code overwrites an earlier one instead of
                    ' adding to it.
                    If (Val(spCalcSp(5)) = 0) Then
                        dr(11) = Val(spCalcSp(1))
                        dr(12) = Format(Val(spCalcSp(2)), "#######0.00")

                    ElseIf (Val(spCalcSp(5)) = 1) Then
                        dr(7) = Val(spCalcSp(1))
                        dr(8) = Format(Val(spCalcSp(0)), "#######0.00")
                    ElseIf (Val(spCalcSp(5)) = 2) Then

                        dr(9) = Val(spCalcSp(1))
                        dr(10) = Format(Val(spCalcSp(2)), "#######0.00")
                    ElseIf (Val(spCalcSp(5)) = 3) Then

                        dr(13) = Val(spCalcSp(1))
                        dr(14) = Format(Val(spCalcSp(2)), "#######0.00")
                    End If

                Next
            End If

        Next
    End Sub

    ''' <summary>
    ''' Creates the nine columns of the export summary. Only column 0 is titled, and the other eight
    ''' get default names from the DataTable. MR_EXPORT blanks their grid headers, so rows 0–2 serve
    ''' as the visible headings.
    ''' </summary>
    Private Sub MR_CreateColumnForEXP(ByVal dtAdv As DataTable)

        On Error Resume Next
        ' Report are as Follows
        dtAdv.Columns.Add(New DataColumn("Summary For EXP(6)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Writes the same three-row heading pattern for nine columns: row 0 labels the totals, row 1
    ''' is all empty and row 2 names each column. Writing index 8 requires the columns from
    ''' MR_CreateColumnForEXP to exist already.
    ''' </summary>
    Private Sub MR_CreateColumnForEXPP(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim rows As DataRow = Nothing
        ' Report are as Follows
        For K = 0 To 2
            ' The loops below index rows 0–2 directly, which holds only if the table had no rows
            ' before this call.
            rows = dtAdv.NewRow
            dtAdv.Rows.Add(rows)
        Next

        For k = 0 To 2
            If (k = 2) Then
                dtAdv.Rows(k)(0) = "Export Type"
                dtAdv.Rows(k)(1) = "Invoice Number"
                dtAdv.Rows(k)(2) = "Invoice date"
                dtAdv.Rows(k)(3) = "Invoice Value"
                dtAdv.Rows(k)(4) = "Port Code"
                dtAdv.Rows(k)(5) = "Shipping Bill Number"
                dtAdv.Rows(k)(6) = "Shipping Bill Date"
                dtAdv.Rows(k)(7) = "Rate"
                dtAdv.Rows(k)(8) = "Taxable Value"
            Else
                If k = 0 Then
                    dtAdv.Rows(k)(0) = ""
                    dtAdv.Rows(k)(1) = "No. of Invoices"
                    dtAdv.Rows(k)(2) = ""
                    dtAdv.Rows(k)(3) = "Total Invoice Value"
                    dtAdv.Rows(k)(4) = ""
                    dtAdv.Rows(k)(5) = "No. of Shipping Bill"
                    dtAdv.Rows(k)(6) = ""
                    dtAdv.Rows(k)(7) = ""
                    dtAdv.Rows(k)(8) = "Total Taxable Value"
                Else
                    dtAdv.Rows(k)(0) = ""
                    dtAdv.Rows(k)(1) = ""
                    dtAdv.Rows(k)(2) = ""
                    dtAdv.Rows(k)(3) = ""
                    dtAdv.Rows(k)(4) = ""
                    dtAdv.Rows(k)(5) = ""
                    dtAdv.Rows(k)(6) = ""
                    dtAdv.Rows(k)(7) = ""
                    dtAdv.Rows(k)(8) = ""
                End If
            End If
        Next

        rows = Nothing
    End Sub
    ''' <summary>
    ''' Builds the GSTR6 grid. Its columns carry real names, so no heading rows are inserted and
    ''' data starts at row 0.
    ''' </summary>
    Public Sub MR_GST6(ByVal dg As DataGridView)
        On Error Resume Next
        Dim dtRateDiff As New DataTable
        Dim dtNewRateDiff As New DataTable
        Dim dtsale As New DataTable
        Dim dtSaleR As New DataTable
        Dim asCon As New OleDbConnection
        pmsOpenConnection(asCon)
        dtRateDiff = New DataTable
        dtNewRateDiff = New DataTable
        dtsale = New DataTable
        dtSaleR = New DataTable
        Dim dtComp As New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        dtComp = pmsFillTable("Select * from company", asCon)
        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()

        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        pmsLoadGrossGSTR1(asCon)
        MR_CreateColumnForAdvanceDetailsGSTR6(dtMain)
        ' As in the export summary, the year range passed here is replaced by P_Dt1 and P_Dt2
        ' inside the fill.
        MR_PrepairDataTableWithqueryGSTR6(dtMain, dtComp.Rows(0)("yearfrom"), dtComp.Rows(0)("yearto"), asCon)

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain

        ' Columns 0–14 are addressed without a count check. This relies on binding generating the
        ' fifteen columns from MR_CreateColumnForAdvanceDetailsGSTR6; a missing one makes that
        ' statement error and be skipped.
        dg.Columns(0).Width = 50
        dg.Columns(1).Width = 60
        dg.Columns(2).Width = 80
        dg.Columns(3).Width = 45
        dg.Columns(4).Width = 80
        dg.Columns(5).Width = 50
        dg.Columns(6).Width = 40
        dg.Columns(7).Width = 50
        dg.Columns(8).Width = 50
        dg.Columns(9).Width = 50
        dg.Columns(10).Width = 50
        dg.Columns(11).Width = 50
        dg.Columns(12).Width = 50
        dg.Columns(13).Width = 50
        dg.Columns(14).Width = 50

        ' The invoice value and the rate/amount pairs are right-aligned, while the text columns,
        ' including Type in column 6, keep the default.
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(13).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        asCon.Close()
    End Sub
    ''' <summary>
    ''' Runs the same query and tax-string parsing as the export fill but writes from column 0. Each
    ''' row also carries the party's bstno, the [money] document number and date, and a fixed type
    ''' of 'OE'. For code 1, field 2 goes to column 8, where the export fill writes field 0.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR6(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        On Error Resume Next
        Dim dtTaxPlan As New DataTable
        Dim dtTaxDetail As New DataTable
        Dim dtSaleDetailTemp As New DataTable
        Dim dtMoney As New DataTable

        Dim dr As DataRow
        Dim dtSale As New DataTable
        Dim dtSaleReturn As New DataTable
        Dim dtPayment As New DataTable
        Dim dtReceipt As New DataTable
        Dim dtAdvtaxP As New DataTable
        Dim dtAdvtaxR As New DataTable
        Dim i As Integer

        Dim dtTpMain As New DataTable
        Dim dtTpdMain As New DataTable
        Dim dtPty As New DataTable
        Dim dtCom As New DataTable
        Dim sqlStr As String
        dtTpMain = pmsFillTable("Select * from taxplan", asCon)
        dtTpdMain = pmsFillTable("select * from taxplanstructure", asCon)
        dtPty = pmsFillTable("select * from Party", asCon)
        dtCom = pmsFillTable("select * from Company", asCon)
        Dim strtable As String
        strtable = ""
        FromDate = P_Dt1
        ToDate = P_Dt2

        strtable = "SELECT distinct  sale.invno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, sale.STATECODE,   StateMaster.StateName, sale.gross, product.pno1 as ProductCode,   product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.quantity,   saledetail.freequantity, saledetail.repqty, saledetail.taxper, saledetail.tax,    sale.orderno, sale.orderdate, saledetail.discountper, saledetail.discountrs, saledetail.DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType,   [money].mno,[money].mdate   FROM (((((((advancetax left join [money] on (advancetax.mno=[money].mno and advancetax.invtype=[money].type))left join adjustvalue on [money].mno=adjustvalue.tono)left   join  sale on adjustvalue.fromno=sale.invno )LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)    LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON sale.STATECODE = StateMaster.StateCode)   where adjustvalue.type=11 and [money].mdate   between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        Dim dttemp As DataTable
        dttemp = pmsFillTable(strtable & " order by sale.invdate,sale.invno", asCon)

        Dim counter As Integer

        For counter = 0 To dttemp.Rows.Count - 1
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
            dr(0) = dttemp.Rows(counter)("InvNo")
            ' The invoice date is written as day-first text, while the document date in column 4
            ' is stored as returned and shows in the grid's default date form.
            dr(1) = Format(CDate(dttemp.Rows(counter)("InvDate")), "dd/MM/yyyy")

            dr(2) = dttemp.Rows(counter)("bstno")

            dr(3) = dttemp.Rows(counter)("mno")
            dr(4) = dttemp.Rows(counter)("mdate")

            dr(5) = Format(dttemp.Rows(counter)("gross"), "#######0.00")
            dr(6) = "OE"
            Dim StrTax As String = ""
            Dim TaxableValue As Double = 0
            TaxableValue = txcNum(dttemp.Rows(counter)("discountrs")) + txcNum(dttemp.Rows(counter)("DisForNet"))
            Dim Pramt As Double = 0
            ' StrTax starts empty for each line, so a line for which pmsCalTaxAmt returns no
            ' breakdown leaves all rate and amount columns blank.
            Pramt = pmsCalTaxAmt(asCon, dttemp.Rows(counter)("taxper"), dttemp.Rows(counter)("quantity"), dttemp.Rows(counter)("rate"), dttemp.Rows(counter)("mrp"), dttemp.Rows(counter)("freequantity"), dttemp.Rows(counter)("discountper"), 0, 0, 0, +TaxableValue, StrTax, dtTpMain, dtTpdMain, "PMS")
            Dim ttl As Double = 0
            Dim advtax As Double = 0
            If (StrTax <> "") Then
                Dim spCalc() As String
                spCalc = Split(StrTax, "|PMS|")
                For Tr = 0 To spCalc.Length - 1
                    Dim spCalcSp() As String
                    spCalcSp = Split(spCalc(Tr), ";")
                    Dim cParty As String = ""
                    cParty = asFilterParty(dtPty, Val(spCalcSp(3)))

                    ' ttl sums field 1 across all segments and advtax keeps the first non-zero
                    ' field 0. Neither is written to the row.
                    ttl += Val(spCalcSp(1))
                    If (advtax = 0) Then
                        advtax = Val(spCalcSp(0))
                    End If
                    ' With the columns from MR_CreateColumnForAdvanceDetailsGSTR6, code 0 fills
                    ' the SGST pair, 1 the IGST pair, 2 the CGST pair and 3 the CESS pair.
                    If (Val(spCalcSp(5)) = 0) Then
                        dr(11) = Val(spCalcSp(1))
                        dr(12) = Format(Val(spCalcSp(2)), "#######0.00")

                    ElseIf (Val(spCalcSp(5)) = 1) Then
                        dr(7) = Val(spCalcSp(1))
                        dr(8) = Format(Val(spCalcSp(2)), "#######0.00")
                    ElseIf (Val(spCalcSp(5)) = 2) Then

                        dr(9) = Val(spCalcSp(1))
                        dr(10) = Format(Val(spCalcSp(2)), "#######0.00")
                    ElseIf (Val(spCalcSp(5)) = 3) Then

                        dr(13) = Val(spCalcSp(1))
                        dr(14) = Format(Val(spCalcSp(2)), "#######0.00")
                    End If

                Next
            End If


        Next
    End Sub

    ''' <summary>
    ''' The fifteen column names follow the order the fill writes by index. Columns 0–6 hold invoice
    ''' and document details, followed by rate/amount pairs for IGST (7–8), CGST (9–10), SGST
    ''' (11–12) and CESS (13–14).
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR6(ByVal dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("Invoice Number", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Invoice date", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("GSTIN/UIN", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Document Number", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Document Date", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Total Invoice Value", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Type", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("IGST Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("IGST Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CGST Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CGST Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SGST Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SGST Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CESS Rate", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CESS Amount", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Returns OrgRate in place of SaleRate only when OrgRate is positive and at least one row of
    ''' rs has schemewisetaxplan above 0.
    ''' </summary>
    Public Function MR_GetSaleRate(ByVal OrgRate As Double, ByVal SaleRate As Double, ByVal rs As DataTable) As Double
        On Error Resume Next
        Dim NewRate As Double = 0
        Dim i As Integer

        ' Example: OrgRate 100 and SaleRate 90 with one qualifying row return 100. With no such
        ' row, an empty rs or OrgRate 0, the result is 90.
        If OrgRate > 0 Then
            Dim IsSchemeApplied As Boolean = False
            For i = 0 To rs.Rows.Count - 1
                If rs.Rows(i)("schemewisetaxplan") > 0 Then
                    IsSchemeApplied = True
                    ' One qualifying row is enough, so the scan stops at the first.
                    Exit For
                End If
            Next
            If IsSchemeApplied Then
                NewRate = OrgRate
            End If
        End If
        If NewRate > 0 Then Return NewRate
        Return SaleRate
    End Function
    ''' <summary>
    ''' Builds the B2B grid. Every filter flag and mrflag is forwarded unchanged to
    ''' MR_B2BGSTREPORT_Vr1_5, which fills dtMain after the two column builders have run.
    ''' </summary>
    Public Sub MR_B2BGST_MAIN_Vr1_5(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False)
        On Error Resume Next
        Dim asCon As New OleDbConnection
        pmsOpenConnection(asCon)
        Dim dtRateDiff As New DataTable
        Dim dtNewRateDiff As New DataTable
        Dim dtsale As New DataTable
        Dim dtComp As New DataTable
        dtRateDiff = New DataTable
        dtNewRateDiff = New DataTable
        dtsale = New DataTable
        dtComp = New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        dtComp = pmsFillTable("Select * from company", asCon)
        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()

        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        pmsLoadGrossGSTR1(asCon)
        MR_B2BCOLUMN1_Vr1_5(dtMain)
        MR_B2BCOLUMN2_Vr1_5(dtMain)
        ' src only decides the boolean passed after the connection: True when src is 0, False for
        ' any other value.
        If src = 0 Then
            MR_B2BGSTREPORT_Vr1_5(dtMain, dtComp.Rows(0)("yearfrom"), dtComp.Rows(0)("yearto"), prjname, asCon, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag)
        Else
            MR_B2BGSTREPORT_Vr1_5(dtMain, dtComp.Rows(0)("yearfrom"), dtComp.Rows(0)("yearto"), prjname, asCon, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag)
        End If

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        ' The grid is unbound before Rows.Clear because a bound grid's rows cannot be cleared; the
        ' old columns are removed so binding generates new ones.
        dg.DataSource = dtMain

        ' The layout runs only when mrflag is set. It needs at least thirteen columns and three
        ' rows, and each access to a missing one errors and is skipped.
        If mrflag Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(5).HeaderText = ""
            dg.Columns(6).HeaderText = ""
            dg.Columns(7).HeaderText = ""
            dg.Columns(8).HeaderText = ""
            dg.Columns(9).HeaderText = ""
            dg.Columns(10).HeaderText = ""
            dg.Columns(11).HeaderText = ""
            dg.Columns(12).HeaderText = ""

            dg.Columns(0).Width = 120
            dg.Columns(1).Width = 170
            dg.Columns(2).Width = 105
            dg.Columns(3).Width = 75
            dg.Columns(4).Width = 130
            dg.Columns(5).Width = 120
            dg.Columns(6).Width = 100
            dg.Columns(7).Width = 70
            dg.Columns(8).Width = 70
            dg.Columns(9).Width = 130
            dg.Columns(10).Width = 50
            dg.Columns(11).Width = 125
            dg.Columns(12).Width = 85

            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Every cell of rows 0 and 2 is centred, overriding the right and centre alignment
            ' given to the columns above.
            dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Only cells 0 and 2 of row 1 are centred; its other cells keep the column alignment.
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Cell 7 of row 2 wraps its text, and the row is made 30 pixels tall so the wrapped
            ' text can show.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' The Close is reached even after a failed step, because errors resume at the next
        ' statement.
        asCon.Close()
        prjname = Nothing
    End Sub

End Module
