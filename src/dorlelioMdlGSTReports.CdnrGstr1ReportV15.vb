' Builds GST report tables and shows the cdnr report in a grid. Two helpers prepare an
' advance-details table: the first adds seven columns, and the second adds three header rows that
' write to indices 0 to 6, so it must run after the first. The main routine opens one OleDb
' connection and reads the financial year from the first company row. It builds dtNew with two
' column steps and a report call, then binds it to the grid. When mrflag is set, it also blanks
' the headers and sets widths and alignments.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json

Partial Module dorlelioMdlGSTReports

    Friend Sub MR_CreateColumnForAdvanceDetailsGSTR33_Vr1_5(ByVal dtAdv As DataTable)
        ' Adding a column name that already exists throws, so a second call on the same table
        ' skips those adds and keeps the existing columns.
        On Error Resume Next
        ''GSTR 3B COLUMNS CREATE IN ADVANCE DETAILS DATATABLE

        dtAdv.Columns.Add(New DataColumn("Summary For B2CS(7)", GetType(Object)))
        ' The A1 to A6 columns are typed Object like the first, so any value fits; the seven
        ' columns together match indices 0 to 6 used by the row helper below.
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(Object)))

    End Sub

    ''' <summary>
    ''' Each call appends three blank rows but writes only Rows(0) to Rows(2), so calling it twice
    ''' gives six rows with the last three left blank.
    ''' </summary>
    Friend Sub MR_CreateColumnForAdvanceDetailsGSTR3_Vr1_5(ByVal dtAdv As DataTable)
        ' If the table has fewer than seven columns, writes to the missing indices fail and are
        ' skipped, leaving the earlier cells filled.
        On Error Resume Next
        Dim drAdv As DataRow
        Dim i As Integer

        For i = 0 To 2
            drAdv = dtAdv.NewRow
            dtAdv.Rows.Add(drAdv)
        Next

        Dim Cnt As Integer
        For Cnt = 0 To 2
            ' Row 2 carries the column captions, row 0 carries the two total labels at indices 4
            ' and 5, and row 1 stays blank.
            If Cnt = 2 Then
                dtAdv.Rows(Cnt).Item(0) = "Type"
                dtAdv.Rows(Cnt).Item(1) = "Place Of Supply"
                dtAdv.Rows(Cnt).Item(2) = "Applicable % of Tax Rate"
                dtAdv.Rows(Cnt).Item(3) = "Rate"
                dtAdv.Rows(Cnt).Item(4) = "Taxable Value"
                dtAdv.Rows(Cnt).Item(5) = "Cess Amount"
                dtAdv.Rows(Cnt).Item(6) = "E-Commerce GSTIN"
            ElseIf Cnt = 0 Then
                dtAdv.Rows(Cnt).Item(0) = ""
                dtAdv.Rows(Cnt).Item(1) = ""
                dtAdv.Rows(Cnt).Item(2) = ""
                dtAdv.Rows(Cnt).Item(3) = ""
                dtAdv.Rows(Cnt).Item(4) = "Total Taxable  Value"
                dtAdv.Rows(Cnt).Item(5) = "Total Cess"
                dtAdv.Rows(Cnt).Item(6) = ""
            Else
                dtAdv.Rows(Cnt).Item(0) = ""
                dtAdv.Rows(Cnt).Item(1) = ""
                dtAdv.Rows(Cnt).Item(2) = ""
                dtAdv.Rows(Cnt).Item(3) = ""
                dtAdv.Rows(Cnt).Item(4) = ""
                dtAdv.Rows(Cnt).Item(5) = ""
                dtAdv.Rows(Cnt).Item(6) = ""
            End If
        Next

        drAdv = Nothing
    End Sub

    ''' <summary>
    ''' Without mrflag the grid is bound only and keeps the header texts dtNew's columns give it.
    ''' </summary>
    Public Sub MR_CDNRGST_MAIN_Vr1_5(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
        ' A failing step before the grid is bound, e.g. a company table without rows, is shown
        ' once and the grid is still bound to what dtNew holds. After that any failing statement
        ' is skipped and the next one runs.
        On Error GoTo DataFailed
        Dim dtInv As New DataTable
        Dim dtHSN As New DataTable
        Dim dtGSTR2 As New DataTable
        Dim dtComp As New DataTable
        Dim Cnt As Integer
        Dim Proxy As OleDbConnection
        Proxy = New OleDbConnection
        ' The same connection is passed to the company read, pmsLoadGrossGSTR1 and the report
        ' call, and it is closed near the end on both the normal and the failure path.
        mdlCommon.dorlelioOpenConnection(Proxy)
        dtInv = New DataTable
        dtHSN = New DataTable
        dtGSTR2 = New DataTable
        dtComp = New DataTable

        dtComp.Rows.Clear()
        dtComp.Columns.Clear()

        dtComp = mdlCommon.dorlelioFillTable("Select * from company", Proxy)

        Dim dtNew As New DataTable

        dtNew.Clear()
        dtNew.Columns.Clear()

        dtNew = New DataTable
        dtNew.TableName = "SaleTable"

        pmsLoadGrossGSTR1(Proxy)

        ' Both column calls run before the report call, and all three receive the same dtNew.
        Call MR_CDNRCOLUMN1_Vr1_5(dtNew)
        Call MR_CDNRCOLUMN2_Vr1_5(dtNew)

        ' The dates come from the first company row's yearfrom and yearto and are converted with
        ' CDate; a value CDate cannot convert jumps to DataFailed like a missing row.
        Call MR_CDNRGSTREPORT_Vr1_5(dtNew, CDate(dtComp.Rows(0).Item("yearfrom")), CDate(dtComp.Rows(0).Item("yearto")), Proxy, mrflag)
DataPrepared:
        ' From here a missing column or row index, e.g. a table with fewer than 14 columns, fails
        ' quietly and the next statement runs.
        On Error Resume Next

        ' DataSource is cleared first because clearing the rows of a data-bound DataGridView
        ' throws.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtNew

        If mrflag = True Then
            ' Only column 0 keeps the header text it was bound with; columns 1 to 13 show an empty
            ' header.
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

            ' The fourteen widths add up to 1720 pixels:
            ' 130+170+170+160+160+150+85+130+170+70+50+115+80+80.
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

            ' Columns 8 and 10 to 12 are right aligned and column 9 is centred for every row; the
            ' cell styles set below override this for the cells they name.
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


            ' Rows 0 and 2 are centred in all fourteen cells, while row 1 only gets cells 0, 1, 2
            ' and 4 centred.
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

            ' The loop starts at row 3, the first row after the three top rows. With a grid of
            ' three rows or fewer, RowCount-1 is at most 2 and the loop does not run.
            For Cnt = 3 To dg.RowCount - 1
                dg.Rows(Cnt).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows(Cnt).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows(Cnt).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            Next


            ' If the grid has fewer than three rows, these statements fail and are skipped under
            ' Resume Next.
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

            ' Wrapping is turned on only for cell 9 of row 2, and the 30-pixel height gives that
            ' row more room than the grid's default row height.
            dg.Rows(2).Cells(9).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30


        End If

        ' A failure before binding resumes at DataPrepared, so this close is reached on that path
        ' too.
        Proxy.Close()
        ' Exit Sub keeps the normal path from running into the message box below.
        Exit Sub
DataFailed:
        ' The report says its own failures, which do not come here; the grid is still bound,
        ' as the callers copy it to the cdnr sheet.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' Resume clears the error and continues at the binding step, where On Error Resume Next
        ' then replaces this handler.
        Resume DataPrepared
    End Sub
End Module
