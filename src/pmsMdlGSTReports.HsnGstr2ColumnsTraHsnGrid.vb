' Builds the GST HSN summary tables and shows a sale report in a DataGridView.
' MR_CreateColumnPURGSTR77 adds ten columns, and MR_CreateColumnPURGSTR7 then fills three heading
' rows: a totals caption row, a blank spacer and the per-HSN caption row. MR_GSTTMS reads the
' financial year from the company table and builds "SaleTable" on one shared OleDb connection. It
' then binds that table to the grid and styles its first three rows as headings.
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds ten Object columns; only the first gets a caption. DataColumnCollection gives each
    ''' blank name a default such as Column1, so the nine blank names do not clash.
    ''' MR_CreateColumnPURGSTR7 writes indexes 0 to 9, so this must run first.
    ''' </summary>
    Private Sub MR_CreateColumnPURGSTR77(ByVal dtAdv As DataTable)
        ' A failing Add is skipped, which leaves fewer than ten columns.
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For HSN(13)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
    End Sub

    ''' <summary>
    ''' Expects an empty table with the ten columns from MR_CreateColumnPURGSTR77. Rows(i) addresses
    ''' indexes 0 to 2, which are the newly appended rows only when the table had no rows before.
    ''' </summary>
    Private Sub MR_CreateColumnPURGSTR7(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim i As Integer
        Dim r As DataRow
        For i = 0 To 2
            r = dtAdv.NewRow()
            dtAdv.Rows.Add(r)
        Next

        For i = 0 To 2
            ' Row 2 holds the caption for each per-HSN data column below it.
            If i = 2 Then
                dtAdv.Rows(i)(0) = "HSN"
                dtAdv.Rows(i)(1) = "Description"
                dtAdv.Rows(i)(2) = "UQC"
                dtAdv.Rows(i)(3) = "Total Quantity"
                dtAdv.Rows(i)(4) = "Total Value"
                dtAdv.Rows(i)(5) = "Taxable Value"
                dtAdv.Rows(i)(6) = "Integrated Tax Amount"
                dtAdv.Rows(i)(7) = "Central Tax Amount"
                dtAdv.Rows(i)(8) = "State/UT Tax Amount"
                dtAdv.Rows(i)(9) = "Cess Amount"
            ElseIf i = 0 Then
                dtAdv.Rows(i)(0) = "No. of HSN"
                dtAdv.Rows(i)(1) = ""
                dtAdv.Rows(i)(2) = ""
                dtAdv.Rows(i)(3) = ""
                dtAdv.Rows(i)(4) = "Total Value"
                dtAdv.Rows(i)(5) = "Total Taxable Value"
                dtAdv.Rows(i)(6) = "Total Integrated Tax"
                dtAdv.Rows(i)(7) = "Total Central Tax"
                dtAdv.Rows(i)(8) = "Total State/UT Tax"
                dtAdv.Rows(i)(9) = "Total Cess"
            Else
                dtAdv.Rows(i)(0) = ""
                dtAdv.Rows(i)(1) = ""
                dtAdv.Rows(i)(2) = ""
                dtAdv.Rows(i)(3) = ""
                dtAdv.Rows(i)(4) = ""
                dtAdv.Rows(i)(5) = ""
                dtAdv.Rows(i)(6) = ""
                dtAdv.Rows(i)(7) = ""
                dtAdv.Rows(i)(8) = ""
                dtAdv.Rows(i)(9) = ""
            End If
        Next
        r = Nothing
    End Sub

    ''' <summary>
    ''' Uses the first company row's yearfrom and yearto as the report range. An src of 0 passes
    ''' True as the last prepare argument, and any other value passes False.
    ''' </summary>
    Public Sub MR_GSTTMS(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0)
        ' Errors skip only the failing statement. With no company row, Rows(0) fails, the prepare
        ' call is skipped and the grid shows the heading rows only; an error while loading is
        ' reported to the user.
        On Error Resume Next
        Dim dtSale As New DataTable()
        Dim dtPur As New DataTable()
        Dim dtLastGrossCA As New DataTable()
        Dim dtComp As New DataTable()
        Dim rn As Integer
        Dim cn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        pmsOpenConnection(cn)
        dtSale = New DataTable
        dtPur = New DataTable
        dtLastGrossCA = New DataTable
        dtComp = New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        ' dtComp is replaced by the query result, and only its row 0 is read below.
        dtComp = pmsFillTable("Select * from company", cn)
        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()

        ' A fresh table is named "SaleTable" before the column builders run.
        dtAdv = New DataTable
        dtAdv.TableName = "SaleTable"
        ' Runs on the same open connection that the prepare call uses afterwards.
        pmsLoadGrossGSTR1(cn)
        ' The formatting below assumes at least ten columns and three leading rows. Any index past
        ' the table's size raises an error that is skipped, so that piece of styling is not
        ' applied.
        MR_CreateColumnForTMSGSTR11(dtAdv)
        MR_CreateColumnForTMSGSTR1(dtAdv)
        If src = 0 Then
            MR_PrepairDataTableTMSGSTR1(dtAdv, CDate(dtComp.Rows(0)("yearfrom")), CDate(dtComp.Rows(0)("yearto")), prjname, cn, True)
        Else
            MR_PrepairDataTableTMSGSTR1(dtAdv, CDate(dtComp.Rows(0)("yearfrom")), CDate(dtComp.Rows(0)("yearto")), prjname, cn, False)
        End If
        ' Err keeps the most recent error from any statement since the method started, including
        ' opening the connection. The message may therefore describe an earlier failure rather
        ' than the prepare call.
        If Err.Number <> 0 Then
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
            Err.Clear()
        End If

        ' The binding is removed first because Rows.Clear raises an error on a data-bound grid.
        ' Columns.Clear then drops the columns generated by the previous binding.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv
        ' Blanking these headers leaves column 0's bound name as the only header text, since the
        ' heading rows carry the captions.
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
        ' Columns 3 to 9 are right-aligned for their data rows, and columns 0 to 2 keep the
        ' default alignment.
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

        ' Cell styles override the column DefaultCellStyle, so the captions in rows 0 and 2 are
        ' centered even in the right-aligned columns.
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

        ' In the spacer row only column 0 is centered.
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

        ' From row 3 on, column 0 is centered. For example, RowCount 5 styles rows 3 and 4; with
        ' RowCount 3 the loop body never runs.
        rn = 3
        If dg.RowCount > 2 Then
            While rn <= dg.RowCount - 1
                dg.Rows(rn).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                rn = rn + 1
            End While
        End If
        ' The connection is closed only here, and the resumed errors above still let control reach
        ' this line.
        cn.Close()
        rn = 0
    End Sub

End Module
