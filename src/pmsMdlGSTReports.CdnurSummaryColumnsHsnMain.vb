' Builds report tables for a GST module and shows the HSN summary in a grid. Two private helpers
' shape a CDNUR summary table: the column helper must run first, because the row helper writes
' into positions 0 to 12 of the columns it creates. Two public entry points follow the same path.
' They open a connection, take the report period from the company table, build columns with
' MR_HSNCOLUMN1 and then MR_HSNCOLUMN2, and let a report routine fill the rows. They then rebind
' the grid and, when mrflag is True, restyle it by fixed column and row positions.
Imports System.Data.OleDb
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports brimeRa.clsFillExcel
Imports brimeRa.clsJson
Imports System.Math
Imports brimeRa.clsFillExcelClosed
Imports brimeRa.clsFillExcelNew1


Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Gives the table 13 Object-typed columns, a caption column followed by A1 to A12, so that
    ''' positions 0 to 12 match the cells MR_CreateColumnForAdvanceDetailsGSTR10 writes. Object
    ''' typing lets a single column hold text labels as well as numbers. If a column name already
    ''' exists, that Add fails and, under On Error Resume Next, only that column is skipped; the
    ''' rest are still added.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR1010(ByVal dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("Summary For CDNUR(9B)", GetType(System.Object)))

        ' These names carry no headings. The readable headings are stored as data in row 2 by
        ' MR_CreateColumnForAdvanceDetailsGSTR10.
        dtAdv.Columns.Add(New DataColumn("A1", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A7", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A8", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A9", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A10", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A11", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A12", GetType(System.Object)))
    End Sub

    ''' <summary>
    ''' Appends three rows and fills them as a header block. Row 0 holds summary labels, row 1 is a
    ''' blank spacer, and row 2 holds the per-column headings. It expects at least 13 columns; with
    ''' fewer, each write past the last column fails and is skipped. New rows go after any rows
    ''' already present, but the labels are written to Rows(0) through Rows(2), so the table must
    ''' start empty for the added rows to be the ones filled.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR10(ByVal dtMain As DataTable)
        On Error Resume Next

        Dim dRow As DataRow
        Dim i As Integer
        ' All three rows are added before any writes, because the next loop reads them by index
        ' through Rows(i).
        For i = 0 To 2
            dRow = dtMain.NewRow
            dtMain.Rows.Add(dRow)
        Next

        ' Each value of i takes exactly one branch: 2 gets the headings, 0 gets the summary
        ' labels, and 1 falls to the blank branch.
        For i = 0 To 2
            If i = 2 Then
                dtMain.Rows(i).Item(0) = "UR Type"
                dtMain.Rows(i).Item(1) = "Note/Refund Voucher Number"
                dtMain.Rows(i).Item(2) = "Note/Refund Voucher date"
                dtMain.Rows(i).Item(3) = "Document Type"
                dtMain.Rows(i).Item(4) = "Invoice/Advance Receipt Number"
                dtMain.Rows(i).Item(5) = "Invoice/Advance Receipt date"
                dtMain.Rows(i).Item(6) = "Place Of Supply"
                dtMain.Rows(i).Item(7) = "Note/Refund Voucher Value"
                dtMain.Rows(i).Item(8) = "Applicable % of Tax Rate"
                dtMain.Rows(i).Item(9) = "Rate"
                dtMain.Rows(i).Item(10) = "Taxable Value"
                dtMain.Rows(i).Item(11) = "Cess Amount"
                dtMain.Rows(i).Item(12) = "Pre GST"
            ElseIf i = 0 Then
                dtMain.Rows(i).Item(0) = ""
                dtMain.Rows(i).Item(1) = "No. of Notes/Vouchers"
                dtMain.Rows(i).Item(2) = ""
                dtMain.Rows(i).Item(3) = ""
                dtMain.Rows(i).Item(4) = "No. of Invoices"
                dtMain.Rows(i).Item(5) = ""
                dtMain.Rows(i).Item(6) = ""
                dtMain.Rows(i).Item(7) = "Total Note Value"
                dtMain.Rows(i).Item(8) = ""
                dtMain.Rows(i).Item(9) = ""
                dtMain.Rows(i).Item(10) = "Total Taxable Value"
                dtMain.Rows(i).Item(11) = "Total Cess"
                dtMain.Rows(i).Item(12) = ""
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

        dRow = Nothing
    End Sub


    ''' <summary>
    ''' Fills a fresh SaleTable with the HSN summary and binds it to dg. Every option flag,
    ''' including prjnm and hsnFromB2b, is passed to MR_HSNGSTREPORT unchanged. The grid's earlier
    ''' data and columns are always dropped, even when the report adds no rows.
    ''' </summary>
    Public Sub MR_HSNSUMMARYGST_MAIN(ByVal dg As DataGridView, Optional ByVal ExNilAll As Boolean = False,
                                            Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False,
                                            Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False,
                                            Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal src As Integer = 0, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS", Optional ByVal hsnFromB2b As Boolean = False)
        ' Any failing statement is skipped and the next one runs, so a short grid is styled only
        ' where it has cells. A company period that can't be read is told to the user once.
        On Error Resume Next

        ' One connection serves both the company query and the report routine, and it is closed at
        ' the end of this method.
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)

        Dim DTHSNSUMMARY As New DataTable
        Dim dtnew As New DataTable
        Dim dtall As New DataTable
        Dim dtcompany As New DataTable

        DTHSNSUMMARY = New DataTable
        dtnew = New DataTable
        dtall = New DataTable
        dtcompany = New DataTable

        dtcompany.Rows.Clear()
        dtcompany.Columns.Clear()

        ' All company rows are read, but only the first is used, for its yearfrom and yearto
        ' values.
        dtcompany = pmsFillTable("Select * from company", cn)
        If dtcompany.Rows.Count = 0 Then
            MsgBox("Company year details could not be loaded, so the report period is unknown.", MsgBoxStyle.Exclamation)
        End If

        Dim K As Integer

        Dim cTable As New DataTable
        cTable.Clear()
        cTable.Columns.Clear()
        cTable = New DataTable
        cTable.TableName = "SaleTable"

        ' The columns from MR_HSNCOLUMN1 come before those from MR_HSNCOLUMN2. The fixed positions
        ' 0 to 9 styled below depend on this order.
        MR_HSNCOLUMN1(cTable)

        MR_HSNCOLUMN2(cTable)

        ' src only selects the fourteenth argument: 0 passes True, and any other value, such as 1
        ' or -1, passes False. All other arguments are the same in both calls.
        If src = 0 Then
            ' The period is taken only from the first company row (yearfrom to yearto). With no
            ' company rows, the user is told, Rows(0) fails, this whole call is skipped, and the
            ' grid is bound to a table that has columns but no report rows.
            MR_HSNGSTREPORT(cTable, CDate(dtcompany.Rows(0).Item("yearfrom")), CDate(dtcompany.Rows(0).Item("yearto")), cn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn,
                                    NonGstAll, NonGstHsn, NonOpt, True, lcr, lcrall, mrflag, prjnm, hsnFromB2b)
        Else
            MR_HSNGSTREPORT(cTable, CDate(dtcompany.Rows(0).Item("yearfrom")), CDate(dtcompany.Rows(0).Item("yearto")), cn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn,
                                    NonGstAll, NonGstHsn, NonOpt, False, lcr, lcrall, mrflag, prjnm, hsnFromB2b)
        End If

        ' The old source is detached before the rows and columns are cleared, then cTable is
        ' bound, so the grid shows only what was built for this run.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = cTable

        ' Styling works only by position. It assumes at least ten columns and three rows; any
        ' index beyond the grid fails and only that statement is skipped.
        If mrflag = True Then
            ' Headers of columns 1 to 9 are blanked while column 0 keeps its name, so the header
            ' rows in the data can act as the visible headings.
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(5).HeaderText = ""
            dg.Columns(6).HeaderText = ""
            dg.Columns(7).HeaderText = ""
            dg.Columns(8).HeaderText = ""
            dg.Columns(9).HeaderText = ""

            ' The fixed widths add up to 1220 pixels across columns 0 to 9, for example 140 + 180
            ' + 90 + 80 + 100 + 4×130 + 110.
            dg.Columns(0).Width = 140
            dg.Columns(1).Width = 180
            dg.Columns(2).Width = 90
            dg.Columns(3).Width = 80
            dg.Columns(4).Width = 100
            dg.Columns(5).Width = 130
            dg.Columns(6).Width = 130
            dg.Columns(7).Width = 130
            dg.Columns(8).Width = 130
            dg.Columns(9).Width = 110

            ' Columns 3 to 9 default to right alignment for figures. Columns 0 to 2 keep the
            ' grid's default alignment.
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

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

            ' Cell styles take precedence over the column defaults set above, so every cell of row
            ' 0 is centred, including the normally right-aligned columns 3 to 9.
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

            ' In row 1 only the first cell is centred; its other cells keep their column defaults.
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Row 2 is centred in all ten cells, the same as row 0.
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

            ' From row 3 onward only the first cell is centred. For example, with RowCount 6 the
            ' loop runs for K = 3, 4 and 5 and stops when K reaches 6.
            K = 3
            If dg.RowCount > 2 Then
                While K <= dg.RowCount - 1
                    dg.Rows(K).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    K = K + 1
                End While
            End If
        End If

        ' Closing here runs even if earlier steps failed, because On Error Resume Next carries
        ' control to the end.
        cn.Close()
    End Sub

    ''' <summary>
    ''' Follows the same steps and styling as MR_HSNSUMMARYGST_MAIN; the only difference is that
    ''' rows are filled by MR_HSNGSTREPORT_B2B_B2C. A change to columns, positions or styling in one
    ''' of the two methods has to be copied to the other for both grids to match.
    ''' </summary>
    Public Sub MR_HSNSUMMARYGST_MAIN_B2B_B2C(ByVal dg As DataGridView, Optional ByVal ExNilAll As Boolean = False,
                                            Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False,
                                            Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False,
                                            Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal src As Integer = 0, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS", Optional ByVal hsnFromB2b As Boolean = False)
        ' As in the other summary method, failures are skipped, and a company period that can't be
        ' read is told to the user once.
        On Error Resume Next

        ' The connection is shared by the company query and the report routine, then closed on the
        ' last line.
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)

        Dim DTHSNSUMMARY As New DataTable
        Dim dtnew As New DataTable
        Dim dtall As New DataTable
        Dim dtcompany As New DataTable

        DTHSNSUMMARY = New DataTable
        dtnew = New DataTable
        dtall = New DataTable
        dtcompany = New DataTable

        dtcompany.Rows.Clear()
        dtcompany.Columns.Clear()

        ' Every company row is loaded, but only the first row's yearfrom and yearto set the
        ' period.
        dtcompany = pmsFillTable("Select * from company", cn)
        If dtcompany.Rows.Count = 0 Then
            MsgBox("Company year details could not be loaded, so the report period is unknown.", MsgBoxStyle.Exclamation)
        End If

        Dim K As Integer

        Dim cTable As New DataTable
        cTable.Clear()
        cTable.Columns.Clear()
        cTable = New DataTable
        cTable.TableName = "SaleTable"

        ' The positions styled below rely on MR_HSNCOLUMN1's columns coming before
        ' MR_HSNCOLUMN2's.
        MR_HSNCOLUMN1(cTable)

        MR_HSNCOLUMN2(cTable)

        ' As in the other method, src = 0 passes True as the fourteenth argument and any other
        ' value passes False; nothing else differs between the two calls.
        If src = 0 Then
            ' The period comes only from the first company row. If that row is missing, the user is
            ' told, this call is skipped and the grid gets an empty table.
            MR_HSNGSTREPORT_B2B_B2C(cTable, CDate(dtcompany.Rows(0).Item("yearfrom")), CDate(dtcompany.Rows(0).Item("yearto")), cn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn,
                                    NonGstAll, NonGstHsn, NonOpt, True, lcr, lcrall, mrflag, prjnm, hsnFromB2b)
        Else
            MR_HSNGSTREPORT_B2B_B2C(cTable, CDate(dtcompany.Rows(0).Item("yearfrom")), CDate(dtcompany.Rows(0).Item("yearto")), cn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn,
                                    NonGstAll, NonGstHsn, NonOpt, False, lcr, lcrall, mrflag, prjnm, hsnFromB2b)
        End If

        ' Detaching the source before clearing lets the rows and columns be removed, and binding
        ' cTable afterward leaves only this run's layout.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = cTable

        ' Applies the same positional styling as the other method and depends on at least ten
        ' columns and three rows. Out-of-range indices are skipped one statement at a time.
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

            dg.Columns(0).Width = 140
            dg.Columns(1).Width = 180
            dg.Columns(2).Width = 90
            dg.Columns(3).Width = 80
            dg.Columns(4).Width = 100
            dg.Columns(5).Width = 130
            dg.Columns(6).Width = 130
            dg.Columns(7).Width = 130
            dg.Columns(8).Width = 130
            dg.Columns(9).Width = 110

            ' Numeric columns 3 to 9 are right-aligned by default, and rows 0 and 2 override this
            ' per cell below.
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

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

            ' Row 0 is centred across all ten cells, and these cell styles override the column
            ' defaults.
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

            ' Only the first cell of row 1 is centred.
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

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

            ' Walks rows 3 through RowCount - 1 and centres only the first cell. With RowCount 4,
            ' only row 3 is visited.
            K = 3
            If dg.RowCount > 2 Then
                While K <= dg.RowCount - 1
                    dg.Rows(K).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    K = K + 1
                End While
            End If
        End If

        ' Closes the connection opened at the start, whether or not the report or the styling
        ' failed.
        cn.Close()
    End Sub

End Module
