' Builds the layout for a credit/debit note summary table and loads a tax report into a grid. One
' routine gives a table a caption column plus fourteen generic columns. Another fills a table with
' three leading rows: a totals caption row, an empty row and a column heading row, written by
' position into cells 0 to 14, so it needs at least fifteen columns. The grid routine reads the
' financial year bounds from the company table, has a table filled for that period, binds it to
' the grid, then sizes and aligns its first eleven columns and first three rows. Every routine
' runs under On Error Resume Next, so a failing step is skipped and the rest still runs.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds fifteen Object columns: a caption column at index 0, then A1 to A14 at indexes 1 to 14.
    ''' These match the fifteen cell positions the row-filling routine writes. Adding a name that
    ''' already exists fails and is skipped, so the existing column stays.
    ''' </summary>
    Friend Sub MR_CreateColumnPURGSTR44(dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For CDNR(6C)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A7", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A8", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A9", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A10", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A11", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A12", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A13", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A14", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Appends three rows, then writes rows 0 to 2 by index. The labels land in the new rows only
    ''' when the table starts empty; if rows already exist, the labels overwrite the first three and
    ''' the new rows stay unset.
    ''' </summary>
    Friend Sub MR_CreateColumnPURGSTR4(dtMain As DataTable)
        On Error Resume Next
        Dim ndr As DataRow
        Dim i As Int32 = 0

        ' The rows are created first because the loop below addresses them by index, and a missing
        ' row would make every write to it fail silently.
        For i = 0 To 2
            ndr = dtMain.NewRow
            dtMain.Rows.Add(ndr)
        Next

        For i = 0 To 2
            ' Row 2 gets the per-column headings and row 0 the total captions. Row 1, the Else
            ' case, is all empty strings.
            If i = 2 Then
                dtMain.Rows(i)(0) = "Note/Refund Voucher Number"
                dtMain.Rows(i)(1) = "Note/Refund Voucher date"
                dtMain.Rows(i)(2) = "Invoice/Advance Payment Voucher Number"
                dtMain.Rows(i)(3) = "Invoice/Advance Payment Voucher date"
                dtMain.Rows(i)(4) = "Document Type"
                dtMain.Rows(i)(5) = "Supply Type"
                dtMain.Rows(i)(6) = "Inward Supply Type"

                dtMain.Rows(i)(7) = "Note/Refund Voucher Value"
                dtMain.Rows(i)(8) = "Rate"
                dtMain.Rows(i)(9) = "Taxable Value"
                dtMain.Rows(i)(10) = "Integrated Tax"
                dtMain.Rows(i)(11) = "Central Tax"
                dtMain.Rows(i)(12) = "State/UT Tax"
                dtMain.Rows(i)(13) = "Cess Paid"
                dtMain.Rows(i)(14) = "Action"

            ElseIf i = 0 Then
                ' Empty cells in this row sit under headings that have no total. In row 2 these
                ' are the two dates at 1 and 3, the types at 4 to 6, the rate at 8 and the action
                ' at 14.
                dtMain.Rows(i)(0) = "No. of Notes/Vouchers"
                dtMain.Rows(i)(1) = ""
                dtMain.Rows(i)(2) = "No. of Invoices"
                dtMain.Rows(i)(3) = ""

                dtMain.Rows(i)(4) = ""
                dtMain.Rows(i)(5) = ""
                dtMain.Rows(i)(6) = ""
                dtMain.Rows(i)(7) = "Total Note/Voucher Value"
                dtMain.Rows(i)(8) = ""
                dtMain.Rows(i)(9) = "Total Taxable Value"
                dtMain.Rows(i)(10) = "Total Integrated Tax Paid"
                dtMain.Rows(i)(11) = "Total Central Tax Paid"
                dtMain.Rows(i)(12) = "Total State/UT Tax Paid"
                dtMain.Rows(i)(13) = "Total Cess"
                dtMain.Rows(i)(14) = ""

            Else
                dtMain.Rows(i)(0) = ""
                dtMain.Rows(i)(1) = ""
                dtMain.Rows(i)(2) = ""
                dtMain.Rows(i)(3) = ""

                dtMain.Rows(i)(4) = ""
                dtMain.Rows(i)(5) = ""
                dtMain.Rows(i)(6) = ""
                dtMain.Rows(i)(7) = ""
                dtMain.Rows(i)(8) = ""
                dtMain.Rows(i)(9) = ""
                dtMain.Rows(i)(10) = ""
                dtMain.Rows(i)(11) = ""
                dtMain.Rows(i)(12) = ""
                dtMain.Rows(i)(13) = ""
                dtMain.Rows(i)(14) = ""
            End If
        Next

        ndr = Nothing
    End Sub
    ''' <summary>
    ''' Fills the grid with the report for the company's financial year. A src of 0 passes True to
    ''' the data-filling call, and any other value passes False. dtmain2 and flag are handed on
    ''' unchanged. Because dtmain2 is ByRef, the callee can replace the caller's table.
    ''' </summary>
    Public Sub MR_TXOSGSTR4(dg As DataGridView, prjname As String, Optional src As Int32 = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False)
        On Error Resume Next
        Dim dtable As New DataTable, dtPrj As New DataTable, dtParty As New DataTable, dtCompData As New DataTable
        Dim con As New OleDbConnection

        ' The same connection serves the company query and the loading calls, and it is closed
        ' only at the end.
        pmsOpenConnection(con)
        dtable = New DataTable
        dtPrj = New DataTable
        dtParty = New DataTable
        dtCompData = New DataTable

        dtCompData.Rows.Clear()
        dtCompData.Columns.Clear()

        ' Only row 0 of the company table is read, for yearfrom and yearto. If the table has no
        ' rows, CDate fails and the whole fill call below is skipped. The grid then shows the
        ' table with only its set-up columns.
        dtCompData = pmsFillTable("Select * from company", con)

        Dim dtSale As New DataTable
        dtSale.Clear()
        dtSale.Columns.Clear()

        dtSale = New DataTable
        ' The table is named SaleTable before the two column setup calls and the fill call receive
        ' it.
        dtSale.TableName = "SaleTable"

        pmsLoadGrossGSTR1(con)
        MR_CreateColumnTXOSGSTR4(dtSale)
        MR_CreateColumnForTXOSGSTR4(dtSale)

        If src = 0 Then
            MR_PrepairDataTableTXOSGSTR4(dtSale, CDate(dtCompData.Rows(0)("yearfrom")), CDate(dtCompData.Rows(0)("yearto")), prjname, con, True, dtmain2, flag)
        Else
            MR_PrepairDataTableTXOSGSTR4(dtSale, CDate(dtCompData.Rows(0)("yearfrom")), CDate(dtCompData.Rows(0)("yearto")), prjname, con, False, dtmain2, flag)
        End If

        ' The grid is unbound first so that Rows.Clear and Columns.Clear act on an unbound grid.
        ' Binding dtSale then generates the columns from its schema.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtSale

        ' Widths are set by index for columns 0 to 10 only, and any further columns keep their
        ' defaults. If the table has fewer than eleven columns, the lines past the last one fail
        ' and are skipped.
        dg.Columns(0).Width = 120
        dg.Columns(1).Width = 105
        dg.Columns(2).Width = 75
        dg.Columns(3).Width = 130
        dg.Columns(4).Width = 120
        dg.Columns(5).Width = 100
        dg.Columns(6).Width = 70
        dg.Columns(7).Width = 130
        dg.Columns(8).Width = 50
        dg.Columns(9).Width = 125
        dg.Columns(10).Width = 85

        ' Columns 3, 8, 9 and 10 are right-aligned and column 5 is centred. These defaults apply
        ' to every row unless a cell style overrides them.
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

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


        ' Cell styles override column defaults, so row 0, cell 3 is centred even though column 3
        ' is right-aligned. Rows 0 and 2 are centred across cells 0 to 10, while row 1 has only
        ' its first two cells centred.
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

        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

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


        ' Because of Resume Next, this line is still reached after an earlier failure, so the
        ' connection opened above is closed either way.
        con.Close()
    End Sub

End Module
