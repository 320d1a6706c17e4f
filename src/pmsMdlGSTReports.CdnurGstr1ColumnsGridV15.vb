' Builds and formats a spreadsheet-style grid for the CDNUR (9B) summary, in which caption rows
' sit inside the data rows of a DataTable rather than in the grid's own headers. One pair of
' helpers gives a table a title column plus twelve generic columns, then fills three leading rows
' with summary captions, a blank spacer and column headings. The public routine reads the
' financial-year range from the company table and fills a table through other module routines. It
' then binds that table to the grid and applies fixed widths and per-cell alignment keyed to row
' and column positions. Every routine runs under On Error Resume Next, so a failing statement is
' skipped and the rest still run.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds thirteen Object-typed columns: a titled first column and A1 to A12, so positions 0 to
    ''' 12 match the indexes the caption routine writes. Because errors are ignored, a column name
    ''' already in the table raises an error on that Add only, and the remaining columns are still
    ''' added.
    ''' </summary>
    Private Sub MR_CDNURCOLUMN1_Vr1_5(dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("Summary For CDNUR(9B)", GetType(Object)))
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

    End Sub
    ''' <summary>
    ''' Expects the thirteen-column layout and an empty table. It appends three rows, then writes
    ''' Rows(0) to Rows(2), so any rows already present would receive the captions instead of the
    ''' new ones.
    ''' </summary>
    Private Sub MR_CDNURCOLUMN2_Vr1_5(ByVal dtMain As DataTable)
        On Error Resume Next

        Dim dr As DataRow
        Dim i As Integer
        ' The rows must exist before the indexed writes below, or each assignment would fail and
        ' be silently skipped.
        For i = 0 To 2
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
        Next

        For i = 0 To 2
            ' Row 2 holds the per-column headings, one for each of the thirteen columns.
            If i = 2 Then
                dtMain.Rows(i)(0) = "UR Type"
                dtMain.Rows(i)(1) = "Note/Refund Voucher Number"
                dtMain.Rows(i)(2) = "Note/Refund Voucher date"
                dtMain.Rows(i)(3) = "Document Type"
                dtMain.Rows(i)(4) = "Invoice/Advance Receipt Number"
                dtMain.Rows(i)(5) = "Invoice/Advance Receipt date"
                dtMain.Rows(i)(6) = "Place Of Supply"
                dtMain.Rows(i)(7) = "Note/Refund Voucher Value"
                dtMain.Rows(i)(8) = "Applicable % of Tax Rate"
                dtMain.Rows(i)(9) = "Rate"
                dtMain.Rows(i)(10) = "Taxable Value"
                dtMain.Rows(i)(11) = "Cess Amount"
                dtMain.Rows(i)(12) = "Pre GST"
            ElseIf i = 0 Then
                dtMain.Rows(i)(0) = ""
                dtMain.Rows(i)(1) = "No. of Notes/Vouchers"
                dtMain.Rows(i)(2) = ""
                dtMain.Rows(i)(3) = ""
                dtMain.Rows(i)(4) = "No. of Invoices"
                dtMain.Rows(i)(5) = ""
                dtMain.Rows(i)(6) = ""

                dtMain.Rows(i)(7) = "Total Note Value"
                dtMain.Rows(i)(8) = ""
                dtMain.Rows(i)(9) = ""

                dtMain.Rows(i)(10) = "Total Taxable Value"
                dtMain.Rows(i)(11) = "Total Cess"
                dtMain.Rows(i)(12) = ""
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
            End If
        Next

        dr = Nothing
    End Sub
    ''' <summary>
    ''' Fills and lays out dg, and the grid's formatting depends on the bound table having at least
    ''' thirteen columns and three leading rows. If it has fewer, the out-of-range column or row
    ''' statements are skipped and the rest of the formatting still applies.
    ''' </summary>
    Public Sub MR_CDUNREGISTERED_Vr1_5(dg As DataGridView)
        On Error Resume Next
        Dim dtHSN As New DataTable
        Dim dtRegister As New DataTable
        Dim dtMain As New DataTable
        Dim dtCompany As New DataTable
        Dim iLoop As Integer

        Dim oCon As New OleDbConnection
        pmsOpenConnection(oCon)
        dtHSN = New DataTable
        dtRegister = New DataTable
        dtMain = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' Only the first company row is used, and its yearfrom and yearto values bound the report
        ' period.
        dtCompany = pmsFillTable("Select * from company", oCon)
        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()


        ' The table is replaced here, so the earlier Clear calls have no lasting effect on the
        ' table handed to the grid.
        dtAdv = New DataTable
        dtAdv.TableName = "SaleTable"
        pmsLoadGrossGSTR1(oCon)
        MR_CreateColumnForAdvanceDetailsGSTR1010_Vr1_5(dtAdv)
        MR_CreateColumnForAdvanceDetailsGSTR10_Vr1_5(dtAdv)

        ' If the company table is empty, or a year value is not a date, the error comes up while
        ' the arguments are built, and the whole call is skipped. The grid is then bound to a
        ' table with columns but no report rows.
        MR_PrepairDataTableWithqueryGSTR10_Vr1_5(dtAdv, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), oCon)
        ' The DataSource is released first because clearing the rows of a bound DataGridView
        ' raises an error; the order of these three lines matters.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv

        ' Column headers 1 to 12 are blanked because the visible captions come from the data rows;
        ' column 0 keeps the name of its data column as its header.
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

        ' Fixed pixel widths add up to 1550 across the thirteen columns.
        dg.Columns(0).Width = 130
        dg.Columns(1).Width = 170
        dg.Columns(2).Width = 160
        dg.Columns(3).Width = 160
        dg.Columns(4).Width = 150
        dg.Columns(5).Width = 85
        dg.Columns(6).Width = 130
        dg.Columns(7).Width = 170
        dg.Columns(8).Width = 70
        dg.Columns(9).Width = 50
        dg.Columns(10).Width = 115
        dg.Columns(11).Width = 80
        dg.Columns(12).Width = 80

        ' Columns 7 and 9 to 11 are right-aligned and column 8 is centred; column 12 keeps the
        ' default alignment.
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' Only the header cells are centred here, and data cells keep the column alignment unless
        ' overridden per row below.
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

        ' Row-level cell styles take priority over the column defaults, so row 0 is centred even
        ' in the right-aligned columns.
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

        ' In row 1 only cells 0, 1 and 3 are centred; the others keep the column alignment.
        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Data rows start at index 3, after the three leading rows. With five rows, the loop
        ' styles rows 3 and 4, and with three or fewer rows the body is skipped. RowCount includes
        ' the new-row placeholder when the grid allows adding rows.
        iLoop = 3
        If dg.RowCount > 2 Then
            While iLoop <= dg.RowCount - 1
                dg.Rows(iLoop).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows(iLoop).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows(iLoop).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows(iLoop).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows(iLoop).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows(iLoop).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter


                iLoop = iLoop + 1
            End While
        End If
        ' Row 2 is styled after the loop and is fully centred.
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
        ' Wrapping is turned on for cell 8 of row 2, and the 30-pixel height gives its text room
        ' for a second line within the 70-pixel column.
        dg.Rows(2).Cells(8).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Height = 30


        iLoop = 0

        ' The connection is closed on every path, because errors never leave the routine early
        ' under On Error Resume Next.
        oCon.Close()

    End Sub
End Module
