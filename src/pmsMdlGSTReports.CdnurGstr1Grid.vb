' Fills a DataGridView with a report table read through an OleDb connection, then lays out its
' columns and first rows. It opens a connection and reads the company table. It then calls
' pmsLoadGrossGSTR1, builds the columns of a table named SaleTable with two column-creating calls,
' and fills that table through MR_PrepairDataTableWithqueryGSTR10 with the yearfrom and yearto
' values of the first company row. The filled table is bound to the grid, and columns 0 to 12 and
' rows 0 to 2, addressed by position, get their headers, widths and alignment. The connection is
' closed at the end on both the normal and the error path.
Imports System.Data.OleDb
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Each call rebuilds the grid from scratch, so it can run again on the same grid. The layout
    ''' treats rows 0 to 2 as heading rows and every row from 3 on as a body row.
    ''' </summary>
    Public Sub MR_CDUNREGISTERED(ByVal dg As DataGridView)
        ' An error while connecting or before the report data is prepared is shown once, and the
        ' grid is still set up. During the grid formatting below, a failing statement is skipped,
        ' so a short table leaves the grid partly formatted instead of raising an error.
        On Error GoTo ErrPrepare
        Dim dtT As New DataTable
        Dim dtT01 As New DataTable
        Dim dtT02 As New DataTable
        Dim dtCOM As New DataTable

        Dim RowIndex1 As Integer

        ' One connection serves the company query and all the report calls, so it stays open until
        ' the data is prepared and is closed only at the end of the routine.
        Dim cn As New OleDb.OleDbConnection
        mdlCommon.pmsOpenConnection(cn)

        dtT = New DataTable
        dtT01 = New DataTable
        dtT02 = New DataTable
        dtCOM = New DataTable

        dtCOM.Rows.Clear()
        dtCOM.Columns.Clear()

        ' Only the first row of this result is read, for the yearfrom and yearto bounds passed to
        ' the data preparation call.
        dtCOM = mdlCommon.pmsFillTable("Select * from company", cn)

        Dim dTTable As New DataTable
        dTTable.Clear()
        dTTable.Columns.Clear()
        dTTable = New DataTable
        ' The name is set after the last New, so it stays on the table that is filled and bound.
        dTTable.TableName = "SaleTable"

        pmsLoadGrossGSTR1(cn)

        ' The two column-creating calls run before the fill and in this order. The formatting
        ' below addresses columns by position 0 to 12, so changing these calls or their order
        ' moves widths and alignments onto other columns.
        MR_CreateColumnForAdvanceDetailsGSTR1010(dTTable)
        MR_CreateColumnForAdvanceDetailsGSTR10(dTTable)
        ' If the company table has no rows, Rows(0) fails, this whole call is skipped and the error
        ' is shown. The grid then shows only the column layout.
        MR_PrepairDataTableWithqueryGSTR10(dTTable, dtCOM.Rows(0)("yearfrom"), dtCOM.Rows(0)("yearto"), cn)
DataPrepared:
        On Error Resume Next

        ' DataSource is cleared before Rows.Clear because a DataGridView raises an error when the
        ' rows of a bound grid are cleared. The grid is then rebound to the new table.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dTTable


        ' Header text is cleared for columns 1 to 12 only, so column 0 keeps the header taken from
        ' its table column name.
        If dg.Columns.Count > 0 Then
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


            ' The fixed widths add up to 1550 pixels across the 13 columns.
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


            ' Column-wide alignment covers columns 7 to 11 only. Column 12 is centred cell by cell
            ' in the rows below instead.
            dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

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


        End If

        ' Rows 1 and 2 are styled without checking that they exist. With a single row, each row 1
        ' and row 2 statement fails and is skipped on its own.
        If dg.Rows.Count > 0 Then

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

            ' Row 1 centres cells 0, 1 and 3 only. Cell 2 and cells 4 to 12 keep the column
            ' defaults.
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Body rows start at index 3. For example, with RowCount 6 the loop styles rows 3, 4
            ' and 5 and stops when RowIndex1 reaches 6. Cells 1 and 6 to 11 keep the column
            ' alignment set above.
            RowIndex1 = 3
            If dg.RowCount > 2 Then
                While RowIndex1 <= dg.RowCount - 1
                    dg.Rows(RowIndex1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(RowIndex1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(RowIndex1).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(RowIndex1).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(RowIndex1).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

                    dg.Rows(RowIndex1).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

                    RowIndex1 = RowIndex1 + 1
                End While
            End If
            ' Row 2 lies outside the loop range, so styling it after the loop gives the same
            ' result as styling it before.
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

            ' Only cell 8 of row 2 wraps, and it sits in the 70-pixel column. The fixed row height
            ' of 30 pixels gives the wrapped text room.
            dg.Rows(2).Cells(8).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
            RowIndex1 = 0
        End If


        ' Reached on both paths, since the error handler resumes at DataPrepared and runs on to
        ' here.
        cn.Close()
        Exit Sub
ErrPrepare:
        ' The loader's own skipped errors do not come here. The grid is still bound, as the
        ' callers copy it to the cdnur sheet.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        Resume DataPrepared
    End Sub

End Module
