Partial Module dorlelioMdlGSTReports
    ''' <summary>
    ''' Builds an HSN summary report table and shows it in the given grid. It reads the year range
    ''' from the first company row and adds columns to DTS with the two column helpers. MR_HSNGST2
    ''' then fills DTS, using that range, the connection and the caller's filter flags. When mrflag
    ''' is set, the grid also gets a fixed layout.
    ''' </summary>
    Public Sub MR_HSNSUMMARYGST2_MAIN(dg As DataGridView, Optional ssno1 As Integer = 0, Optional ssno2 As Integer = 0, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional src As Integer = 0, Optional lcr As Boolean = False, Optional lcrall As Boolean = False, Optional mrflag As Boolean = False, Optional prjnm As String = "DORLELIO")
        ' With Resume Next, any statement that throws is skipped and the next one runs. For
        ' example, if the company table has no rows, the MR_HSNGST2 call is skipped and the grid
        ' is bound to a table that has only columns. Formatting lines that name a column or row
        ' that does not exist are skipped the same way.
        On Error Resume Next
        Dim ConnH As New OleDb.OleDbConnection
        ' The connection opened here is shared by the company query and MR_HSNGST2, and it stays
        ' open until the Close at the end of the sub.
        dorlelioOpenConnection(ConnH)
        Dim DTF As New DataTable
        Dim DTG As New DataTable
        Dim DTK As New DataTable
        Dim DTC As New DataTable
        DTF = New DataTable
        DTG = New DataTable
        DTK = New DataTable
        DTC = New DataTable

        DTC.Rows.Clear()
        DTC.Columns.Clear()
        ' Only row 0 of the company table is read; its yearfrom and yearto values become the date
        ' range passed to the report builder.
        DTC = dorlelioFillTable("Select * from company", ConnH)
        Dim x As Integer

        Dim DTS As New DataTable
        DTS.Clear()
        DTS.Columns.Clear()
        DTS = New DataTable
        ' The table is named SaleTable for both sales and purchase reports.
        DTS.TableName = "SaleTable"

        ' adding columns for reports
        MR_HSNGST2COLUMN1(DTS)
        ' The order of these two calls sets the column positions, and the mrflag formatting below
        ' addresses columns 0 to 9 by index.
        MR_HSNGST2COLUMN2(DTS)
        'end adding columns

        If src = 0 Then 'sales data
            ' When src is 0, the sixteenth argument is True; any other src value takes the Else
            ' branch with False. Every other argument is forwarded unchanged.
            MR_HSNGST2(DTS, DTC.Rows(0).Item("yearfrom"), DTC.Rows(0).Item("yearto"), ConnH, ssno1, ssno2, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, True, lcr, lcrall, mrflag, prjnm)
        Else  ' purchase data
            MR_HSNGST2(DTS, DTC.Rows(0).Item("yearfrom"), DTC.Rows(0).Item("yearto"), ConnH, ssno1, ssno2, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, False, lcr, lcrall, mrflag, prjnm)
        End If
        ' The data source is cleared first because a DataGridView does not allow its rows to be
        ' cleared while it is bound; the later Clear calls then start from an unbound grid.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = DTS
        ' This layout blanks the headers of columns 1 to 9 while column 0 keeps its header. It
        ' gives each column a fixed width, right-aligns columns 3 to 9 and centres all headers.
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

            ' Every cell of rows 0 and 2 is centred, but only the first cell of row 1.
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
            ' Starting at 3 centres column 0 of every remaining row; with RowCount 6 the loop
            ' visits rows 3, 4 and 5.
            x = 3
            ' Stops the loop from running when the grid has fewer than three rows; with exactly
            ' three rows, the loop condition ends it at once.
            If dg.RowCount > 2 Then
                While Not x > dg.RowCount - 1
                    dg.Rows(x).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    x = x + 1
                End While
            End If
        End If

        ' Resume Next keeps execution inside the sub after any error, so this Close is reached on
        ' every path.
        ConnH.Close()
    End Sub

End Module
