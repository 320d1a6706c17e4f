' Builds and displays GST report tables in this part of the pmsMdlGSTReports module. Two private
' helpers lay out a CDNUR (9B) summary sheet: one adds thirteen Object-typed columns, and the
' other appends three rows and fills them with caption text. The public routine opens an OleDb
' connection and reads the company year range. It then runs pmsLoadGrossGSTR1, has
' MR_HSNCOLUMN1_Vr1_5 and MR_HSNCOLUMN2_Vr1_5 shape a table that MR_HSNGSTREPORT_Vr1_5 fills, and
' binds that table to the given grid. All three use On Error Resume Next, so any failing statement
' is skipped and the next one runs.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Math

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds a title column and the twelve columns A1 to A12, all typed Object so cells can hold
    ''' caption strings and numbers alike. A second call on the same table raises a duplicate-name
    ''' error on each Add, and On Error Resume Next skips it, so the table keeps its thirteen
    ''' columns unchanged.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR1010_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New System.Data.DataColumn("Summary For CDNUR(9B)", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A1", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A2", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A3", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A4", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A5", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A6", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A7", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A8", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A9", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A10", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A11", GetType(System.Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("A12", GetType(System.Object)))
    End Sub

    ''' <summary>
    ''' Expects at least thirteen columns, since item indexes 0 to 12 are written; the column helper
    ''' above provides exactly that many. Rows are addressed by absolute index 0 to 2, so the
    ''' captions land in the table's first three rows, which on an empty table are the three rows
    ''' just appended.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR10_Vr1_5(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim drMain As DataRow
        ' The three rows must exist before the second loop, because Rows(intI) on a missing row
        ' would fail and be skipped silently.
        For i As Integer = 0 To 2
            drMain = dtMain.NewRow
            dtMain.Rows.Add(drMain)
        Next

        For intI As Integer = 0 To 2
            ' Row 2 carries one caption per column, while row 0 holds group captions and row 1
            ' stays blank, giving a two-line header with a spacer between.
            If intI = 2 Then
                dtMain.Rows(intI).Item(0) = "UR Type"
                dtMain.Rows(intI).Item(1) = "Note/Refund Voucher Number"
                dtMain.Rows(intI).Item(2) = "Note/Refund Voucher date"
                dtMain.Rows(intI).Item(3) = "Document Type"
                dtMain.Rows(intI).Item(4) = "Invoice/Advance Receipt Number"
                dtMain.Rows(intI).Item(5) = "Invoice/Advance Receipt date"
                dtMain.Rows(intI).Item(6) = "Place Of Supply"
                dtMain.Rows(intI).Item(7) = "Note/Refund Voucher Value"
                dtMain.Rows(intI).Item(8) = "Applicable % of Tax Rate"
                dtMain.Rows(intI).Item(9) = "Rate"
                dtMain.Rows(intI).Item(10) = "Taxable Value"
                dtMain.Rows(intI).Item(11) = "Cess Amount"
                dtMain.Rows(intI).Item(12) = "Pre GST"
            Else
                ' Row 0 puts captions only over columns 1, 4, 7, 10 and 11; the other cells get
                ' empty strings rather than being left DBNull.
                If intI = 0 Then
                    dtMain.Rows(intI).Item(0) = ""
                    dtMain.Rows(intI).Item(1) = "No. of Notes/Vouchers"
                    dtMain.Rows(intI).Item(2) = ""
                    dtMain.Rows(intI).Item(3) = ""
                    dtMain.Rows(intI).Item(4) = "No. of Invoices"
                    dtMain.Rows(intI).Item(5) = ""
                    dtMain.Rows(intI).Item(6) = ""
                    dtMain.Rows(intI).Item(7) = "Total Note Value"
                    dtMain.Rows(intI).Item(8) = ""
                    dtMain.Rows(intI).Item(9) = ""
                    dtMain.Rows(intI).Item(10) = "Total Taxable Value"
                    dtMain.Rows(intI).Item(11) = "Total Cess"
                    dtMain.Rows(intI).Item(12) = ""
                Else
                    ' Row 1 is filled with empty strings in every column, so all thirteen cells
                    ' hold text instead of DBNull.
                    dtMain.Rows(intI).Item(0) = ""
                    dtMain.Rows(intI).Item(1) = ""
                    dtMain.Rows(intI).Item(2) = ""
                    dtMain.Rows(intI).Item(3) = ""
                    dtMain.Rows(intI).Item(4) = ""
                    dtMain.Rows(intI).Item(5) = ""
                    dtMain.Rows(intI).Item(6) = ""
                    dtMain.Rows(intI).Item(7) = ""
                    dtMain.Rows(intI).Item(8) = ""
                    dtMain.Rows(intI).Item(9) = ""
                    dtMain.Rows(intI).Item(10) = ""
                    dtMain.Rows(intI).Item(11) = ""
                    dtMain.Rows(intI).Item(12) = ""
                End If
            End If
        Next
        drMain = Nothing
    End Sub

    ''' <summary>
    ''' Fills the grid with the HSN summary. The eight exempt, nil and non-GST flags plus NonOpt,
    ''' lcr, lcrall and mrflag pass unchanged to MR_HSNGSTREPORT_Vr1_5, and src only chooses that
    ''' call's tenth argument. mrflag also turns on the grid layout at the end.
    ''' </summary>
    Public Sub MR_HSNSUMMARYGST_MAIN_Vr1_5(dg As DataGridView,
                                Optional ExNilAll As Boolean = False,
                                Optional ExNilHsn As Boolean = False,
                                Optional ExAll As Boolean = False,
                                Optional ExHsn As Boolean = False,
                                Optional NilAll As Boolean = False,
                                Optional NilHsn As Boolean = False,
                                Optional NonGstAll As Boolean = False,
                                Optional NonGstHsn As Boolean = False,
                              Optional NonOpt As Boolean = False,
                              Optional src As Integer = 0, Optional lcr As Boolean = False, Optional lcrall As Boolean = False, Optional mrflag As Boolean = False)
        ' If the company query returns no row, dtCompany.Rows(0) raises an error and the report
        ' call is skipped, so the grid is bound to a table with columns but no report rows.
        On Error Resume Next
        Dim cn As New OleDbConnection
        mdlCommon.pmsOpenConnection(cn)
        Dim dtSales As New DataTable
        Dim dtExempt As New DataTable
        Dim dtNil As New DataTable
        Dim dtNonGst As New DataTable

        dtSales = New DataTable
        dtExempt = New DataTable
        dtNil = New DataTable
        dtNonGst = New DataTable
        Dim dtCompany As New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' The table built above is replaced by pmsFillTable's result, and only its first row's
        ' yearfrom and yearto are used, as the period bounds for the report.
        dtCompany = pmsFillTable("Select * from company", cn)

        Dim t, j As Integer

        Dim dtHSNCOLUMN As New DataTable
        dtHSNCOLUMN.Clear()
        dtHSNCOLUMN.Columns.Clear()
        dtHSNCOLUMN = New DataTable
        ' The table is named before any columns are added, so later code that looks it up by name
        ' finds "SaleTable".
        dtHSNCOLUMN.TableName = "SaleTable"

        ' Runs on the same open connection before the report table is built, so it completes
        ' first.
        pmsLoadGrossGSTR1(cn)

        ' The two column builders run in this order, and the resulting column positions are what
        ' the index-based formatting below relies on.
        MR_HSNCOLUMN1_Vr1_5(dtHSNCOLUMN)
        MR_HSNCOLUMN2_Vr1_5(dtHSNCOLUMN)

        ' src = 0 passes True as the tenth argument to the report builder; any other value, such
        ' as 1 or -1, passes False. Every other argument is identical in both branches.
        If src = 0 Then
            MR_HSNGSTREPORT_Vr1_5(dtHSNCOLUMN, dtCompany.Rows(0)("yearfrom"), dtCompany.Rows(0)("yearto"), cn,
                          ExNilAll,
                                  ExNilHsn,
                                  ExAll,
                                  ExHsn,
                                  NilAll,
                                  NilHsn,
                                  NonGstAll,
                                  NonGstHsn, NonOpt, True, lcr, lcrall, mrflag)
        Else
            MR_HSNGSTREPORT_Vr1_5(dtHSNCOLUMN, dtCompany.Rows(0)("yearfrom"), dtCompany.Rows(0)("yearto"), cn,
                          ExNilAll,
                                  ExNilHsn,
                                  ExAll,
                                  ExHsn,
                                  NilAll,
                                  NilHsn,
                                  NonGstAll,
                                  NonGstHsn, NonOpt, False, lcr, lcrall, mrflag)
        End If
        ' The DataSource is cleared first because a data-bound DataGridView does not allow
        ' Rows.Clear; once unbound, rows and columns can be removed and the new binding supplies
        ' the columns.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtHSNCOLUMN

        ' Blanks the header text of columns 1 to 9 and keeps column 0's header. It sets fixed
        ' widths, right-aligns columns 3 to 9 and centres the header cells. It also fully centres
        ' rows 0 and 2, while row 1 only has column 0 centred. The grid needs at least ten columns
        ' and three rows, and any missing index raises an error that is skipped statement by
        ' statement.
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
            ' Every row from index 3 to the last gets column 0 centred. For example, a RowCount of
            ' 6 centres rows 3, 4 and 5, then IntI becomes 6, and 6 > 5 ends the loop.
            Dim IntI As Integer = 3

            ' With exactly three rows, IntI = 3 already exceeds RowCount - 1 = 2, so the loop body
            ' never runs. RowCount includes the new-row placeholder when the grid shows one.
            If dg.RowCount > 2 Then
                While Not IntI > dg.RowCount - 1
                    dg.Rows(IntI).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    IntI = IntI + 1
                End While
            End If
        End If

        ' This line still runs after any earlier skipped error, so the connection opened by
        ' pmsOpenConnection is closed on every path through the routine.
        cn.Close()
    End Sub

End Module
