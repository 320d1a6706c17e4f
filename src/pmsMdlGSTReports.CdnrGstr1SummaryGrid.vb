' Fills a DataGridView with a report table built for the date range stored on the company record,
' then sets out its fourteen columns and first rows. MR_GST4 opens one OleDb connection and reads
' the company row. It then runs pmsLoadGrossGSTR1, has two helpers add columns to a table named
' SaleTable and has a third helper fill it between yearfrom and yearto. Formatting then works by
' fixed position: columns 0 to 13 and rows 0 to 2 are addressed by index, so the helpers must keep
' that column and row order.
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports
    Public Sub MR_GST4(ByVal dg As DataGridView)
        ' Every failing statement is skipped rather than raised, so later statements still run.
        ' For example, with only two data rows each Rows(2) line fails silently and the connection
        ' is still closed at the end.
        On Error Resume Next
        Dim dtGST As New DataTable
        Dim dtGSTrate As New DataTable
        Dim dtGSTSLAB As New DataTable
        Dim dtNewCompany As New DataTable
        Dim r As Integer
        Dim cn As New OleDbConnection

        pmsOpenConnection(cn)

        dtGST = New DataTable
        dtGSTrate = New DataTable
        dtGSTSLAB = New DataTable
        dtNewCompany = New DataTable
        dtNewCompany.Rows.Clear()
        dtNewCompany.Columns.Clear()
        ' Only the first row of this table is read, for the year bounds passed to the fill below.
        dtNewCompany = pmsFillTable("Select * from company", cn)

        Dim dt As New DataTable
        dt.Clear()
        dt.Columns.Clear()
        dt = New DataTable
        dt.TableName = "SaleTable"

        ' Runs on the shared open connection ahead of the table helpers below.
        Call pmsLoadGrossGSTR1(cn)

        ' Both column helpers run before the fill, so the table already carries its columns when
        ' it is passed in. Their column order decides what each index below reaches.
        Call MR_CreateColumnForAdvanceDetailsGSTR44(dt)
        Call MR_CreateColumnForAdvanceDetailsGSTR4(dt)
        ' CDate converts the stored yearfrom and yearto values. If the company table is empty,
        ' Rows(0) fails and the whole call is skipped, leaving dt with columns but no rows.
        Call MR_PrepairDataTableWithqueryGSTR4(dt, CDate(dtNewCompany.Rows(0).Item("yearfrom")), CDate(dtNewCompany.Rows(0).Item("yearto")), cn)

        ' DataSource is cleared first because a bound grid does not allow Rows.Clear. Clearing
        ' rows and columns then drops any earlier layout before dt is bound.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dt

        ' Headers of columns 1 to 13 are blanked while column 0 keeps its table column name. Any
        ' index past the real column count fails silently.
        If dg.Columns.Count > 0 Then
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

            ' The fixed widths add up to 1720 pixels:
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

            ' Columns 8, 10, 11 and 12 are right-aligned, and column 9 is centred. Column 13 keeps
            ' the default alignment.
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


        End If

        ' Only a non-empty grid is checked, yet rows 1 and 2 are addressed. With a single row,
        ' those statements fail and are skipped.
        If dg.Rows.Count > 0 Then

            ' Every cell in row 0 is centred, as in row 2 below, while row 1 centres only cells 0,
            ' 1, 2 and 4.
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
            ' From row 3 onward only cells 3, 5 and 6 are centred. With three rows or fewer the
            ' loop body never runs, because 3 then exceeds RowCount - 1.
            For r = 3 To dg.RowCount - 1
                dg.Rows(r).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

                dg.Rows(r).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                dg.Rows(r).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            Next

            ' No pass of the loop above touches row 2, so setting it after the loop gives the same
            ' result as before it.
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
            ' Wrapping in cell 9 together with a 30-pixel row height lets a long value there show
            ' on more than one line in row 2.
            dg.Rows(2).Cells(9).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If

        ' Closes the connection opened at the start, which every helper call above shared.
        cn.Close()
    End Sub

End Module
