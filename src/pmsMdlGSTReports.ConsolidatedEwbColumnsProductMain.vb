' Loads a product report into a grid for the company's financial year and, when asked, lays out
' the grid's columns and first rows. MRV_PRODUCTTOOL_MAIN opens one connection and reads the
' company's year start and end from the first company row. It then builds a table named SaleTable,
' has MRV_PRODUCTTOOLCOLUMN1 define its columns and MRV_PRODUCTTOOL fill it over that connection,
' and binds the result to the grid. MRV_CEWBPREPARATIONTOOLCOLUMN1 separately adds seven
' Object-typed columns to a table it is given.
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports

    Private Sub MRV_CEWBPREPARATIONTOOLCOLUMN1(dtAdv As DataTable)
        ' Each Add that throws is skipped and the next one still runs, so a name the table already
        ' has is left as it is while the other columns are added. For example, calling this twice
        ' on the same table still leaves seven of these columns.
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Vehicle No", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Place*", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Mode*", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("State*", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("E-Way Bill No*", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Trans DocNo", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Date", GetType(Object)))
    End Sub
    ''' <summary>
    ''' The src value picks the Boolean passed to MRV_PRODUCTTOOL, and every other option flag plus
    ''' bill_no, dtMn and prjnm go through unchanged. The mrflag flag also decides whether the grid
    ''' layout is applied.
    ''' </summary>
    Public Sub MRV_PRODUCTTOOL_MAIN(dg As DataGridView, prjname As String, bill_no As String, dtMn As DataTable, Optional src As Integer = 0, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional mrflag As Boolean = False, Optional prjnm As String = "PMS")
        ' A failure while the report data is loaded closes the connection and is passed to the
        ' caller. For example, if the company table has no rows, the caller receives the error.
        On Error GoTo LoadFailed
        ' This single connection is shared by the company query and by MRV_PRODUCTTOOL, so it must
        ' be open before both and stay open until the fill finishes.
        Dim cn As New OleDbConnection : pmsOpenConnection(cn)

        Dim dtSales As New DataTable
        Dim dtNonSales As New DataTable
        Dim dtSettings As New DataTable
        Dim dtSqlPur As New DataTable

        Dim dtComp As New DataTable

        dtSales = New DataTable : dtNonSales = New DataTable : dtSettings = New DataTable : dtSqlPur = New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        ' Only the first row of the result is read, and its yearfrom and yearto values become the
        ' date range for the fill.
        dtComp = pmsFillTable("Select * from company", cn)

        Dim dtSale As New DataTable
        dtSale.Clear()
        dtSale.Columns.Clear()
        ' dtSale ends up as a new table named SaleTable, so MRV_PRODUCTTOOLCOLUMN1 adds its
        ' columns to an empty schema.
        dtSale = New DataTable
        dtSale.TableName = "SaleTable"
        MRV_PRODUCTTOOLCOLUMN1(dtSale)

        ' Only a src of exactly 0 passes True. Any other value, negative ones included, passes
        ' False.
        If src = 0 Then
            MRV_PRODUCTTOOL(dtSale, CDate(dtComp.Rows(0).Item("yearfrom")), CDate(dtComp.Rows(0).Item("yearto")), cn, bill_no, dtMn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            MRV_PRODUCTTOOL(dtSale, CDate(dtComp.Rows(0).Item("yearfrom")), CDate(dtComp.Rows(0).Item("yearto")), cn, bill_no, dtMn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If
        ' From here on an error in the grid code is skipped rather than sent to LoadFailed. If the
        ' table has fewer than 13 columns or fewer than 3 rows, the out-of-range lines are passed
        ' over and the connection is still closed.
        On Error Resume Next
        ' The grid is unbound first because a DataGridView throws when Rows.Clear is called while
        ' it has a data source. Unbinding lets the old rows and columns be cleared before the new
        ' table is bound.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtSale
        ' Columns 1 to 12 lose their header text while column 0 keeps the name it got from the
        ' table.
        If mrflag = True Then
            dg.Columns.Item(1).HeaderText = ""
            dg.Columns.Item(2).HeaderText = ""
            dg.Columns.Item(3).HeaderText = ""
            dg.Columns.Item(4).HeaderText = ""
            dg.Columns.Item(5).HeaderText = ""
            dg.Columns.Item(6).HeaderText = ""
            dg.Columns.Item(7).HeaderText = ""
            dg.Columns.Item(8).HeaderText = ""
            dg.Columns.Item(9).HeaderText = ""
            dg.Columns.Item(10).HeaderText = ""
            dg.Columns.Item(11).HeaderText = ""
            dg.Columns.Item(12).HeaderText = ""

            ' The layout uses fixed pixel widths by position, so it only fits a table whose
            ' columns come in this order.
            dg.Columns.Item(0).Width = 120
            dg.Columns.Item(1).Width = 170
            dg.Columns.Item(2).Width = 105
            dg.Columns.Item(3).Width = 75
            dg.Columns.Item(4).Width = 130
            dg.Columns.Item(5).Width = 120
            dg.Columns.Item(6).Width = 100
            dg.Columns.Item(7).Width = 70
            dg.Columns.Item(8).Width = 70
            dg.Columns.Item(9).Width = 130
            dg.Columns.Item(10).Width = 50
            dg.Columns.Item(11).Width = 125
            dg.Columns.Item(12).Width = 85

            ' Columns 4, 10, 11 and 12 are right-aligned and columns 6 and 7 are centred. Every
            ' other column keeps the grid's default.
            dg.Columns.Item(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns.Item(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns.Item(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns.Item(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dg.Columns.Item(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Row 0 and row 2 have all thirteen cells centred, while row 1 has only cells 0 and 2
            ' centred. These cell styles override the column defaults set above for those rows.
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
            ' Cell 7 of row 2 wraps its text, and the row is raised to 30 pixels so that a wrapped
            ' second line can show.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' The connection stays open through the fill and the grid formatting, and is closed here
        ' once the report is shown.
        cn.Close()

        prjname = Nothing
        Exit Sub
' Execution only reaches this point on an error raised before the Resume Next above, because the
' success path leaves through Exit Sub.
LoadFailed:
        cn.Close()
        Throw Err.GetException()
    End Sub
End Module
