' Builds the CDNUR summary grid for a DataGridView. It opens an OleDb connection and reads the
' company's year bounds, then lets other routines of the module load data, define the columns and
' fill the report table. It then binds that table to the grid and, when asked, lays out its
' columns and first rows. Two private helpers prepare a separate fourteen-column table headed
' "Summary For CDNR(9B)": one adds the columns, and the other, called after it on an empty table,
' adds a three-row heading block. In the main routine the DataFailed handler resumes at
' DataPrepared, so the grid is rebound and the connection closed whether or not loading succeeds.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds fourteen Object-typed columns, the "Summary For CDNR(9B)" title column followed by A1
    ''' to A13, so each cell can hold a text label or a number. Under On Error Resume Next, a name
    ''' that already exists makes Add fail for that column only, so calling this twice leaves the
    ''' same fourteen columns.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR44_Vr1_5(ByVal dtAdv As DataTable)
        'CreateColumnForAdvanceDetails
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("Summary For CDNR(9B)", GetType(System.Object)))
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
        dtAdv.Columns.Add(New DataColumn("A13", GetType(System.Object)))

    End Sub

    ''' <summary>
    ''' Appends three rows and fills them as a heading block for a table of at least fourteen
    ''' columns, such as the one built above. Rows are written by index 0 to 2, so the table should
    ''' be empty; otherwise existing rows at those positions get the labels and the appended rows
    ''' stay blank. A table with fewer columns loses the extra labels silently under On Error Resume
    ''' Next.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR4_Vr1_5(ByVal dtMain As DataTable)
        On Error Resume Next

        Dim Row As DataRow
        Dim cnt As Integer

        For cnt = 0 To 2
            Row = dtMain.NewRow
            dtMain.Rows.Add(Row)
        Next
        For cnt = 0 To 2
            ' Row 2 holds the caption of each column, index 0 to 13.
            If cnt = 2 Then
                dtMain.Rows(cnt).Item(0) = "GSTIN/UIN of Recipient"
                dtMain.Rows(cnt).Item(1) = "Receiver Name"
                dtMain.Rows(cnt).Item(2) = "Invoice/Advance Receipt Number"
                dtMain.Rows(cnt).Item(3) = "Invoice/Advance Receipt date"
                dtMain.Rows(cnt).Item(4) = "Note/Refund Voucher Number"
                dtMain.Rows(cnt).Item(5) = "Note/Refund Voucher date"
                dtMain.Rows(cnt).Item(6) = "Document Type"
                dtMain.Rows(cnt).Item(7) = "Place Of Supply"
                dtMain.Rows(cnt).Item(8) = "Note/Refund Voucher Value"
                dtMain.Rows(cnt).Item(9) = "Applicable % of Tax Rate"
                dtMain.Rows(cnt).Item(10) = "Rate"
                dtMain.Rows(cnt).Item(11) = "Taxable Value"
                dtMain.Rows(cnt).Item(12) = "Cess Amount"
                dtMain.Rows(cnt).Item(13) = "Pre GST"
            Else
                ' Row 0 places total labels above the captions they summarise. For example, "No.
                ' of Invoices" sits in column 2 over "Invoice/Advance Receipt Number", and "Total
                ' Taxable Value" sits in column 11 over "Taxable Value"; the cells between them
                ' are empty strings.
                If cnt = 0 Then

                    dtMain.Rows(cnt).Item(0) = "No. of Recipients"
                    dtMain.Rows(cnt).Item(1) = ""
                    dtMain.Rows(cnt).Item(2) = "No. of Invoices"
                    dtMain.Rows(cnt).Item(3) = ""
                    dtMain.Rows(cnt).Item(4) = "No. of Notes/Vouchers"
                    dtMain.Rows(cnt).Item(5) = ""
                    dtMain.Rows(cnt).Item(6) = ""
                    dtMain.Rows(cnt).Item(7) = ""
                    dtMain.Rows(cnt).Item(8) = "Total Note/Refund Voucher Value"
                    dtMain.Rows(cnt).Item(9) = ""
                    dtMain.Rows(cnt).Item(10) = ""
                    dtMain.Rows(cnt).Item(11) = "Total Taxable Value"
                    dtMain.Rows(cnt).Item(12) = "Total Cess"
                    dtMain.Rows(cnt).Item(13) = ""
                Else


                    ' Row 1 gets an empty string in every column rather than staying DBNull.
                    dtMain.Rows(cnt).Item(0) = ""
                    dtMain.Rows(cnt).Item(1) = ""
                    dtMain.Rows(cnt).Item(2) = ""
                    dtMain.Rows(cnt).Item(3) = ""
                    dtMain.Rows(cnt).Item(4) = ""
                    dtMain.Rows(cnt).Item(5) = ""
                    dtMain.Rows(cnt).Item(6) = ""
                    dtMain.Rows(cnt).Item(7) = ""
                    dtMain.Rows(cnt).Item(8) = ""
                    dtMain.Rows(cnt).Item(9) = ""
                    dtMain.Rows(cnt).Item(10) = ""
                    dtMain.Rows(cnt).Item(11) = ""
                    dtMain.Rows(cnt).Item(12) = ""
                    dtMain.Rows(cnt).Item(13) = ""
                End If
            End If
        Next
        Row = Nothing

    End Sub

    ''' <summary>
    ''' Fills dg with the CDNUR report table. mrflag is passed to the report routine and also turns
    ''' on the fixed layout below; without it the grid keeps the headers, widths and alignment that
    ''' binding gives.
    ''' </summary>
    Public Sub MR_CDNURGST_MAIN_Vr1_5(ByVal dg As System.Windows.Forms.DataGridView, Optional ByVal mrflag As Boolean = False)
        On Error GoTo DataFailed
        Dim dt As New DataTable
        Dim dtSeries As New DataTable
        Dim dtWork As New DataTable
        Dim dtCompany As New DataTable
        Dim cnt As Integer
        Dim cn As New OleDbConnection
        ' The connection opened here is closed at the end on both the normal and the error path,
        ' because the handler resumes at DataPrepared.
        Call mdlCommon.pmsOpenConnection(cn)
        dt = New DataTable
        dtSeries = New DataTable
        dtWork = New DataTable
        dtCompany = New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' dtCompany is replaced by the table pmsFillTable returns; only yearfrom and yearto of its
        ' first row are used.
        dtCompany = mdlCommon.pmsFillTable("Select * from company", cn)


        Dim dtShow As DataTable
        dtShow = New DataTable
        dtShow.Clear()
        dtShow.Columns.Clear()

        dtShow = New DataTable
        dtShow.TableName = "SaleTable"

        ' Order matters: gross figures are loaded on cn first, the two column routines then define
        ' dtShow's columns, and only then does the report routine add rows for the company's year
        ' range.
        Call pmsLoadGrossGSTR1(cn)
        Call MR_CDNURCOLUMN1_Vr1_5(dtShow)
        Call MR_CDNURCOLUMN2_Vr1_5(dtShow)
        ' If the company table has no row or yearfrom/yearto is null, Rows(0) or CDate raises an
        ' error that is shown and this whole call is skipped, so the grid shows only what the two
        ' column routines built.
        Call MR_CDNURGSTREPORT_Vr1_5(dtShow, CDate(dtCompany.Rows(0).Item("yearfrom")), CDate(dtCompany.Rows(0).Item("yearto")), cn, mrflag)
