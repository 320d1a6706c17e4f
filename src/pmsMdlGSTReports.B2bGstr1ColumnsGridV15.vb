' Builds and formats the B2B summary grid of the sales report. MR_B2BGST_Vr1_5 opens a connection
' and reads the year range from the first company row. Other routines then create the columns of a
' table named SaleTable and fill it. The table is bound to the grid, and header text, widths and
' alignment are set by fixed column and row index. The two private helpers give a thirteen-column
' layout and a three-row heading block: summary labels, a blank row and column headings. These
' match the thirteen columns the grid formatting addresses.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds thirteen Object columns: the first is named with the summary caption, then A1 to A12.
    ''' The order of the adds fixes indexes 0 to 12, which MR_B2BCOLUMN2_Vr1_5 writes by position.
    ''' Object typing lets one column hold label text and other values alike.
    ''' </summary>
    Private Sub MR_B2BCOLUMN1_Vr1_5(ByVal dtAdv As DataTable)
        ' If a column name already exists, Columns.Add throws a DuplicateNameException; Resume
        ' Next skips only that column and the remaining adds still run.
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("Summary For B2B(4)", GetType(Object)))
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
    End Sub
    ''' <summary>
    ''' Appends three rows, then writes them by index: row 0 gets summary labels, row 1 only empty
    ''' strings, row 2 per-column headings. It expects an empty table with at least thirteen
    ''' columns. If rows already exist, Rows(0) to Rows(2) hit the old rows, and the three new ones
    ''' stay unset at the end. With fewer columns, Item(n) throws and Resume Next drops that label.
    ''' </summary>
    Private Sub MR_B2BCOLUMN2_Vr1_5(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim drw As DataRow
        For i As Integer = 0 To 2
            drw = dtMain.NewRow
            dtMain.Rows.Add(drw)
        Next
        For i As Integer = 0 To 2
            ' The branches test 2, then 0, so the Else branch handles only i = 1.
            If i = 2 Then
                dtMain.Rows(i).Item(0) = "GSTIN/UIN of Recipient"
                dtMain.Rows(i).Item(1) = "Receiver Name"
                dtMain.Rows(i).Item(2) = "Invoice Number"
                dtMain.Rows(i).Item(3) = "Invoice date"
                dtMain.Rows(i).Item(4) = "Invoice Value"
                dtMain.Rows(i).Item(5) = "Place Of Supply"
                dtMain.Rows(i).Item(6) = "Reverse Charge"
                dtMain.Rows(i).Item(7) = "Applicable % of Tax Rate"
                dtMain.Rows(i).Item(8) = "Invoice Type"
                dtMain.Rows(i).Item(9) = "E-Commerce GSTIN"
                dtMain.Rows(i).Item(10) = "Rate"
                dtMain.Rows(i).Item(11) = "Taxable Value"
                dtMain.Rows(i).Item(12) = "Cess Amount"
            ElseIf i = 0 Then
                dtMain.Rows(i).Item(0) = "No. of Recipients"
                ' The gaps in the summary row are set to empty strings rather than left as DBNull.
                dtMain.Rows(i).Item(1) = ""
                dtMain.Rows(i).Item(2) = "No. of Invoices"
                dtMain.Rows(i).Item(3) = ""
                dtMain.Rows(i).Item(4) = "Total Invoice Value"
                dtMain.Rows(i).Item(5) = ""
                dtMain.Rows(i).Item(6) = ""
                dtMain.Rows(i).Item(7) = ""
                dtMain.Rows(i).Item(8) = ""
                dtMain.Rows(i).Item(9) = ""
                dtMain.Rows(i).Item(10) = ""
                dtMain.Rows(i).Item(11) = "Total Taxable Value"
                dtMain.Rows(i).Item(12) = "Total Cess"

            Else
                dtMain.Rows(i).Item(0) = ""
                dtMain.Rows(i).Item(1) = ""
                dtMain.Rows(i).Item(2) = ""
                dtMain.Rows(i).Item(3) = ""
                dtMain.Rows(i).Item(4) = ""
                dtMain.Rows(i).Item(5) = ""
                dtMain.Rows(i).Item(6) = ""
                dtMain.Rows(i).Item(7) = ""
                dtMain.Rows(i).Item(8) = ""
                dtMain.Rows(i).Item(9) = ""
                dtMain.Rows(i).Item(10) = ""
                dtMain.Rows(i).Item(11) = ""
                dtMain.Rows(i).Item(12) = ""
            End If
        Next
        drw = Nothing
    End Sub
    ''' <summary>
    ''' The sixth argument of the preparing routine is True when src is 0 and False for any other
    ''' value. The nine exclusion and nil flags pass through unchanged.
    ''' </summary>
    Public Sub MR_B2BGST_Vr1_5(ByVal dg As DataGridView, prjname As String, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False _
                       , Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False _
                       , Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)
        ' A failure before the data is prepared, e.g. a missing company row, is shown once. After
        ' it every failure is ignored and execution moves to the next statement, so a short table
        ' or a failed query still ends with a partly formatted grid and the connection closed.
        On Error GoTo DataFailed

        Dim cn As New OleDb.OleDbConnection
        pmsOpenConnection(cn)
        Dim DtTemp As New DataTable
        Dim dtNew As New DataTable
        Dim dtTemp1 As New DataTable
        Dim dtTemp2 As New DataTable


        DtTemp = New DataTable
        dtNew = New DataTable
        dtTemp1 = New DataTable
        dtTemp2 = New DataTable

        dtTemp2.Rows.Clear()
        dtTemp2.Columns.Clear()
        dtTemp2 = pmsFillTable("Select * from company", cn)

        Dim dtMain As New DataTable

        dtMain.Clear()
        dtMain.Columns.Clear()

        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        pmsLoadGrossGSTR1(cn)
        MR_CreateColumnForAdvanceDetailsGSTR11_Vr1_5(dtMain)
        MR_CreateColumnForAdvanceDetailsGSTR1_Vr1_5(dtMain)


        ' CDate converts yearfrom and yearto from the first company row; a DBNull there fails the
        ' conversion and jumps to DataFailed.
        If src = 0 Then
            MR_PrepairDataTableWithqueryGSTR1_Vr1_5(dtMain, CDate(dtTemp2.Rows(0)("yearfrom")), CDate(dtTemp2.Rows(0)("yearto")), prjname, cn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        Else
            MR_PrepairDataTableWithqueryGSTR1_Vr1_5(dtMain, CDate(dtTemp2.Rows(0)("yearfrom")), CDate(dtTemp2.Rows(0)("yearto")), prjname, cn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        End If
' Reached both by falling through and by Resume from DataFailed, so formatting runs on either
' path.
DataPrepared:
        On Error Resume Next

        ' The DataSource is dropped before Rows.Clear and Columns.Clear because clearing the rows
        ' of a bound DataGridView throws; under Resume Next that would be skipped silently and old
        ' columns could stay.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' With AutoGenerateColumns on (the default), binding makes one grid column per DataTable
        ' column in order. Every index below therefore assumes dtMain has at least thirteen
        ' columns and three rows.
        dg.DataSource = dtMain
        ' Column 0 keeps the header taken from its DataTable column name. The other headers are
        ' blanked, so the visible headings come from the data rows.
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

        ' The widths add up to 1350 pixels: 120 + 170 + 105 + 75 + 130 + 120 + 100 + 70 + 70 + 130
        ' + 50 + 125 + 85.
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

        ' These column defaults apply to every cell. The per-cell styles set below take precedence
        ' over them for the cells they touch.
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

        ' Rows 0 and 2 are centered in all thirteen cells; in the layout MR_B2BCOLUMN2_Vr1_5
        ' writes, these are the summary label row and the column heading row.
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


        ' Row 1 centers only cells 0 and 2, which sit under the No. of Recipients and No. of
        ' Invoices labels in that layout. Its other cells keep the column defaults, e.g. cell 4
        ' stays right aligned.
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

        ' Wrapping plus a 30 pixel row lets a long heading fit the 70 pixel column 7, such as
        ' Applicable % of Tax Rate in the MR_B2BCOLUMN2_Vr1_5 layout.
        dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Height = 30


        cn.Close()
        prjname = Nothing
        ' Keeps the normal path from running into the message under DataFailed.
        Exit Sub
DataFailed:
        ' The loader says its own failures, which do not come here. The grid is still bound,
        ' as the callers copy it to the b2b sheet.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' Resume clears the error state. The On Error Resume Next after the label then replaces
        ' this handler, so a later failure cannot loop back here.
        Resume DataPrepared
    End Sub


End Module
