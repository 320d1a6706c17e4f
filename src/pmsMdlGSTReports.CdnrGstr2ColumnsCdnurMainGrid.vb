' Builds the credit/debit note summary for unregistered recipients and shows it in a DataGridView.
' The main routine opens one OleDb connection and reads the financial-year bounds from the company
' table. It then prepares a table named SaleTable through column and header-row helpers, and lets
' MR_CDNURGST2 fill it for that year. The table is bound to the grid, and when mrflag is set the
' grid is styled so that rows 0 to 2 read as a heading block above the data rows.
' MR_CDNRCOLUMNGST22 writes a similar three-row heading block into a 13-column table.
Imports System.Data.OleDb
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Appends three rows but writes labels through Rows(0) to Rows(2), so it assumes dtMain starts
    ''' with no rows; otherwise existing rows are overwritten and the new rows stay blank at the
    ''' end.
    ''' </summary>
    Private Sub MR_CDNRCOLUMNGST22(dtMain As DataTable)
        ' Writing to a column index the table lacks raises an error that is skipped here, so a
        ' table with fewer than 13 columns receives only the labels that fit.
        On Error Resume Next
        Dim cnt As Integer
        Dim dtrow As DataRow
        For cnt = 0 To 2
            dtrow = dtMain.NewRow
            dtMain.Rows.Add(dtrow)
        Next
        ' The cases run in row order 0, 1, 2: summary captions in row 0, an empty row 1, and
        ' column headings in row 2.
        For cnt = 0 To 2
            Select Case cnt
                Case 2
                    dtMain.Rows(cnt)(0) = "GSTIN/UIN of Recipient"
                    dtMain.Rows(cnt)(1) = "Receiver Name"
                    dtMain.Rows(cnt)(2) = "Note Number"
                    dtMain.Rows(cnt)(3) = "Note Date"
                    dtMain.Rows(cnt)(4) = "Note Type"
                    dtMain.Rows(cnt)(5) = "Place Of Supply"
                    dtMain.Rows(cnt)(6) = "Reverse Charge"
                    dtMain.Rows(cnt)(7) = "Note Supply Type"
                    dtMain.Rows(cnt)(8) = "Note Value"
                    dtMain.Rows(cnt)(9) = "Applicable % of Tax Rate"
                    dtMain.Rows(cnt)(10) = "Rate"
                    dtMain.Rows(cnt)(11) = "Taxable Value"
                    dtMain.Rows(cnt)(12) = "Cess Amount"
                Case 0
                    dtMain.Rows(cnt)(0) = "No. of Recipients"
                    dtMain.Rows(cnt)(1) = ""
                    dtMain.Rows(cnt)(2) = "No. of Notes"
                    dtMain.Rows(cnt)(3) = ""
                    dtMain.Rows(cnt)(4) = ""
                    dtMain.Rows(cnt)(5) = ""
                    dtMain.Rows(cnt)(6) = ""
                    dtMain.Rows(cnt)(7) = ""
                    dtMain.Rows(cnt)(8) = "Total Note Value"
                    dtMain.Rows(cnt)(9) = ""
                    dtMain.Rows(cnt)(10) = ""
                    dtMain.Rows(cnt)(11) = "Total Taxable Value"
                    dtMain.Rows(cnt)(12) = "Total Cess"
                ' Row 1 gets empty strings rather than DBNull, so every cell in the heading block
                ' holds text.
                Case Else                 '2nd
                    dtMain.Rows(cnt)(0) = ""
                    dtMain.Rows(cnt)(1) = ""
                    dtMain.Rows(cnt)(2) = ""
                    dtMain.Rows(cnt)(3) = ""
                    dtMain.Rows(cnt)(4) = ""
                    dtMain.Rows(cnt)(5) = ""
                    dtMain.Rows(cnt)(6) = ""
                    dtMain.Rows(cnt)(7) = ""
                    dtMain.Rows(cnt)(8) = ""
                    dtMain.Rows(cnt)(9) = ""
                    dtMain.Rows(cnt)(10) = ""
                    dtMain.Rows(cnt)(11) = ""
                    dtMain.Rows(cnt)(12) = ""
            End Select
        Next
        dtrow = Nothing
    End Sub
    ''' <summary>
    ''' Errors raised before the data load are held in Err and reported by the check after
    ''' MR_CDNURGST2, so a failed connection or company query surfaces there too.
    ''' </summary>
    Public Sub MR_CDNURGST2_MAIN(dg As DataGridView, Optional mrflag As Boolean = False)
        On Error Resume Next
        Dim dtMain As DataTable = New DataTable
        Dim dtsearch As DataTable = New DataTable
        Dim dtmain1 As DataTable = New DataTable
        Dim dtcompany As DataTable = New DataTable
        Dim cnt As Integer
        Dim cn As OleDbConnection = New OleDbConnection
        mdlCommon.pmsOpenConnection(cn)
        dtMain = New DataTable
        dtsearch = New DataTable
        dtmain1 = New DataTable
        dtcompany = New DataTable
        dtcompany.Rows.Clear()
        dtcompany.Columns.Clear()
        ' Only the first company row is read, for its yearfrom and yearto values.
        dtcompany = mdlCommon.pmsFillTable("Select * from company", cn)
        Dim dtsale As DataTable = New DataTable
        dtsale.Clear()
        dtsale.Columns.Clear()
        dtsale = New DataTable
        dtsale.TableName = "SaleTable"
        ' The column and header helpers run before MR_CDNURGST2 so its rows land after the heading
        ' block; the styling below treats index 3 onward as data.
        MR_CDNURCOLUMNGST2(dtsale)
        MR_CDNURCOLUMNGST22(dtsale)
        ' If the company table has no rows, evaluating the dates fails and the whole call is
        ' skipped. Any failure while loading closes the connection and is passed to the caller.
        MR_CDNURGST2(dtsale, CDate(dtcompany.Rows(0)("yearfrom")), CDate(dtcompany.Rows(0)("yearto")), cn, mrflag)
        If Err.Number <> 0 Then
            ' The exception is taken before On Error GoTo 0, which resets Err. Turning off Resume
            ' Next is also what lets the Throw reach the caller instead of being skipped.
            Dim loadError As Exception = Err.GetException()
            On Error GoTo 0
            cn.Close()
            Throw loadError
        End If
        ' Unbinding and clearing rows and columns first keeps columns from an earlier binding from
        ' lingering beside the new ones.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtsale
        ' Without mrflag the grid keeps default headers, widths and alignment.
        If mrflag = True Then
            ' Header text comes from the table's column names, so these are blanked and row 2 of
            ' the data serves as the visible heading; column 0 keeps its name.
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
            ' Fourteen widths, for indexes 0 to 13, total 1720 pixels; if the table has fewer
            ' columns, the failing lines are skipped under Resume Next.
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
            ' Columns 8, 10, 11 and 12 are right-aligned and column 9 is centered; rows 0 to 2
            ' override this with centering below.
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
            ' Cell styles set here win over the column defaults above, so the heading rows stay
            ' centered even in the right-aligned columns.
            dg.Rows.Item(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(0).Cells(13).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Only cells 0, 1, 2 and 4 of row 1 are centered; its other cells fall back to the
            ' column defaults.
            dg.Rows.Item(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(1).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter


            ' Data starts at row 3. With only the three heading rows, the range 3 To 2 is empty
            ' and the loop does not run.
            For cnt = 3 To dg.RowCount - 1
                dg.Rows.Item(cnt).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows.Item(cnt).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows.Item(cnt).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            Next


            dg.Rows.Item(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows.Item(2).Cells(13).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Wrapping is enabled only for cell 9 of the heading row, where the column is 70
            ' pixels wide, and the row is raised to 30 pixels so wrapped text has room.
            dg.Rows.Item(2).Cells(9).Style.WrapMode = DataGridViewTriState.True
            dg.Rows.Item(2).Height = 30

        End If
        ' The connection is closed here once loading has succeeded; layout steps that fail are
        ' skipped under On Error Resume Next, so execution still reaches this line.
        cn.Close()
    End Sub

End Module
