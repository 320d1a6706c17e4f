' Builds a tax-report grid. MR_B2CLGST opens an OleDb connection and reads the company row for its
' yearfrom/yearto range. Helpers then define the columns of a SaleTable DataTable and fill it for
' that range, and the table is bound to the caller's DataGridView and styled. The two private
' helpers build a separate nine-column, three-row header block in a caller's table: a caption row,
' a blank row and a row of invoice column titles. They must run in order, because the second
' writes nine cells per row. All three methods use On Error Resume Next, so failures leave partial
' tables or styling instead of raising.
Imports System.Data.OleDb
Imports System.Transactions
Imports System.Drawing.Printing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Windows.Forms.DataVisualization.Charting
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds nine Object-typed columns, so cells can hold text or numbers. The first column's name
    ''' is the block caption and the rest are placeholder names. If a column name already exists,
    ''' Add throws and the error is skipped, so a second call still leaves nine columns.
    ''' </summary>
    Private Sub MR_B2CLCOLUMN1(dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For B2CL(5)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A7", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A8", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Needs the nine columns from MR_B2CLCOLUMN1, since every row writes Item(0) to Item(8).
    ''' </summary>
    Private Sub MR_B2CLCOLUMN2(dtAdv As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        ' Three new rows are appended, but the fill below addresses Rows(0) to Rows(2) by index.
        ' For example, a table that already holds 2 rows ends with 5: rows 0 to 2 are overwritten
        ' and the two appended rows at 3 and 4 stay empty.
        For x As Integer = 0 To 2
            dr = dtAdv.NewRow()
            dtAdv.Rows.Add(dr)
        Next
        For y As Integer = 0 To 2
            ' Row 2 gets the invoice column titles.
            If y = 2 Then
                dtAdv.Rows(y).Item(0) = "Invoice Number"
                dtAdv.Rows(y).Item(1) = "Invoice date"
                dtAdv.Rows(y).Item(2) = "Invoice Value"
                dtAdv.Rows(y).Item(3) = "Place Of Supply"
                dtAdv.Rows(y).Item(4) = "Applicable % of Tax Rate"
                dtAdv.Rows(y).Item(5) = "Rate"
                dtAdv.Rows(y).Item(6) = "Taxable Value"
                dtAdv.Rows(y).Item(7) = "Cess Amount"
                dtAdv.Rows(y).Item(8) = "E-Commerce GSTIN"
            Else
                ' Row 0 holds only the "No. of Invoices" label, and its other cells are set to
                ' empty strings rather than left null.
                If y = 0 Then
                    dtAdv.Rows(y).Item(0) = "No. of Invoices"
                    dtAdv.Rows(y).Item(1) = ""
                    dtAdv.Rows(y).Item(2) = ""
                    dtAdv.Rows(y).Item(3) = ""
                    dtAdv.Rows(y).Item(4) = ""
                    dtAdv.Rows(y).Item(5) = ""
                    dtAdv.Rows(y).Item(6) = ""
                    dtAdv.Rows(y).Item(7) = ""
                    dtAdv.Rows(y).Item(8) = ""
                Else
                    ' Row 1 is an all-empty spacer row.
                    dtAdv.Rows(y).Item(0) = ""
                    dtAdv.Rows(y).Item(1) = ""
                    dtAdv.Rows(y).Item(2) = ""
                    dtAdv.Rows(y).Item(3) = ""
                    dtAdv.Rows(y).Item(4) = ""
                    dtAdv.Rows(y).Item(5) = ""
                    dtAdv.Rows(y).Item(6) = ""
                    dtAdv.Rows(y).Item(7) = ""
                    dtAdv.Rows(y).Item(8) = ""
                End If
            End If
        Next
        dr = Nothing
    End Sub
    ''' <summary>
    ''' src = 0 passes True to the data loader and any other value passes False, and the nine
    ''' exclusion flags are forwarded unchanged. The grid always ends bound to the prepared table,
    ''' even if loading failed part way.
    ''' </summary>
    Public Sub MR_B2CLGST(ByVal dg As DataGridView, ByVal prjname As String, Optional src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)
        ' Any failing line is skipped. If the company table has no row, both CDate calls fail, so
        ' no data is prepared; the error is then shown once, and the grid still binds and cn.Close
        ' still runs.
        On Error Resume Next
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        Dim dtAdv As New DataTable
        Dim dt12 As New DataTable
        Dim dt5 As New DataTable
        Dim compdt As New DataTable

        dtAdv = New DataTable
        dt12 = New DataTable
        dt5 = New DataTable
        compdt = New DataTable
        compdt.Rows.Clear()
        compdt.Columns.Clear()
        ' Only Rows(0) of the company table is used, for the yearfrom and yearto dates.
        compdt = pmsFillTable("Select * from company", cn)

        Dim dtAdv1 As New DataTable
        dtAdv1.Clear()
        dtAdv1.Columns.Clear()
        dtAdv1 = New DataTable
        ' The table is named before the helpers add its columns and rows.
        dtAdv1.TableName = "SaleTable"
        pmsLoadGrossGSTR1(cn)
        MR_CreateColumnForAdvanceDetailsGSTR22(dtAdv1)
        MR_CreateColumnForAdvanceDetailsGSTR2(dtAdv1)
        On Error GoTo DataFailed
        ' The two branches differ only in the sixth argument.
        If src = 0 Then
            MR_PrepairDataTableWithqueryGSTR2(dtAdv1, CDate(compdt.Rows(0)("yearfrom")), CDate(compdt.Rows(0)("yearto")), prjname, cn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        Else
            MR_PrepairDataTableWithqueryGSTR2(dtAdv1, CDate(compdt.Rows(0)("yearfrom")), CDate(compdt.Rows(0)("yearto")), prjname, cn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        End If
DataPrepared:
        On Error Resume Next

        ' Unbinding first lets Rows.Clear and Columns.Clear work on an unbound grid and drops
        ' columns from an earlier binding. Rebinding then generates fresh columns from dtAdv1.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        dg.DataSource = dtAdv1
        ' Headers of columns 1 to 9 are blanked, and column 0 keeps its header. The styling
        ' assumes at least ten columns and three rows; any index that is out of range is simply
        ' skipped.
        dg.Columns(1).HeaderText = ""
        dg.Columns(2).HeaderText = ""
        dg.Columns(3).HeaderText = ""
        dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = ""
        dg.Columns(6).HeaderText = ""
        dg.Columns(7).HeaderText = ""
        dg.Columns(8).HeaderText = ""
        dg.Columns(9).HeaderText = ""
        ' Widths sum to 980 pixels across the ten columns.
        dg.Columns(0).Width = 135
        dg.Columns(1).Width = 75
        dg.Columns(2).Width = 90
        dg.Columns(3).Width = 100
        dg.Columns(4).Width = 70
        dg.Columns(5).Width = 50
        dg.Columns(6).Width = 120
        dg.Columns(7).Width = 80
        dg.Columns(8).Width = 130
        dg.Columns(9).Width = 130
        ' Columns 1 and 4 are centred, while 2 and 5 to 7 are right-aligned as numeric columns.
        dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Rows 0 and 2 are centred cell by cell, and these styles override the column defaults set
        ' above.
        dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' In row 1, cells 2, 6 and 7 are right-aligned to match their columns.
        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Rows(1).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Rows(1).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleRight

        dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' Wrapping on cell 4, together with the 30-pixel row height, lets a long heading in that
        ' cell show on two lines.
        dg.Rows(2).Cells(4).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Height = 30

        ' Both the success path and the failure path reach this point, because the handler resumes
        ' at DataPrepared, so the connection is closed either way.
        cn.Close()
        Exit Sub
DataFailed:
        ' The loader's own skipped errors do not come here. The grid is still bound, as the
        ' callers copy it.
        MsgBox("The B2CL report could not be prepared: " & Err.Description, MsgBoxStyle.Exclamation)
        ' Resume clears the error and returns to DataPrepared with skip-on-error back in force, so
        ' binding and styling still run.
        Resume DataPrepared
    End Sub


End Module
