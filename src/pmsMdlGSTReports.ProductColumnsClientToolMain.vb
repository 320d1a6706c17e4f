' Builds a GST report table from the database and shows it in a DataGridView, with a helper that
' gives a product table its nine required columns. The main routine opens one OleDb connection and
' reads the financial year bounds from the first company row. It creates an empty table named
' SaleTable, has MRV_CLIENTTOOLCOLUMN1 lay out its columns, and then passes it to MRV_CLIENTTOOL
' to be filled for the given bill number and option flags. Only a failure during that fill is
' raised to the caller. After it the table is bound to the grid and, when mrflag is set, the grid
' is restyled by fixed column and row positions.
Option Explicit On
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Appends nine columns, each typed Object so that any value or DBNull can be stored. The
    ''' trailing asterisk is part of every column name, so code that looks these columns up must use
    ''' the exact text. Adding a name the table already has fails, and On Error Resume Next skips
    ''' just that Add.
    ''' </summary>
    Private Sub MRV_PRODUCTTOOLCOLUMN1(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Product Name *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Measuring Unit *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Description *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("HSN Code *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CGST Rate *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SGST Rate *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("IGST Rate *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CESS *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Cess Advol *", GetType(Object)))
    End Sub

    ''' <summary>
    ''' src chooses the Boolean passed to MRV_CLIENTTOOL: 0 passes True, and any other value passes
    ''' False. The other flags and prjnm go through to MRV_CLIENTTOOL unchanged, and mrflag also
    ''' switches on the grid styling below.
    ''' </summary>
    Sub MRV_CLIENTTOOL_MAIN(dg As DataGridView, prjname As String, bill_no As String, dtMn As DataTable, Optional src As Integer = 0, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional mrflag As Boolean = False, Optional prjnm As String = "PMS")
        ' Any failing statement is skipped and the next one runs, so an out-of-range grid index
        ' produces a partly filled grid rather than an error.
        On Error Resume Next

        ' The one connection serves both the company query and the fill, and it is closed before
        ' either exit from the routine.
        Dim dbCn As New OleDb.OleDbConnection
        pmsOpenConnection(dbCn)

        Dim dtRec   As DataTable = New DataTable
        Dim dtRec2   As DataTable = New DataTable
        Dim dtRec3   As DataTable = New DataTable
        Dim dtcmp   As DataTable = New DataTable

        dtRec = New DataTable
        dtRec2 = New DataTable
        dtRec3 = New DataTable

        dtcmp = New DataTable

        dtcmp.Rows.Clear()
        dtcmp.Columns.Clear()
        ' The query result replaces the empty table made above; only the yearfrom and yearto of
        ' its first row are read.
        dtcmp = pmsFillTable("Select * from company", dbCn)
        Dim dtAdv As DataTable

        dtAdv = New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()
        dtAdv = New DataTable
        dtAdv.TableName = "SaleTable"
        ' Columns come from MRV_CLIENTTOOLCOLUMN1, not from the product helper above, so the
        ' positional grid layout below depends on that column order.
        MRV_CLIENTTOOLCOLUMN1(dtAdv)
        ' Clearing here discards any error from the connection, the company query or the column
        ' setup, so the check after the fill reacts only to failures in the fill call itself.
        Err.Clear()

        ' If the company table has no rows, Rows(0) fails while the arguments are evaluated. The
        ' call is then skipped and Err is set, so the block below raises that error instead of
        ' showing an empty grid.
        If src = 0 Then
            MRV_CLIENTTOOL(dtAdv, CDate(dtcmp.Rows(0)("yearfrom")), CDate(dtcmp.Rows(0)("yearto")), dbCn, bill_no, dtMn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            MRV_CLIENTTOOL(dtAdv, CDate(dtcmp.Rows(0)("yearfrom")), CDate(dtcmp.Rows(0)("yearto")), dbCn, bill_no, dtMn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If
        ' Err.GetException keeps the original exception. On Error GoTo 0 is needed so that Throw
        ' leaves this routine instead of being skipped by Resume Next.
        If Err.Number <> 0 Then
            Dim fillErr As Exception = Err.GetException()
            dbCn.Close()
            On Error GoTo 0
            Throw fillErr
        End If
        ' DataSource must be cleared first, because Rows.Clear on a data-bound grid throws. Here
        ' that error would be silently skipped, leaving the old rows in place.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv

        ' This styling addresses columns 0 to 12 and rows 0 to 2 by position, so it expects at
        ' least 13 columns and three rows. With fewer, each out-of-range statement is skipped and
        ' the rest still apply.
        If mrflag = True Then
            ' Column 0 keeps its bound column name as header, while columns 1 to 12 get blank
            ' headers.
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

            ' Widths are in pixels; columns 0 to 12 add up to 1350.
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

            ' Rows 0 and 2 get every cell centered. This overrides the right alignment set above
            ' for columns 4, 10, 11 and 12 in those rows, since a cell's own style takes
            ' precedence over the column default.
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


            ' In row 1 only cells 0 and 2 are centered; its other cells keep the column alignment.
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

            ' Wrapping lets the text in row 2, column 7 (a 70-pixel column) break onto a second
            ' line, and the 30-pixel row height gives room for it.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If

        ' The connection is closed here on the normal path; the error path closes it before
        ' raising.
        dbCn.Close()
        prjname = Nothing

        Exit Sub


    End Sub


End Module
