' Builds a GSTR-1 style report in DataTables and shows it in a DataGridView. Two helpers shape
' tables: one adds a label column plus twelve generic columns, and the other appends three caption
' rows. The main routine opens an OleDb connection and reads the company year range. It then loads
' transactions with pmsLoadGrossGSTR1, builds the columns and fills the rows through
' MR_B2CLGSTREPORT_Vr1_5 on that same connection, binds the result, and optionally formats the
' first three rows as a header block. Every routine runs under On Error Resume Next, so a failing
' statement is skipped and the next one still runs.
Imports System.Data.OleDb
Partial Module dorlelioMdlGSTReports
    ''' <summary>
    ''' Adds thirteen columns, "Summary For B2B(4)" followed by A1 to A12, all typed Object so one
    ''' column can hold caption text in some rows and numbers in others. If a column name already
    ''' exists, that Add throws and is skipped, so calling this twice leaves the first set of
    ''' columns unchanged.
    ''' </summary>
    Friend Sub MR_CreateColumnForAdvanceDetailsGSTR11_Vr1_5(dtAdv As DataTable)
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
    ''' Despite the name, this adds rows rather than columns: three new rows become a caption block
    ''' with summary labels in row 0, a blank row 1 and column labels in row 2. The table needs at
    ''' least thirteen columns, such as those from the helper above; writes past the last column
    ''' fail and are skipped.
    ''' </summary>
    Friend Sub MR_CreateColumnForAdvanceDetailsGSTR1_Vr1_5(dtMain As DataTable)
        On Error Resume Next
        Dim r As DataRow
        ' All three rows are created before any are filled, because the second loop reaches them
        ' through Rows(i). The rows are appended at the end, but the values go to absolute indexes
        ' 0 to 2, so on a table that already has rows the captions land in its first rows.
        For i As Integer = 0 To 2
            r = dtMain.NewRow
            dtMain.Rows.Add(r)
        Next
        For i As Integer = 0 To 2
            If i = 2 Then
                dtMain.Rows(i)(0) = "GSTIN/UIN of Recipient"
                dtMain.Rows(i)(1) = "Receiver Name"
                dtMain.Rows(i)(2) = "Invoice Number"
                dtMain.Rows(i)(3) = "Invoice date"
                dtMain.Rows(i)(4) = "Invoice Value"
                dtMain.Rows(i)(5) = "Place Of Supply"
                dtMain.Rows(i)(6) = "Reverse Charge"
                dtMain.Rows(i)(7) = "Applicable % of Tax Rate"
                dtMain.Rows(i)(8) = "Invoice Type"
                dtMain.Rows(i)(9) = "E-Commerce GSTIN"
                dtMain.Rows(i)(10) = "Rate"
                dtMain.Rows(i)(11) = "Taxable Value"
                dtMain.Rows(i)(12) = "Cess Amount"

            ElseIf i = 0 Then
                ' Summary captions sit only over columns 0, 2, 4, 11 and 12, with empty strings
                ' between them so those cells show blank instead of DBNull.
                dtMain.Rows(i)(0) = "No. of Recipients"
                dtMain.Rows(i)(1) = ""
                dtMain.Rows(i)(2) = "No. of Invoices"
                dtMain.Rows(i)(3) = ""
                dtMain.Rows(i)(4) = "Total Invoice Value"
                dtMain.Rows(i)(5) = ""
                dtMain.Rows(i)(6) = ""
                dtMain.Rows(i)(7) = ""
                dtMain.Rows(i)(8) = ""
                dtMain.Rows(i)(9) = ""
                dtMain.Rows(i)(10) = ""
                dtMain.Rows(i)(11) = "Total Taxable Value"
                dtMain.Rows(i)(12) = "Total Cess"
            Else
                ' Row 1 is filled entirely with empty strings so it appears as a blank spacer
                ' under the summary captions.
                dtMain.Rows(i)(0) = ""
                dtMain.Rows(i)(1) = ""
                dtMain.Rows(i)(2) = ""
                dtMain.Rows(i)(3) = ""
                dtMain.Rows(i)(4) = ""
                dtMain.Rows(i)(5) = ""
                dtMain.Rows(i)(6) = ""
                dtMain.Rows(i)(7) = ""
                dtMain.Rows(i)(8) = ""
                dtMain.Rows(i)(9) = ""
                dtMain.Rows(i)(10) = ""
                dtMain.Rows(i)(11) = ""
                dtMain.Rows(i)(12) = ""
            End If
        Next
        r = Nothing
    End Sub

    ''' <summary>
    ''' Builds and displays the report. An src of 0 passes True as the report's sixth argument, and
    ''' any other value passes False. The exclusion flags are passed through unchanged. The mrflag
    ''' value also decides whether the grid gets header-style formatting.
    ''' </summary>
    Public Sub MR_B2CLGST_MAIN_Vr1_5(ByVal dg As DataGridView, ByVal prjname As String, Optional src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional mrflag As Boolean = False)
        On Error Resume Next
        Dim cnn As New OleDbConnection
        ' The connection opened here is shared by every later query and closed at the end. Because
        ' errors are skipped, the close still runs after a failed step.
        Call dorlelioOpenConnection(cnn)

        Dim tr As DataTable = New DataTable
        Dim c As DataTable = New DataTable
        Dim oth As DataTable = New DataTable
        Dim dtcompany As New DataTable


        tr = New DataTable
        c = New DataTable
        oth = New DataTable
        dtcompany = New DataTable

        dtcompany.Rows.Clear()
        dtcompany.Columns.Clear()
        ' Row 0 of the company table supplies yearfrom and yearto as the report's date range. If
        ' the table is empty, Rows(0) throws and the whole report call below is skipped, so the
        ' grid binds a table that has columns but no rows.
        dtcompany = dorlelioFillTable("Select * from company", cnn)
        Dim dtB2Clg As DataTable = New DataTable

        dtB2Clg.Clear()
        dtB2Clg.Columns.Clear()
        dtB2Clg = New DataTable
        dtB2Clg.TableName = "SaleTable"

        ' Runs before the report fill and uses the same connection.
        Call pmsLoadGrossGSTR1(cnn) 'load all transaction for given prject

        ' The columns must exist before MR_B2CLGSTREPORT_Vr1_5 adds rows to dtB2Clg.
        Call MR_B2CLCOLUMN1_Vr1_5(dtB2Clg)
        Call MR_B2CLCOLUMN2_Vr1_5(dtB2Clg)

        If src = 0 Then
            Call MR_B2CLGSTREPORT_Vr1_5(dtB2Clg, CDate(dtcompany.Rows(0).Item("yearfrom")), CDate(dtcompany.Rows(0).Item("yearto")), prjname, cnn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag)
        Else
            Call MR_B2CLGSTREPORT_Vr1_5(dtB2Clg, CDate(dtcompany.Rows(0).Item("yearfrom")), CDate(dtcompany.Rows(0).Item("yearto")), prjname, cnn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag)
        End If
        ' The grid is unbound first because clearing Rows on a data-bound DataGridView throws.
        ' Rebinding then regenerates the columns from dtB2Clg.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtB2Clg
        ' The formatting assumes at least ten columns and three rows; any missing index raises an
        ' error that is skipped. Headers 1 to 9 are blanked so the caption rows inside the data
        ' act as the header, while column 0 keeps its own header text.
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

            ' Widths are in pixels and are set per column index, so they follow the column order
            ' built by the two column helpers.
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

            ' Rows 0 and 2 hold captions and are centered across columns 0 to 8. Row 1
            ' right-aligns only cells 2, 6 and 7 and centers cell 0.
            dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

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
            ' Column 4 of row 2 wraps its text, and the row height of 30 gives that cell room for
            ' a second line.
            dg.Rows(2).Cells(4).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' Closes the connection opened at the start, after all report queries have finished.
        cnn.Close()
    End Sub

End Module
