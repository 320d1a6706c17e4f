' Builds and lays out a B2CL summary grid for a GST report. Two helpers give a DataTable ten
' columns and three leading rows: summary labels, a blank row and column captions. The public
' routine opens an OleDb connection and reads the year range from the company table. It then
' passes a new table to other module routines on that connection, binds the result to a
' DataGridView, and styles the first three rows and ten columns by index. The connection is closed
' in a Finally block, whether loading and layout succeed or throw.
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports
#Region "Type-B-reports-Ver5"
    ''' <summary>
    ''' Adds exactly ten Object-typed columns, which are the indices 0 to 9 that the row-filling
    ''' routine below writes to. Calling it twice on the same table throws, because
    ''' DataColumnCollection rejects a duplicate column name.
    ''' </summary>
    Friend Sub MR_B2CLCOLUMN1_Vr1_5(dtAdv As DataTable)
        ' On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For B2CL(5)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A7", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A8", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A9", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Must run after the table has at least ten columns; otherwise writing to index 9 throws. It
    ''' appends three rows, so on a table that already has rows, Rows(0) to Rows(2) refer to the old
    ''' rows and the new ones stay blank.
    ''' </summary>
    Friend Sub MR_B2CLCOLUMN2_Vr1_5(dtAdv As DataTable)
        ' On Error Resume Next

        Dim dr As DataRow
        Dim i As Integer
        ' All three rows are added before any value is set, so the second loop can address them by
        ' position.
        For i = 0 To 2
            dr = dtAdv.NewRow
            dtAdv.Rows.Add(dr)
        Next i
        For i = 0 To 2
            ' Row 2 holds the per-invoice captions. Row 0 labels only the count and total columns
            ' (0, 2, 6, 7), and row 1 is kept empty.
            If i = 2 Then
                dtAdv.Rows(i)(0) = "Invoice Number"
                dtAdv.Rows(i)(1) = "Invoice date"
                dtAdv.Rows(i)(2) = "Invoice Value"
                dtAdv.Rows(i)(3) = "Place Of Supply"
                dtAdv.Rows(i)(4) = "Applicable % of Tax Rate"
                dtAdv.Rows(i)(5) = "Rate"
                dtAdv.Rows(i)(6) = "Taxable Value"
                dtAdv.Rows(i)(7) = "Cess Amount"
                dtAdv.Rows(i)(8) = "E-Commerce GSTIN"
                dtAdv.Rows(i)(9) = "Sale from Bonded WH"
            Else
                If i = 0 Then
                    dtAdv.Rows(i)(0) = "No. of Invoices"
                    dtAdv.Rows(i)(1) = ""
                    dtAdv.Rows(i)(2) = "Total Inv Value"
                    dtAdv.Rows(i)(3) = ""
                    dtAdv.Rows(i)(4) = ""
                    dtAdv.Rows(i)(5) = ""
                    dtAdv.Rows(i)(6) = "Total Taxable Value"
                    dtAdv.Rows(i)(7) = "Total Cess"
                    dtAdv.Rows(i)(8) = ""
                    dtAdv.Rows(i)(9) = ""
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
            End If
        Next
        dr = Nothing
    End Sub

    ''' <summary>
    ''' When src is 0 the query builder gets True, and any other value gives False. The date range
    ''' comes from the first company row; without one the error is shown and no data is filled.
    ''' </summary>
    Public Sub MR_B2CLGST_Vr1_5(dg As DataGridView, prjname As String, Optional src As Integer = 0)
        ' On Error Resume Next
        Dim cn As New OleDbConnection
        ' The connection is opened before the Try, so a failure to open skips the Finally and
        ' never reaches Close.
        pmsOpenConnection(cn)
        Try

        Dim dsInv As New DataTable
        Dim dsInvNew As New DataTable
        Dim dsInvNew2 As New DataTable
        Dim dtCom As New DataTable

        dsInv = New DataTable
        dsInvNew = New DataTable
        dsInvNew2 = New DataTable
        dtCom = New DataTable

        dtCom.Rows.Clear()
        dtCom.Columns.Clear()

        ' Only row 0 of this table is used later, for the yearfrom and yearto dates.
        dtCom = pmsFillTable("Select * from company", cn)


        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()

        ' Replaces the table created above, so the one the grid receives is always this new one,
        ' named "SaleTable".
        dtAdv = New DataTable
        dtAdv.TableName = "SaleTable"

        ' Runs on the same open connection before the table's columns are built.
        pmsLoadGrossGSTR1(cn)
        MR_CreateColumnForAdvanceDetailsGSTR22_Vr1_5(dtAdv)
        MR_CreateColumnForAdvanceDetailsGSTR2_Vr1_5(dtAdv)
        ' An empty company table or a null year date is shown once, and the grid is still set up
        ' below, as the callers copy it to the b2cl sheet.
        Try
        If src = 0 Then
            ' Both branches pass the same date range and differ only in the final flag.
            MR_PrepairDataTableWithqueryGSTR2_Vr1_5(dtAdv, CDate(dtCom.Rows(0)("yearfrom")), CDate(dtCom.Rows(0)("yearto")), prjname, cn, True)
        Else
            MR_PrepairDataTableWithqueryGSTR2_Vr1_5(dtAdv, CDate(dtCom.Rows(0)("yearfrom")), CDate(dtCom.Rows(0)("yearto")), prjname, cn, False)
        End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
        ' The grid is unbound first because clearing Rows on a data-bound DataGridView throws
        ' InvalidOperationException. Clearing Columns lets the rebind rebuild the columns from
        ' dtAdv when AutoGenerateColumns is left at its default.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdv
        ' Headers of columns 1 to 9 are blanked. Column 0 keeps its column name as its header,
        ' because the captions are shown in the data rows instead.
        dg.Columns(1).HeaderText = ""
        dg.Columns(2).HeaderText = ""
        dg.Columns(3).HeaderText = ""
        dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = ""
        dg.Columns(6).HeaderText = ""
        dg.Columns(7).HeaderText = ""
        dg.Columns(8).HeaderText = ""
        dg.Columns(9).HeaderText = ""

        ' Every index from here on assumes at least ten columns and three rows. If loading left
        ' fewer, the exception escapes to the caller after the Finally closes the connection.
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

        ' These are column-wide defaults. The per-cell styles below override them for rows 0 and
        ' 2, so only row 1 and any later rows keep the right alignment, for example Total Inv
        ' Value in column 2.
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
        ' Right-aligns only columns 2, 6 and 7 in row 1, the cells beneath the row-0 labels Total
        ' Inv Value, Total Taxable Value and Total Cess.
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

        ' Row 2 cell 4 holds the caption "Applicable % of Tax Rate" in a 70-pixel column. Wrapping
        ' it, with a 30-pixel row height, gives room for it to show on two lines.
        dg.Rows(2).Cells(4).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Height = 30

        Finally
        ' Runs on success, on a layout exception, and after the inner Catch has shown the load
        ' error.
        cn.Close()
        End Try
    End Sub
#End Region
End Module
