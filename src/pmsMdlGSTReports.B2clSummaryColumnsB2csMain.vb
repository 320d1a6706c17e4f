' Builds the B2CS GST report grid. It opens a connection, reads the year range from the company
' table, and builds a table named SaleTable through the column and report helpers. It then binds
' that table to the grid and, when mrflag is set, restyles the first seven columns and rows 0 and
' 2. Two private helpers lay out a ten-column sheet: one adds the columns and the other adds three
' label rows by column index, so the columns must exist before the rows are written.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Module pmsMdlGSTReports


    ''' <summary>
    ''' Adds ten columns in a fixed order, with A1 to A9 as placeholder names, because the row
    ''' writer uses positions 0 to 9, not names. Calling this twice on the same table adds nothing,
    ''' since each duplicate name throws and the error is skipped.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR22(ByVal dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("Summary For B2CL(5)"))
        dtAdv.Columns.Add(New DataColumn("A1"))
        dtAdv.Columns.Add(New DataColumn("A2"))
        dtAdv.Columns.Add(New DataColumn("A3"))
        dtAdv.Columns.Add(New DataColumn("A4"))
        dtAdv.Columns.Add(New DataColumn("A5"))
        dtAdv.Columns.Add(New DataColumn("A6"))
        dtAdv.Columns.Add(New DataColumn("A7"))
        dtAdv.Columns.Add(New DataColumn("A8"))
        dtAdv.Columns.Add(New DataColumn("A9"))
    End Sub
    ''' <summary>
    ''' Appends three rows, then writes into Rows(0) to Rows(2). If the table already held rows,
    ''' those older first rows are overwritten and the new ones stay empty. With fewer than ten
    ''' columns, each write past the end is silently skipped.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR2(ByVal dtAdv As DataTable)
        On Error Resume Next

        Dim dr As DataRow

        For i = 0 To 2
            dr = dtAdv.NewRow()
            dtAdv.Rows.Add(dr)

        Next
        For j = 0 To 2
            If (j = 2) Then
                dtAdv.Rows(j)(0) = "Invoice Number"
                dtAdv.Rows(j)(1) = "Invoice date"
                dtAdv.Rows(j)(2) = "Invoice Value"
                dtAdv.Rows(j)(3) = "Place Of Supply"
                dtAdv.Rows(j)(4) = "Applicable % of Tax Rate"
                dtAdv.Rows(j)(5) = "Rate"
                dtAdv.Rows(j)(6) = "Taxable Value"
                dtAdv.Rows(j)(7) = "Cess Amount"
                dtAdv.Rows(j)(8) = "E-Commerce GSTIN"
                dtAdv.Rows(j)(9) = "Sale from Bonded WH"
            Else
                ' The summary labels in row 0 sit over the columns they total in row 2. Column 2
                ' "Total Inv Value" is above "Invoice Value", column 6 is above "Taxable Value"
                ' and column 7 is above "Cess Amount". The other cells are blank.
                If (j = 0) Then

                    dtAdv.Rows(j)(0) = "No. of Invoices"
                    dtAdv.Rows(j)(1) = ""
                    dtAdv.Rows(j)(2) = "Total Inv Value"
                    dtAdv.Rows(j)(3) = ""
                    dtAdv.Rows(j)(4) = ""
                    dtAdv.Rows(j)(5) = ""
                    dtAdv.Rows(j)(6) = "Total Taxable Value"
                    dtAdv.Rows(j)(7) = "Total Cess"
                    dtAdv.Rows(j)(8) = ""
                    dtAdv.Rows(j)(9) = ""
                Else
                    ' Row 1 gets empty strings rather than staying DBNull.
                    dtAdv.Rows(j)(0) = ""
                    dtAdv.Rows(j)(1) = ""
                    dtAdv.Rows(j)(2) = ""
                    dtAdv.Rows(j)(3) = ""
                    dtAdv.Rows(j)(4) = ""
                    dtAdv.Rows(j)(5) = ""
                    dtAdv.Rows(j)(6) = ""
                    dtAdv.Rows(j)(7) = ""
                    dtAdv.Rows(j)(8) = ""
                    dtAdv.Rows(j)(9) = ""
                End If

            End If

        Next
        dr = Nothing
    End Sub

    Public Sub MR_B2CSGST_MAIN(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal b2cscdnr As Boolean = False, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' Errors skip only the failing statement. If the company table has no rows, reading
        ' Rows(0) fails, the whole report call is skipped, the failure is shown, and the grid
        ' shows only the columns.
        On Error Resume Next

        Dim cn As New OleDbConnection
        Call pmsOpenConnection(cn)

        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Dim dt4 As New DataTable

        dt1 = New DataTable
        dt2 = New DataTable
        dt3 = New DataTable
        dt4 = New DataTable

        dt4.Rows.Clear()
        dt4.Columns.Clear()
        ' Only row 0's yearfrom and yearto are read, so with several company rows the first row's
        ' range is used.
        dt4 = pmsFillTable("Select * from company", cn)

        Dim dtBody As New DataTable
        dtBody.Clear()
        dtBody.Columns.Clear()

        dtBody = New DataTable()
        dtBody.TableName = "SaleTable"
        ' The columns are added while errors are still skipped, so a failure there goes
        ' unreported. Only the report call below jumps to DataFailed.
        MR_B2CSCOLUMN1(dtBody)
        MR_B2CSCOLUMN2(dtBody)
        On Error GoTo DataFailed
        ' src 0 passes True as the fifth argument and any other value, such as 2, passes False.
        ' The two calls are otherwise the same.
        If src = 0 Then
            MR_B2CSGSTREPORT(dtBody, CDate(dt4.Rows(0)("yearfrom")), CDate(dt4.Rows(0)("yearto")), cn, True, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            MR_B2CSGSTREPORT(dtBody, CDate(dt4.Rows(0)("yearfrom")), CDate(dt4.Rows(0)("yearto")), cn, False, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If
' Reached both by falling through and by the Resume in DataFailed. From here errors are skipped
' again.
DataPrepared:
        On Error Resume Next

        ' The data source is cleared first because clearing rows on a bound grid throws. Columns
        ' are cleared so the grid regenerates them from dtBody.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtBody

        ' The index-based styling needs at least seven columns and three rows. Any missing index
        ' makes that line fail, and it is skipped. Column 0 keeps its header text while columns 1
        ' to 6 are blanked.
        If mrflag = True Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(5).HeaderText = ""
            dg.Columns(6).HeaderText = ""

            dg.Columns(0).Width = 140
            dg.Columns(1).Width = 105
            dg.Columns(2).Width = 70
            dg.Columns(3).Width = 50
            dg.Columns(4).Width = 110
            dg.Columns(5).Width = 90
            dg.Columns(6).Width = 130

            dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Rows 0 and 2 are centred and row 1 is left alone. Row 2 also wraps text in column 2
            ' and is 30 pixels tall.
            dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' The connection is closed on both the normal and the error path, since DataFailed resumes
        ' at DataPrepared. Exit Sub keeps the normal path from falling into the handler.
        cn.Close()
        Exit Sub
DataFailed:
        ' The loader's own skipped errors do not come here. The grid is still bound, as the
        ' callers copy it.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        Resume DataPrepared
    End Sub

End Module
