' Builds a credit/debit note report table and shows it in a supplied grid. The main routine opens
' an OleDb connection and reads the financial-year start and end from the first company row. It
' passes those dates, a fresh table named SaleTable and the connection to the report routine, then
' binds the table to the grid. When the flag is set, it also blanks most headers and sets widths
' and alignment, styling the first three rows apart from the rest. Two private helpers build a
' separate 14-column layout: one adds the columns and the other writes three label rows into them,
' so the columns must exist before labeling.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds 14 Object-typed columns, a titled first one then A1 through A13, which match the 14
    ''' cells (indexes 0 to 13) that MR_CreateColumnForAdvanceDetailsGSTR4 fills. Adding a name that
    ''' is already present raises an error that On Error Resume Next skips, so a second call leaves
    ''' the existing columns in place without duplicates.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR44(ByVal dtAdv As System.Data.DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For CDNR(9B)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A7", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A8", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A9", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A10", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A11", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A12", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A13", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Appends three empty rows, then writes labels into Rows(0) to Rows(2) by index. These are the
    ''' new rows only when the table starts empty; if it already has rows, the earlier rows are
    ''' overwritten and the new ones stay blank. The table needs at least 14 columns, and any
    ''' missing cell index raises an error that is skipped, so a narrower table gets partial labels.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR4(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim dRow As DataRow
        Dim i As Integer = 0
        ' i takes 0, 1 and 2, so exactly three rows are added.
        Do While i <= 2
            dRow = dtMain.NewRow()
            dtMain.Rows.Add(dRow)
            i = i + 1
        Loop
        Dim j As Integer = 0
        Do While j <= 2
            ' j = 2 is the column-heading row, j = 0 the summary-caption row, and the remaining
            ' case (j = 1) is an all-blank spacer row.
            If j = 2 Then
                dtMain.Rows(j)(0) = "GSTIN/UIN of Recipient"
                dtMain.Rows(j)(1) = "Receiver Name"
                dtMain.Rows(j)(2) = "Invoice/Advance Receipt Number"
                dtMain.Rows(j)(3) = "Invoice/Advance Receipt date"
                dtMain.Rows(j)(4) = "Note/Refund Voucher Number"
                dtMain.Rows(j)(5) = "Note/Refund Voucher date"
                dtMain.Rows(j)(6) = "Document Type"
                dtMain.Rows(j)(7) = "Place Of Supply"
                dtMain.Rows(j)(8) = "Note/Refund Voucher Value"
                dtMain.Rows(j)(9) = "Applicable % of Tax Rate"
                dtMain.Rows(j)(10) = "Rate"
                dtMain.Rows(j)(11) = "Taxable Value"
                dtMain.Rows(j)(12) = "Cess Amount"
                dtMain.Rows(j)(13) = "Pre GST"
            Else
                If j = 0 Then
                    dtMain.Rows(j)(0) = "No. of Recipients"
                    dtMain.Rows(j)(1) = ""
                    dtMain.Rows(j)(2) = "No. of Invoices"
                    dtMain.Rows(j)(3) = ""
                    dtMain.Rows(j)(4) = "No. of Notes/Vouchers"
                    dtMain.Rows(j)(5) = ""
                    dtMain.Rows(j)(6) = ""
                    dtMain.Rows(j)(7) = ""
                    dtMain.Rows(j)(8) = "Total Note/Refund Voucher Value"
                    dtMain.Rows(j)(9) = ""
                    dtMain.Rows(j)(10) = ""
                    dtMain.Rows(j)(11) = "Total Taxable Value"
                    dtMain.Rows(j)(12) = "Total Cess"
                    dtMain.Rows(j)(13) = ""
                Else
                    dtMain.Rows(j)(0) = ""
                    dtMain.Rows(j)(1) = ""
                    dtMain.Rows(j)(2) = ""
                    dtMain.Rows(j)(3) = ""
                    dtMain.Rows(j)(4) = ""
                    dtMain.Rows(j)(5) = ""
                    dtMain.Rows(j)(6) = ""
                    dtMain.Rows(j)(7) = ""
                    dtMain.Rows(j)(8) = ""
                    dtMain.Rows(j)(9) = ""
                    dtMain.Rows(j)(10) = ""
                    dtMain.Rows(j)(11) = ""
                    dtMain.Rows(j)(12) = ""
                    dtMain.Rows(j)(13) = ""
                End If
            End If
            j = j + 1
        Loop
        dRow = Nothing
    End Sub
    ''' <summary>
    ''' Builds the report table and binds it to dg; mrflag is passed on to the report routine and
    ''' also switches on the grid formatting below. Under On Error Resume Next each failing
    ''' statement is skipped and execution goes on, so the grid is still bound when an earlier step
    ''' fails.
    ''' </summary>
    Public Sub MR_CDNURGST_MAIN(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
        On Error Resume Next
        Dim dtMain As New System.Data.DataTable
        Dim dtImp As New System.Data.DataTable
        Dim dtImpAdd As New System.Data.DataTable
        Dim dtCom As New System.Data.DataTable
        Dim i As Integer
        Dim obj As New OleDbConnection
        ' The connection opened here stays open through the report call and is closed only at the
        ' end of this routine.
        mdlCommon.pmsOpenConnection(obj)
        dtMain = New System.Data.DataTable
        dtImp = New System.Data.DataTable
        dtImpAdd = New System.Data.DataTable()
        dtCom = New System.Data.DataTable()
        dtCom.Rows.Clear()
        dtCom.Columns.Clear()
        dtCom = mdlCommon.pmsFillTable("Select * from company", obj)
        Dim dtSales As System.Data.DataTable
        dtSales = New System.Data.DataTable
        dtSales.Clear()
        dtSales.Columns.Clear()
        dtSales = New System.Data.DataTable()
        dtSales.TableName = "SaleTable"
        ' The column routines run before the report call so the table already has its layout when
        ' the report routine receives it.
        MR_CDNURCOLUMN1(dtSales)
        MR_CDNURCOLUMN2(dtSales)
        ' CDate also raises on a null or non-date value, which likewise skips this whole call.
        MR_CDNURGSTREPORT(dtSales, CDate(dtCom.Rows(0).Item("yearfrom")), CDate(dtCom.Rows(0).Item("yearto")), obj, mrflag)
        ' Detaching DataSource first matters because Rows.Clear on a data-bound grid raises;
        ' clearing rows and columns then removes anything left from an earlier use before
        ' rebinding.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtSales
        If (mrflag = True) Then
            ' Headers of columns 1 to 12 are blanked while column 0 keeps its data column name.
            ' All index-based lines assume at least 13 grid columns, and each out-of-range index
            ' is skipped on its own.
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
            dg.Columns.Item(0).Width = 130
            dg.Columns.Item(1).Width = 170
            dg.Columns.Item(2).Width = 160
            dg.Columns.Item(3).Width = 160
            dg.Columns.Item(4).Width = 150
            dg.Columns.Item(5).Width = 85
            dg.Columns.Item(6).Width = 130
            dg.Columns.Item(7).Width = 170
            dg.Columns.Item(8).Width = 70
            dg.Columns.Item(9).Width = 50
            dg.Columns.Item(10).Width = 115
            dg.Columns.Item(11).Width = 80
            dg.Columns.Item(12).Width = 80

            ' Column defaults apply to every row unless a cell's own Style sets alignment. Rows 0
            ' and 2 below center every cell from 0 to 12, which overrides these right alignments
            ' in those rows.
            dg.Columns.Item(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns.Item(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns.Item(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns.Item(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns.Item(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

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
            ' Row 1 centers only cells 0, 1 and 3; its other cells keep the column defaults, so
            ' for example cell 7 stays right-aligned.
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Data rows start at index 3. For example, with RowCount 6, rows 3, 4 and 5 get cells
            ' 0, 2, 3, 4, 5 and 12 centered. Cells 7, 9, 10 and 11 stay right-aligned and cell 8
            ' stays centered from the column defaults.
            i = 3
            If dg.RowCount > 2 Then
                Do While (i <= dg.RowCount - 1)
                    dg.Rows(i).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(i).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(i).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(i).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(i).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(i).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    i = i + 1
                Loop
            End If

            ' Row 2 is styled outside the RowCount check, so a grid with fewer than three rows
            ' raises on each of these lines, and each one is skipped.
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
            ' Wrapping plus the 30-pixel row height lets the long heading in cell 8 show on two
            ' lines.
            dg.Rows(2).Cells(8).Style.WrapMode = DataGridViewTriState.[True]
            dg.Rows(2).Height = 30
        End If
        ' Close still runs after earlier errors because On Error Resume Next always continues to
        ' this line.
        obj.Close()
    End Sub

End Module
