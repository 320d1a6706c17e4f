' Fills a DataGridView with report rows built by MRV_EINVOICINGREPORT for one bill number, bounded
' by the financial year read from the company table. One OleDb connection serves both the company
' query and the report build, and it is closed on success and on failure. The report table gets
' its columns from MRV_EINVOICINGCOLUMN1 before any rows are added, and the grid's column indexes
' follow that order. When mrflag is set, the grid is then given fixed widths and alignments, blank
' headers on columns 1 to 12, and per-cell styling on its first three rows.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing
Imports System.Data.OleDb
Imports System.Drawing.Text
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports


    Public Sub MRV_EINVOICING_MAIN(ByVal dg As DataGridView, prjname As String, bill_no As String, dtMn As DataTable, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failing statement stops the sub. A missing company row, fewer than 13 columns or
        ' fewer than 3 rows closes the connection and passes the error on to the caller.
        On Error GoTo ReportFailed

        ' Opened by pmsOpenConnection and shared by pmsFillTable and MRV_EINVOICINGREPORT; the
        ' error handler closes it too.
        Dim PCn As New OleDbConnection
        pmsOpenConnection(PCn)
        Dim gdt0A As New DataTable
        Dim gdt0B As New DataTable
        Dim gdt0C As New DataTable
        Dim gdt0D As New DataTable
        gdt0A = New DataTable
        gdt0B = New DataTable
        gdt0C = New DataTable
        gdt0D = New DataTable

        gdt0D.Rows.Clear()
        gdt0D.Columns.Clear()


        ' pmsFillTable returns a new table that replaces gdt0D, and only row 0 is read. A DBNull
        ' in yearfrom or yearto makes CDate throw, which jumps to ReportFailed.
        gdt0D = pmsFillTable("Select * from company", PCn)

        Dim dt As New DataTable

        dt.Clear()
        dt.Columns.Clear()

        dt = New DataTable
        dt.TableName = "SaleTable"
        ' Columns must exist before MRV_EINVOICINGREPORT adds rows, and their order fixes the grid
        ' indexes 0 to 12 used below.
        MRV_EINVOICINGCOLUMN1(dt)


        ' Only src = 0 passes True to the report; any other value, for example 1 or -1, passes
        ' False. All other options are forwarded unchanged.
        If src = 0 Then
            MRV_EINVOICINGREPORT(dt, CDate(gdt0D.Rows(0)("yearfrom")), CDate(gdt0D.Rows(0)("yearto")), PCn, bill_no, dtMn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            MRV_EINVOICINGREPORT(dt, CDate(gdt0D.Rows(0)("yearfrom")), CDate(gdt0D.Rows(0)("yearto")), PCn, bill_no, dtMn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If

        ' The grid is unbound first because Rows.Clear throws on a data-bound DataGridView.
        ' Rebinding to dt then regenerates the columns from dt's schema.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dt

        ' Without mrflag, the grid keeps dt's own column names as headers and the default layout.
        ' Column 0 keeps its header in both cases.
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

            ' Column defaults: amounts in columns 4, 10, 11 and 12 are right-aligned, and columns
            ' 6 and 7 are centered. The per-cell styles below override these for the rows they
            ' touch.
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

            ' Rows 0 and 2 get every cell centered. Row 1 gets only cells 0 and 2 centered, so its
            ' other cells keep the column defaults; for example, row 1 cell 4 stays right-aligned.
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

            ' Column 7 is only 70 pixels wide, so row 2's text there wraps. The 30-pixel row
            ' height gives room for the wrapped line.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If

        ' dt holds rows already read into memory, so the bound grid stays usable after the
        ' connection closes.
        PCn.Close()

        prjname = Nothing
        Exit Sub
ReportFailed:
        ' The exception is captured before anything else runs in the handler, so the one rethrown
        ' is the error that caused the jump. Close is a no-op on a connection that never opened,
        ' so a failure in pmsOpenConnection also reaches the caller.
        Dim failure As Exception = Err.GetException()
        PCn.Close()
        Throw failure
    End Sub

End Module
