' Builds a sales table from the database and shows it in the given DataGridView. One connection is
' opened first and shared by every helper: the company table supplies the year range,
' pmsLoadGrossGSTR1 runs, MR_B2BCOLUMN1 and MR_B2BCOLUMN2 define the columns, and MR_B2BGSTREPORT
' fills the rows. The columns must exist before the fill runs. The filled table is then bound to
' the grid, and when mrflag is set the first 13 columns and first three rows get fixed widths and
' alignments.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Formatting
Module pmsMdlGSTReports
    ''' <summary>
    ''' src only chooses the Boolean passed to MR_B2BGSTREPORT. Every other flag, and prjnm, is
    ''' passed through to it unchanged.
    ''' </summary>
    Public Sub MR_B2BGST_MAIN(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, _
                  Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS")

        ' Any failing statement is skipped and execution continues. A failure up to the report
        ' build, such as an empty company table, is shown once before the grid is bound; a grid
        ' with fewer than 13 columns or 3 rows is only partly formatted.
        On Error Resume Next
        Dim conn As New OleDbConnection
        ' This connection is used by every query and helper below and is closed only at the end,
        ' after binding.
        Call pmsOpenConnection(conn)
        Dim dt As New DataTable

        Dim dtgst As New DataTable
        Dim dtgst1 As New DataTable
        Dim dtcurr As New DataTable


        dt = New DataTable
        dtgst = New DataTable
        dtgst1 = New DataTable
        dtcurr = New DataTable

        dtcurr.Rows.Clear()
        dtcurr.Columns.Clear()

        ' Only row 0 is read from this table; its yearfrom and yearto values become the date range
        ' of the report.
        dtcurr = pmsFillTable("Select * from company", conn)

        Dim dtb2b As New DataTable
        dtb2b.Clear()
        dtb2b.Columns.Clear()
        dtb2b = New DataTable
        dtb2b.TableName = "SaleTable"

        ' This runs on the shared connection before the columns are made and the report is filled,
        ' so that order is kept.
        Call pmsLoadGrossGSTR1(conn)

        ' Both column routines run on the empty table before it is filled. The grid indexes 0 to
        ' 12 below follow the order in which they add columns.
        Call MR_B2BCOLUMN1(dtb2b)
        Call MR_B2BCOLUMN2(dtb2b)

        ' The handler is switched on only here, so errors from the company row lookup and the fill
        ' jump to DataFailed instead of being skipped.
        On Error GoTo DataFailed
        ' For example, src = 0 passes True, while src = 2 or -1 passes False.
        If src = 0 Then
            Call MR_B2BGSTREPORT(dtb2b, CDate(dtcurr.Rows(0).Item("yearfrom")), CDate(dtcurr.Rows(0).Item("yearto")), conn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            Call MR_B2BGSTREPORT(dtb2b, CDate(dtcurr.Rows(0).Item("yearfrom")), CDate(dtcurr.Rows(0).Item("yearto")), conn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If
' This point is reached either by falling through or by Resume from the handler. Error skipping is
' restored for the formatting below.
DataPrepared:
        On Error Resume Next
        ' Rows.Clear raises an error on a bound grid, so the old data source is detached before
        ' the rows and columns are cleared.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtb2b
        ' Headers of columns 1 to 12 are blanked, while column 0 keeps its header text.
        If mrflag = True Then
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
            ' These widths add up to 1350 pixels across the 13 columns.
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

            ' Column defaults are right alignment for 4, 10, 11 and 12 and centre for 6 and 7. The
            ' per-cell styles set below override these only in rows 0 to 2.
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

            ' Every cell of row 0 is centred.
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

            ' In row 1 only cells 0 and 2 are centred, so its other cells keep the column
            ' defaults, such as right alignment in cell 4.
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
            ' Row 2 is raised to 30 pixels so the wrapped text in cell 7 has room for a second
            ' line.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30

        End If

        ' Both the normal path and the handled-failure path reach this close.
        conn.Close()
        prjname = Nothing

        ' This keeps the handler from running after a successful build.
        Exit Sub
DataFailed:
        ' The loader says its own failures, which do not come here. The grid is still bound,
        ' as the callers copy it.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' Resume clears the error and continues at the binding step with whatever rows the table
        ' holds.
        Resume DataPrepared
    End Sub
End Module
