' Builds a purchase credit/debit note summary table and shows it in a grid. One pair of routines
' adds sixteen Object-typed columns (a caption column followed by A1 to A15) and seeds three
' leading rows: totals captions, a blank spacer, and per-field headings. The display routine opens
' an OleDb connection and reads the company's year bounds. It then builds and fills a table
' through column, row and fill helpers, binds it to the grid, and styles widths, alignment and
' wrapping by fixed column and row positions. Columns must exist before the rows are seeded, and
' the rows must be bound before any row styling takes effect.
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource


Partial Module dorlelioMdlGSTReports
#Region "PURCHASE GSTR4"

    ''' <summary>
    ''' Adds sixteen columns of type Object so a cell can hold heading text in the seeded rows and
    ''' other values below them. Only the first column has a descriptive name; the rest are
    ''' positional, so other code addresses cells by index.
    ''' </summary>
    Friend Sub MR_CreateColumnPRGSTR44(ByVal dtAdv As DataTable)
        ' If a column of the same name already exists, Columns.Add throws a DuplicateNameException
        ' and this handler skips it, so a second call leaves the existing columns unchanged.
        On Error Resume Next
        dtAdv.Columns.Add(New System.Data.DataColumn("Summary For CDNR(6C)", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A6", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A7", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A8", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A9", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A10", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A11", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A12", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A13", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A14", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A15", GetType(Object)))
    End Sub

    ''' <summary>
    ''' Appends three rows and writes sixteen values into each by position, so the table needs at
    ''' least sixteen columns. Any Item(k) outside the column range fails and is skipped by the
    ''' error handler, leaving that cell unset.
    ''' </summary>
    Friend Sub MR_CreateColumnPRGSTR4(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim dtmainRow As DataRow
        Dim k As Integer, j As Integer
        ' The rows are added before any are written so that Rows(j) exists for j = 0 to 2; these
        ' are rows 0, 1 and 2 only when the table starts out empty.
        For k = 0 To 2
            dtmainRow = dtMain.NewRow
            dtMain.Rows.Add(dtmainRow)
        Next

        ' Row 0 gets the totals captions, row 1 is a blank spacer and row 2 gets the field
        ' headings.
        For j = 0 To 2
            If j = 2 Then
                ' k restarts at 0 for each row and advances after every write, so sixteen writes
                ' cover indexes 0 to 15. For example, "Rate" is the tenth write and lands at index
                ' 9, the A9 column.
                k = 0
                dtMain.Rows(j).Item(k) = "GSTIN of Supplier" : k = k + 1
                dtMain.Rows(j).Item(k) = "Note/Refund Voucher Number" : k = k + 1
                dtMain.Rows(j).Item(k) = "Note/Refund Voucher date(dd-mm-yyyy)" : k = k + 1
                dtMain.Rows(j).Item(k) = "Invoice/Payment Voucher Number" : k = k + 1
                dtMain.Rows(j).Item(k) = "Invoice/Payment Voucher date(dd-mm-yyyy)" : k = k + 1
                dtMain.Rows(j).Item(k) = "Document Type" : k = k + 1
                dtMain.Rows(j).Item(k) = "Supply Type" : k = k + 1
                dtMain.Rows(j).Item(k) = "Reverse Charge" : k = k + 1
                dtMain.Rows(j).Item(k) = "Note/Refund Voucher Value" : k = k + 1
                dtMain.Rows(j).Item(k) = "Rate" : k = k + 1
                dtMain.Rows(j).Item(k) = "Taxable Value" : k = k + 1
                dtMain.Rows(j).Item(k) = "Integrated Tax" : k = k + 1
                dtMain.Rows(j).Item(k) = "Central Tax" : k = k + 1
                dtMain.Rows(j).Item(k) = "State/UT Tax" : k = k + 1
                dtMain.Rows(j).Item(k) = "Cess" : k = k + 1
                dtMain.Rows(j).Item(k) = "Action" : k = k + 1
            Else
                ' Each totals caption sits above the heading it sums in row 2. "Total Note/Voucher
                ' Value" is at index 8 above "Note/Refund Voucher Value", and "Total Taxable
                ' Value" is at index 10 above "Taxable Value". Empty strings fill the positions
                ' that have no total.
                If j = 0 Then
                    k = 0
                    dtMain.Rows(j).Item(k) = "No. of Supplier" : k = k + 1
                    dtMain.Rows(j).Item(k) = "No. of Notes/Vouchers" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "Total Note/Voucher No" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "Total Note/Voucher Value" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "Total Taxable Value" : k = k + 1
                    dtMain.Rows(j).Item(k) = "Total Integrated Tax" : k = k + 1
                    dtMain.Rows(j).Item(k) = "Total Central Tax" : k = k + 1
                    dtMain.Rows(j).Item(k) = "Total State/UT Tax" : k = k + 1
                    dtMain.Rows(j).Item(k) = "Total Cess" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                Else
                    ' The spacer row is filled with empty strings, so its cells hold "" rather
                    ' than DBNull.
                    k = 0
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                    dtMain.Rows(j).Item(k) = "" : k = k + 1
                End If
            End If
        Next
        ' Clears only the local reference; the added rows stay in the table.
        dtmainRow = Nothing
    End Sub

    ''' <summary>
    ''' dtmain2 and flag are only forwarded to the fill routine. Because dtmain2 is ByRef, any table
    ''' that routine assigns to it is visible to the caller.
    ''' </summary>
    Public Sub MR_PURGST4(ByVal dg As DataGridView, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False)
        ' Any failing statement is skipped and execution continues with the next one. This covers
        ' an empty company table making Rows(0) fail and a grid with fewer columns than the
        ' indexes used below.
        On Error Resume Next

        Dim dtGSTR6222222 As New DataTable
        Dim dtGSTR621 As New DataTable
        Dim dtGSTR622 As New DataTable
        Dim dtCompany As New DataTable
        Dim i As Integer
        Dim scon As New OleDb.OleDbConnection
        ' One connection serves both the company query and the fill routine, and it is closed at
        ' the end of this routine.
        dorlelioOpenConnection(scon)

        dtGSTR6222222 = New DataTable
        dtGSTR621 = New DataTable
        dtGSTR622 = New DataTable
        dtCompany = New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' The first company row supplies yearfrom and yearto, which are converted with CDate and
        ' passed as the period bounds.
        dtCompany = dorlelioFillTable("Select * from company", scon)

        Dim dtData As New DataTable
        dtData.Clear()
        dtData.Columns.Clear()
        dtData = New DataTable
        dtData.TableName = "SaleTable"
        ' Columns are added first, then the three seeded rows, and then the fill routine runs with
        ' the period bounds, the open connection, dtmain2 and flag.
        MR_CreateColumnPURGSTR44(dtData)
        MR_CreateColumnPURGSTR4(dtData)
        MR_PrepairDataTablePURGSTR4(dtData, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), scon, dtmain2, flag)
        ' A data-bound DataGridView throws on Rows.Clear, so the grid is unbound first. That lets
        ' old rows and columns be removed before the new table is bound.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtData

        ' Headers of columns 1 to 14 are blanked so the positional names stay hidden and the
        ' seeded rows act as visible headings. Column 0 keeps its caption, and A15 keeps its name
        ' as header text.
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
        dg.Columns(13).HeaderText = ""
        dg.Columns(14).HeaderText = ""

        ' Widths are set by position for columns 0 to 14; column 15 keeps the grid's default
        ' width.
        dg.Columns(0).Width = 75
        dg.Columns(1).Width = 120
        dg.Columns(2).Width = 170
        dg.Columns(3).Width = 120
        dg.Columns(4).Width = 75
        dg.Columns(5).Width = 70
        dg.Columns(6).Width = 90
        dg.Columns(7).Width = 140
        dg.Columns(8).Width = 65
        dg.Columns(9).Width = 120
        dg.Columns(10).Width = 140
        dg.Columns(11).Width = 120
        dg.Columns(12).Width = 130
        dg.Columns(13).Width = 90
        dg.Columns(14).Width = 100

        ' Columns 7 to 9 (Reverse Charge, voucher value, Rate) and 11 to 13 (the three taxes) are
        ' right-aligned, columns 6 and 14 are left-aligned, and column 10 keeps the default
        ' alignment.
        dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(13).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft


        ' Header cells are centred only for columns 0 to 10.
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

        ' Cell-level styles override column defaults, so the totals captions in row 0 are centred
        ' even in the right-aligned columns 7 to 9.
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

        ' In the spacer row only cells 0 and 2 are centred; the rest follow their column defaults.
        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Rows from index 3 onward are treated as data rows, and the voucher number, invoice
        ' number and invoice date columns (1, 3 and 4) are centred. When the grid has three rows
        ' or fewer, the loop body does not run.
        For i = 3 To dg.RowCount - 1
            dg.Rows(i).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(i).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(i).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        Next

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

        ' Wrapping lets long headings such as "Note/Refund Voucher date(dd-mm-yyyy)" break across
        ' lines in row 2; the auto-size mode below then grows that row to fit them.
        dg.Rows(2).Cells(0).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Cells(1).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Cells(2).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Cells(3).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Cells(5).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True

        ' This is set after the wrap modes so row heights are computed from the wrapped cell
        ' contents, excluding header cells.
        dg.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders

        ' Closes the connection opened at the start, after the fill routine and all styling have
        ' used it.
        scon.Close()
        i = 0
    End Sub

#End Region

End Module
