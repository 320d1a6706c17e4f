' Builds a summary table from the database and shows it in the given DataGridView. One OleDb
' connection is opened and shared by every loader. The first company row supplies the year-from
' and year-to dates. pmsLoadGrossGSTR1 runs first, then two column-building routines run on
' SaleTable, then the fill routine runs with those dates. The bound grid then gets fixed styling
' for 14 columns and its first rows, whether or not the data steps succeeded.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    Public Sub MR_GST4_Vr1_5(ByVal dg As DataGridView)
        ' A failure before the data is prepared, e.g. an empty company table, is shown once and the
        ' grid is still set up. After that any failing statement is skipped and the next one runs,
        ' so a grid with fewer than 14 columns or 3 rows does not stop the styling that follows.
        On Error GoTo DataFailed

        Dim SetTable As New DataTable
        Dim SetTable1 As New DataTable
        Dim SaleTable1 As New DataTable
        Dim CompTable As New DataTable
        ' RowIndex walks the rows from index 3 to the last row in the alignment loop below.
        Dim RowIndex As Integer

        ' Both the normal path and the error path reach the close at the end, because the error
        ' handler resumes at DataPrepared.
        Dim CN As New OleDbConnection

        pmsOpenConnection(CN)
        SetTable = New DataTable
        SetTable1 = New DataTable
        SaleTable1 = New DataTable
        CompTable = New DataTable

        CompTable.Rows.Clear()
        CompTable.Columns.Clear()
        ' Only row 0 is read. Its yearfrom and yearto give the date range, and any further company
        ' rows are ignored.
        CompTable = pmsFillTable("Select * from company", CN)

        Dim SaleTable As New DataTable
        SaleTable.Clear()
        SaleTable.Columns.Clear()
        SaleTable = New DataTable
        ' The name is set on the last instance created, which is the one that gets filled and
        ' bound.
        SaleTable.TableName = "SaleTable"

        pmsLoadGrossGSTR1(CN)
        ' Both column routines run on the same SaleTable before the fill routine is called.
        MR_CreateColumnForAdvanceDetailsGSTR44_Vr1_5(SaleTable)
        MR_CreateColumnForAdvanceDetailsGSTR4_Vr1_5(SaleTable)
        ' CDate throws if either field is null or not a date, and control then jumps to DataFailed
        ' with SaleTable only partly built.
        MR_PrepairDataTableWithqueryGSTR4_Vr1_5(SaleTable, CDate(CompTable.Rows(0)("yearfrom")), CDate(CompTable.Rows(0)("yearto")), CN)
DataPrepared:
        On Error Resume Next

        ' The grid is unbound first because Rows.Clear throws on a data-bound DataGridView.
        ' Clearing the rows and columns before rebinding means no columns are left over from an
        ' earlier call.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' Binding generates the columns from SaleTable, so the indexes 0 to 13 used below follow
        ' that table's column order.
        dg.DataSource = SaleTable
        ' Columns 1 to 13 get blank headers, and column 0 keeps its generated header text.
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

        ' The widths add up to 1720 pixels across the 14 columns.
        dg.Columns(0).Width = 130
        dg.Columns(1).Width = 170
        dg.Columns(2).Width = 170
        dg.Columns(3).Width = 160
        dg.Columns(4).Width = 160
        dg.Columns(5).Width = 150
        dg.Columns(6).Width = 85
        dg.Columns(7).Width = 130
        dg.Columns(8).Width = 170
        dg.Columns(9).Width = 70
        dg.Columns(10).Width = 50
        dg.Columns(11).Width = 115
        dg.Columns(12).Width = 80
        dg.Columns(13).Width = 80

        ' Column 9 is centered and columns 8 and 10 to 12 are right-aligned. Column 13 keeps the
        ' grid's default alignment.
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        dg.Columns(0).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(1).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(2).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(3).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(4).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(5).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(6).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(7).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(8).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(9).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(10).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(11).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(12).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Columns(13).HeaderCell.Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)

        ' A cell's own style overrides its column default, so row 0 is centered even over the
        ' right-aligned columns.
        dg.Rows(0).Cells(0).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(1).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(2).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(3).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(4).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(5).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(6).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(7).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(8).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(9).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(10).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(11).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(12).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(0).Cells(13).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)

        ' In row 1 only cells 0, 1, 2 and 4 are centered. The other cells keep their column
        ' alignment.
        dg.Rows(1).Cells(0).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(1).Cells(1).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(1).Cells(2).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(1).Cells(4).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)

        RowIndex = 3
        ' With 3 rows the guard passes, but RowIndex 3 is already past the last index 2, so the
        ' body does not run. With 5 rows, rows 3 and 4 are styled.
        If Not dg.RowCount <= 2 Then
            Do While Not RowIndex > dg.RowCount - 1

                ' For each row from index 3 on, cells 3, 5 and 6 are centered and the other cells
                ' keep their column alignment.
                dg.Rows(RowIndex).Cells(3).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
                dg.Rows(RowIndex).Cells(5).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
                dg.Rows(RowIndex).Cells(6).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)

                RowIndex = RowIndex + 1
            Loop
        End If

        ' The loop starts at row 3 and never touches row 2, so styling row 2 after the loop gives
        ' the same result as styling it before.
        dg.Rows(2).Cells(0).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(1).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(2).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(3).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(4).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(5).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(6).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(7).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(8).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(9).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(10).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(11).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(12).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)
        dg.Rows(2).Cells(13).Style.Alignment = (DataGridViewContentAlignment.MiddleCenter)

        ' Wrapping plus a 30-pixel height lets the text in the 70-pixel-wide column 9 of row 2 run
        ' onto a second line.
        dg.Rows(2).Cells(9).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Height = 30

        CN.Close()
        ' Exit Sub keeps the normal path from falling through into the error handler.
        Exit Sub

DataFailed:
        ' The loader says its own failures, which do not come here; the grid is still bound,
        ' as the callers copy it to the next sheet.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' Resume ends the error-handling state, unlike GoTo, so the On Error Resume Next after the
        ' label takes effect for the grid steps.
        Resume DataPrepared
    End Sub
End Module
