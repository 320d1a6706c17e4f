' Builds an HSN-wise tax summary and shows it in a DataGridView. MR_HSNSUMMARY opens an OleDb
' connection and reads the year bounds from the first company row. It then lets the GSTR7 helpers
' shape and fill a table named SaleTable, binds that table to the grid, and sets header text,
' widths and alignment by fixed column and row index. MR_HSNCOLUMN1 and MR_HSNCOLUMN2 build an
' eleven-column layout with a three-row banner, and MR_HSNCOLUMN1 must run first because
' MR_HSNCOLUMN2 writes to column indexes 0 to 10. Every routine uses On Error Resume Next, so a
' failing statement is skipped and execution carries on with the next one.
Imports System.Data.OleDb
Imports System.ComponentModel
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds eleven columns. The first carries the summary title and the other ten have empty names,
    ''' which a DataTable replaces with default names such as Column1 when they are added, so the
    ''' repeated empty names do not clash.
    ''' </summary>
    Private Sub MR_HSNCOLUMN1(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For HSN(12)"))
        dtAdv.Columns.Add(New DataColumn(""))
        dtAdv.Columns.Add(New DataColumn(""))
        dtAdv.Columns.Add(New DataColumn(""))
        dtAdv.Columns.Add(New DataColumn(""))
        dtAdv.Columns.Add(New DataColumn(""))
        dtAdv.Columns.Add(New DataColumn(""))
        dtAdv.Columns.Add(New DataColumn(""))
        dtAdv.Columns.Add(New DataColumn(""))
        dtAdv.Columns.Add(New DataColumn(""))
        dtAdv.Columns.Add(New DataColumn(""))
    End Sub
    ''' <summary>
    ''' Appends three rows and labels them: row 0 holds the summary captions, row 1 is a blank
    ''' spacer, and row 2 holds the per-HSN column headings. It writes by absolute index 0 to 2, so
    ''' any rows already in the table would be overwritten while the new rows stay empty. It also
    ''' needs at least eleven columns, as made by MR_HSNCOLUMN1; with fewer, the out-of-range writes
    ''' are silently skipped.
    ''' </summary>
    Private Sub MR_HSNCOLUMN2(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim mdr As DataRow
        ' All three rows are added before any cell is written, so the second loop can address them
        ' by index.
        For mi As Integer = 0 To 2
            mdr = dtAdv.NewRow
            dtAdv.Rows.Add(mdr)
        Next
        For mi As Integer = 0 To 2
            If mi = 2 Then
                dtAdv.Rows.Item(mi).Item(0) = "HSN"
                dtAdv.Rows.Item(mi).Item(1) = "Description"
                dtAdv.Rows.Item(mi).Item(2) = "UQC"
                dtAdv.Rows.Item(mi).Item(3) = "Total Quantity"
                dtAdv.Rows.Item(mi).Item(4) = "Total Value"
                dtAdv.Rows.Item(mi).Item(5) = "Rate"
                dtAdv.Rows.Item(mi).Item(6) = "Taxable Value"
                dtAdv.Rows.Item(mi).Item(7) = "Integrated Tax Amount"
                dtAdv.Rows.Item(mi).Item(8) = "Central Tax Amount"
                dtAdv.Rows.Item(mi).Item(9) = "State/UT Tax Amount"
                dtAdv.Rows.Item(mi).Item(10) = "Cess Amount"
            Else
                ' Row 0 puts captions only above the columns that carry a total; columns 1, 2, 3
                ' and 5 stay empty.
                If mi = 0 Then
                    dtAdv.Rows.Item(mi).Item(0) = "No. of HSN"
                    dtAdv.Rows.Item(mi).Item(1) = ""
                    dtAdv.Rows.Item(mi).Item(2) = ""
                    dtAdv.Rows.Item(mi).Item(3) = ""
                    dtAdv.Rows.Item(mi).Item(4) = "Total Value"
                    dtAdv.Rows.Item(mi).Item(5) = ""
                    dtAdv.Rows.Item(mi).Item(6) = "Total Taxable Value"
                    dtAdv.Rows.Item(mi).Item(7) = "Total Integrated Tax"
                    dtAdv.Rows.Item(mi).Item(8) = "Total Central Tax"
                    dtAdv.Rows.Item(mi).Item(9) = "Total State/UT Tax"
                    dtAdv.Rows.Item(mi).Item(10) = "Total Cess"
                Else
                    dtAdv.Rows.Item(mi).Item(0) = ""
                    dtAdv.Rows.Item(mi).Item(1) = ""
                    dtAdv.Rows.Item(mi).Item(2) = ""
                    dtAdv.Rows.Item(mi).Item(3) = ""
                    dtAdv.Rows.Item(mi).Item(4) = ""
                    dtAdv.Rows.Item(mi).Item(5) = ""
                    dtAdv.Rows.Item(mi).Item(6) = ""
                    dtAdv.Rows.Item(mi).Item(7) = ""
                    dtAdv.Rows.Item(mi).Item(8) = ""
                    dtAdv.Rows.Item(mi).Item(9) = ""
                    dtAdv.Rows.Item(mi).Item(10) = ""
                End If
            End If
        Next
        mdr = Nothing
    End Sub
    ''' <summary>
    ''' Fills dg with the HSN summary. Every Ex, Nil, NonGst, NonOpt and lcr flag is passed
    ''' unchanged to MR_PrepairDataTableWithqueryGSTR7, and src only chooses the boolean that call
    ''' receives as its fourteenth argument.
    ''' </summary>
    Public Sub MR_HSNSUMMARY(ByVal dg As DataGridView, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal src As Integer = 0, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False)
        On Error Resume Next
        Dim mCnn As New OleDbConnection
        pmsOpenConnection(mCnn)
        Dim mdtSaleTable As New DataTable
        Dim mdtSaleTableAll As New DataTable
        Dim mdtSaleTableExtra As New DataTable
        Dim mdtGeneral As New DataTable

        mdtSaleTable = New DataTable
        mdtSaleTableAll = New DataTable
        mdtSaleTableExtra = New DataTable
        mdtGeneral = New DataTable

        mdtGeneral.Rows.Clear()
        mdtGeneral.Columns.Clear()
        ' Only the first company row is used, for the yearfrom and yearto dates passed below.
        mdtGeneral = pmsFillTable("Select * from company", mCnn)

        Dim i As Integer
        Dim mdtSaleTable11 As New DataTable
        mdtSaleTable11.Clear()
        mdtSaleTable11.Columns.Clear()
        mdtSaleTable11 = New DataTable
        mdtSaleTable11.TableName = "SaleTable"
        ' Runs on the connection opened above, before SaleTable is given any columns.
        pmsLoadGrossGSTR1(mCnn)
        ' Both column builders run on the same table, in this order, before any data is loaded
        ' into it.
        MR_CreateColumnForAdvanceDetailsGSTR77(mdtSaleTable11)
        MR_CreateColumnForAdvanceDetailsGSTR7(mdtSaleTable11)

        ' When src is 0, the call passes True as its fourteenth argument; any other value, for
        ' example src = 1, passes False, and the two calls are otherwise identical. If company
        ' returned no row, reading Rows(0) raises an error and On Error Resume Next skips the
        ' whole call, so nothing from it reaches the table.
        If src = 0 Then
            MR_PrepairDataTableWithqueryGSTR7(mdtSaleTable11, CDate(mdtGeneral.Rows(0).Item("yearfrom")), CDate(mdtGeneral.Rows(0).Item("yearto")), mCnn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, True, lcr, lcrall)
        Else
            MR_PrepairDataTableWithqueryGSTR7(mdtSaleTable11, CDate(mdtGeneral.Rows(0).Item("yearfrom")), CDate(mdtGeneral.Rows(0).Item("yearto")), mCnn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, False, lcr, lcrall)
        End If
        ' DataSource is cleared first because calling Rows.Clear on a bound DataGridView raises an
        ' error. Clearing the rows and columns also drops any earlier layout before the grid is
        ' rebound.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = mdtSaleTable11
        ' Headings of columns 1 to 9 are blanked, while column 0 keeps the header generated from
        ' its column name.
        dg.Columns.Item(1).HeaderText = ""
        dg.Columns.Item(2).HeaderText = ""
        dg.Columns.Item(3).HeaderText = ""
        dg.Columns.Item(4).HeaderText = ""
        dg.Columns.Item(5).HeaderText = ""
        dg.Columns.Item(6).HeaderText = ""
        dg.Columns.Item(7).HeaderText = ""
        dg.Columns.Item(8).HeaderText = ""
        dg.Columns.Item(9).HeaderText = ""
        ' Widths and alignments are set by position, so they follow the column order produced by
        ' the two column builders. Any column past index 9 keeps the grid defaults.
        dg.Columns.Item(0).Width = 140
        dg.Columns.Item(1).Width = 180
        dg.Columns.Item(2).Width = 90
        dg.Columns.Item(3).Width = 80
        dg.Columns.Item(4).Width = 100
        dg.Columns.Item(5).Width = 130
        dg.Columns.Item(6).Width = 130
        dg.Columns.Item(7).Width = 130
        dg.Columns.Item(8).Width = 130
        dg.Columns.Item(9).Width = 110
        ' Only columns 3 to 9 are right-aligned; columns 0 to 2 keep the default alignment.
        dg.Columns.Item(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight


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


        ' Rows 0 and 2 are centred across columns 0 to 9, and row 1 only in column 0. These fixed
        ' indexes assume the grid has at least three rows; with fewer, the resulting errors are
        ' skipped.
        dg.Rows.Item(0).Cells.Item(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter


        dg.Rows.Item(1).Cells.Item(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        dg.Rows.Item(2).Cells.Item(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' From row 3 onward, only the first cell of each row is centred. For example, with 7 rows,
        ' i takes the values 3, 4, 5 and 6. The RowCount > 2 guard skips the loop only when the
        ' loop condition would also fail at once.
        i = 3
        If dg.RowCount > 2 Then
            Do While i <= dg.RowCount - 1
                dg.Rows.Item(i).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                i = i + 1
            Loop
        End If
        ' Because On Error Resume Next carries execution past any earlier failure, this line is
        ' still reached and the connection is closed.
        mCnn.Close()
    End Sub

End Module