DataPrepared:
        ' From here errors are ignored line by line, so styling a column or row that the table
        ' lacks is skipped instead of aborting the rest of the layout.
        On Error Resume Next

        ' The data source is cleared before Rows.Clear and Columns.Clear, because a DataGridView
        ' raises an error when the rows of a bound grid are cleared directly.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtShow
        If mrflag Then
            ' Column 0 keeps its bound header, while headers 1 to 12 are blanked.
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

            ' Fixed pixel widths apply to columns 0 to 12; any later column keeps its automatic
            ' width.
            dg.Columns(0).Width = 130
            dg.Columns(1).Width = 170
            dg.Columns(2).Width = 160
            dg.Columns(3).Width = 160
            dg.Columns(4).Width = 150
            dg.Columns(5).Width = 85
            dg.Columns(6).Width = 130
            dg.Columns(7).Width = 170
            dg.Columns(8).Width = 70
            dg.Columns(9).Width = 50
            dg.Columns(10).Width = 115
            dg.Columns(11).Width = 80
            dg.Columns(12).Width = 80

            ' In every row, columns 7, 9, 10 and 11 right-align their values and column 8 centres
            ' them. Cell styles set below take precedence, so rows 0 and 2 end up centred in all
            ' these columns.
            dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight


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

            ' Rows 0 and 2 are centred across columns 0 to 12; row 1 is centred only in cells 0, 1
            ' and 3.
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


            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Rows from index 3 on centre cells 0, 2 to 5 and 12. With RowCount 5, cnt runs 3 and
            ' 4; with RowCount 3 or less the loop body never runs.
            cnt = 3
            If dg.RowCount > 2 Then
                While cnt <= dg.RowCount - 1
                    dg.Rows(cnt).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(cnt).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(cnt).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(cnt).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(cnt).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dg.Rows(cnt).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    cnt = cnt + 1
                End While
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

            ' Row 2 is made 30 pixels high and cell 8 wraps, so longer text there can break onto a
            ' second line instead of being clipped.
            dg.Rows(2).Cells(8).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        cn.Close()
        Exit Sub
DataFailed:
        ' The loader says its own failures, which do not come here. The grid is still bound,
        ' as the callers copy it to the cdnur sheet.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ' Resume also clears Err. Because the code at DataPrepared runs under On Error Resume
        ' Next, a later styling error does not return here.
        Resume DataPrepared
    End Sub


End Module
