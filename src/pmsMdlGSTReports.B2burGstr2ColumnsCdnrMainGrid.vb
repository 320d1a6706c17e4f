' Lays out DataTables and a DataGridView for purchase-side tax return grids. One helper adds a
' title column and sixteen generic columns, A1 to A16, to a table. Another writes a three-row
' header block into a table that already has at least seventeen columns: a row of total captions,
' a blank row and a row of per-invoice headings. The public routine reads the financial-year dates
' from the first company row, builds a table named SaleTable by calling MR_CDNRCOLUMNGST2,
' MR_CDNRCOLUMNGST22 and then MR_CDNRGST2, binds it to the grid and, when mrflag is set, applies
' fixed widths and alignments. Every routine runs under On Error Resume Next, so a statement that
' fails is skipped and the routine carries on.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds seventeen Object-typed columns to dtAdv, at positions 0 to 16. If dtAdv already has a
    ''' column with one of these names, that Add raises an error. Resume Next skips just that Add,
    ''' and the other columns are still added.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsPURGSTR22(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        ' The long-titled column must come first. Code that fills rows by index, such as
        ' MR_CreateColumnForAdvanceDetailsPURGSTR2, writes to positions 0 to 16 and relies on this
        ' order.
        dtAdv.Columns.Add(New System.Data.DataColumn("Summary Of Supplies From Unregistered Suppliers B2BUR(4B)", GetType(Object)))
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
        dtAdv.Columns.Add(New System.Data.DataColumn("A16", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Appends three rows to dtMain, then writes captions into Rows(0) to Rows(2) by position.
    ''' These are the new rows only when dtMain starts empty. If the table already holds two rows,
    ''' the captions overwrite those two rows and the first new row, and the last two new rows stay
    ''' null. The table needs at least seventeen columns. A missing index raises an error that is
    ''' swallowed, so that cell is left unset.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsPURGSTR2(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        ' All three rows are added before any cell is written, so Rows(0) to Rows(2) exist by the
        ' time the second loop indexes them.
        For i As Integer = 0 To 2
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
        Next
        ' Row 0 takes the total captions, row 1 is a spacer of empty strings, and row 2 takes the
        ' per-invoice headings. Columns with no total get empty strings in row 0: date, place,
        ' supply type, rate and eligibility. As a result, every cell in rows 0 and 1 is a string
        ' rather than DBNull.
        For iRow As Integer = 0 To 2
            If iRow = 2 Then
                dtMain.Rows(iRow)(0) = "Supplier Name"
                dtMain.Rows(iRow)(1) = "Invoice Number"
                dtMain.Rows(iRow)(2) = "Invoice date"
                dtMain.Rows(iRow)(3) = "Invoice Value"
                dtMain.Rows(iRow)(4) = "Place Of Supply"
                dtMain.Rows(iRow)(5) = "Supply Type"
                dtMain.Rows(iRow)(6) = "Rate"
                dtMain.Rows(iRow)(7) = "Taxable Value"
                dtMain.Rows(iRow)(8) = "Integrated Tax Paid"
                dtMain.Rows(iRow)(9) = "Central Tax Paid"
                dtMain.Rows(iRow)(10) = "State/UT Tax Paid"
                dtMain.Rows(iRow)(11) = "Cess Paid"
                dtMain.Rows(iRow)(12) = "Eligibility For ITC"
                dtMain.Rows(iRow)(13) = "Availed ITC Integrated Tax"
                dtMain.Rows(iRow)(14) = "Availed ITC Central Tax"
                dtMain.Rows(iRow)(15) = "Availed ITC State/UT Tax"
                dtMain.Rows(iRow)(16) = "Availed ITC Cess"
            ElseIf iRow = 0 Then
                dtMain.Rows(iRow)(0) = "No. of Suppliers"
                dtMain.Rows(iRow)(1) = "No. of Invoices (Of Reg Recipient)"
                dtMain.Rows(iRow)(2) = ""
                dtMain.Rows(iRow)(3) = "Total Invoice Value"
                dtMain.Rows(iRow)(4) = ""
                dtMain.Rows(iRow)(5) = ""
                dtMain.Rows(iRow)(6) = ""
                dtMain.Rows(iRow)(7) = "Total Taxable Value"
                dtMain.Rows(iRow)(8) = "Total Integrated Tax Paid"
                dtMain.Rows(iRow)(9) = "Total Central Tax Paid"
                dtMain.Rows(iRow)(10) = "Total TState/UT Tax Paid"
                dtMain.Rows(iRow)(11) = "Total Cess Paid"
                dtMain.Rows(iRow)(12) = ""
                dtMain.Rows(iRow)(13) = "Total Availed ITC Integrated Tax"
                dtMain.Rows(iRow)(14) = "Total Availed ITC Central Tax"
                dtMain.Rows(iRow)(15) = "Total Availed ITC State/UT Tax"
                dtMain.Rows(iRow)(16) = "Total Availed ITC Cess"
            Else
                dtMain.Rows(iRow)(0) = ""
                dtMain.Rows(iRow)(1) = ""
                dtMain.Rows(iRow)(2) = ""
                dtMain.Rows(iRow)(3) = ""
                dtMain.Rows(iRow)(4) = ""
                dtMain.Rows(iRow)(5) = ""
                dtMain.Rows(iRow)(6) = ""
                dtMain.Rows(iRow)(7) = ""
                dtMain.Rows(iRow)(8) = ""
                dtMain.Rows(iRow)(9) = ""
                dtMain.Rows(iRow)(10) = ""
                dtMain.Rows(iRow)(11) = ""
                dtMain.Rows(iRow)(12) = ""
                dtMain.Rows(iRow)(13) = ""
                dtMain.Rows(iRow)(14) = ""
                dtMain.Rows(iRow)(15) = ""
                dtMain.Rows(iRow)(16) = ""
            End If
        Next
        dr = Nothing
    End Sub
    ''' <summary>
    ''' Fills dg with the report for the company's financial year. mrflag is passed on to
    ''' MR_CDNRGST2, and it also turns on the fixed layout block below.
    ''' </summary>
    Public Sub MR_CDNRGST2_MAIN(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
        On Error Resume Next
        Dim dtmain As New DataTable
        Dim dtinv As New DataTable
        Dim dtitm As New DataTable
        Dim dtComp As New DataTable
        Dim i As Integer
        Dim cn As New OleDbConnection
        ' The same connection is used by pmsFillTable and MR_CDNRGST2 and is closed at the end of
        ' this routine.
        pmsOpenConnection(cn)
        dtmain = New DataTable
        dtinv = New DataTable
        dtitm = New DataTable
        dtComp = New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        ' Only the first company row is read, for its yearfrom and yearto dates. If the table is
        ' empty or CDate fails, the error occurs while the arguments of the MR_CDNRGST2 call are
        ' being evaluated. Resume Next then skips the whole call, and dtSale keeps only what the
        ' two column routines produced.
        dtComp = pmsFillTable("Select * from company", cn)
        Dim dtSale As New DataTable
        dtSale.Clear()
        dtSale.Columns.Clear()
        dtSale = New DataTable
        dtSale.TableName = "SaleTable"
        ' The two column routines run first, on the same table. MR_CDNRGST2 then receives that
        ' table, the year range, the open connection and mrflag.
        MR_CDNRCOLUMNGST2(dtSale)
        MR_CDNRCOLUMNGST22(dtSale)
        MR_CDNRGST2(dtSale, CDate(dtComp.Rows(0)("yearfrom")), CDate(dtComp.Rows(0)("yearto")), cn, mrflag)
        ' DataSource is cleared first because a DataGridView rejects Rows.Clear while it is
        ' data-bound. Binding to dtSale afterwards builds the grid's columns from the table.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtSale
        ' The block below indexes columns 0 to 13 and rows 0 to 2 directly. If the bound table has
        ' fewer, only the out-of-range statements are skipped, and the rest of the layout still
        ' applies.
        If mrflag = True Then
            ' Header text is blanked for columns 1 to 13 only. Column 0 keeps the header taken
            ' from its DataTable column name.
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
            ' These column defaults right-align columns 8, 10, 11 and 12 and centre column 9 in
            ' every row. The per-cell styles set next take precedence over them for the cells they
            ' touch.
            dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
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
            dg.Columns(13).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' In rows 0 and 2 all fourteen cells are centred, while row 1 centres only cells 0, 1,
            ' 2 and 4.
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
            dg.Rows(0).Cells(13).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' From row index 3 onward, cells 3, 5 and 6 are centred. With RowCount 6 the loop
            ' visits rows 3, 4 and 5. With RowCount 3 the loop condition fails at once. Below 3
            ' the guard skips the loop.
            i = 3
            If dg.RowCount > 2 Then
                Do While i <= dg.RowCount - 1
                    dg.Rows(i).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(i).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(i).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    i = i + 1
                Loop
            End If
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
            dg.Rows(2).Cells(13).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Row 2 is made 30 pixels high and cell 9 may wrap, so its heading can take a second
            ' line within the 70-pixel width set for column 9.
            dg.Rows(2).Cells(9).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' Because errors resume, this line is reached even when earlier steps failed, so the
        ' connection opened at the top is still closed.
        cn.Close()
    End Sub
End Module
