' Builds the B2CL sales grid for a GST report, and holds two helpers that lay out a 13-column
' summary sheet. MR_B2CLGST_MAIN opens one OleDb connection and reads the company's year bounds.
' It has MR_B2CLGSTREPORT fill a table named SaleTable over that range, binds the table to the
' supplied grid and, when mrflag is set, formats the first three grid rows and ten columns. The
' two helpers fit together: the first adds 13 columns and the second writes 13 cells into each of
' three rows. Every routine runs under On Error Resume Next, so a failing statement is skipped
' rather than raised.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports CrystalDecisions.Shared
Imports brimeRa.mdlGSTE
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds 13 Object-typed columns: a summary column followed by A1 to A12. If a name already
    ''' exists, Columns.Add throws and On Error Resume Next skips just that add, so a second call
    ''' adds no duplicates and does not fail.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR11(dtAdv As DataTable)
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
    ''' Appends three empty rows, then labels a header block. Row 0 gets total captions, row 1 is
    ''' blanked and row 2 gets the per-invoice field headings. It writes cells 0 to 12, so it needs
    ''' the 13 columns MR_CreateColumnForAdvanceDetailsGSTR11 adds; with fewer columns the
    ''' out-of-range writes are skipped silently.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR1(dtMain As DataTable)
        On Error Resume Next
        Dim r As DataRow
        For i = 0 To 2
            r = dtMain.NewRow
            dtMain.Rows.Add(r)
        Next
        ' Rows are addressed by absolute index 0 to 2, so the captions fall on the three rows just
        ' appended only when the table starts with no rows.
        For i = 0 To 2
            If i = 2 Then
                dtMain.Rows(i).Item(0) = "GSTIN/UIN of Recipient"
                dtMain.Rows(i).Item(1) = "Receiver Name"
                dtMain.Rows(i).Item(2) = "Invoice Number"
                dtMain.Rows(i).Item(3) = "Invoice date"
                dtMain.Rows(i).Item(4) = "Invoice Value"
                dtMain.Rows(i).Item(5) = "Place Of Supply"
                dtMain.Rows(i).Item(6) = "Reverse Charge"
                dtMain.Rows(i).Item(7) = "Applicable % of Tax Rate"
                dtMain.Rows(i).Item(8) = "Invoice Type"
                dtMain.Rows(i).Item(9) = "E-Commerce GSTIN"
                dtMain.Rows(i).Item(10) = "Rate"
                dtMain.Rows(i).Item(11) = "Taxable Value"
                dtMain.Rows(i).Item(12) = "Cess Amount"
            ElseIf i = 0 Then
                dtMain.Rows(i).Item(0) = "No. of Recipients"
                dtMain.Rows(i).Item(1) = ""
                dtMain.Rows(i).Item(2) = "No. of Invoices"
                dtMain.Rows(i).Item(3) = ""
                dtMain.Rows(i).Item(4) = "Total Invoice Value"
                dtMain.Rows(i).Item(5) = ""
                dtMain.Rows(i).Item(6) = ""
                dtMain.Rows(i).Item(7) = ""
                dtMain.Rows(i).Item(8) = ""
                dtMain.Rows(i).Item(9) = ""
                dtMain.Rows(i).Item(10) = ""
                dtMain.Rows(i).Item(11) = "Total Taxable Value"
                dtMain.Rows(i).Item(12) = "Total Cess"
            Else
                dtMain.Rows(i).Item(0) = ""
                dtMain.Rows(i).Item(1) = ""
                dtMain.Rows(i).Item(2) = ""
                dtMain.Rows(i).Item(3) = ""
                dtMain.Rows(i).Item(4) = ""
                dtMain.Rows(i).Item(5) = ""
                dtMain.Rows(i).Item(6) = ""
                dtMain.Rows(i).Item(7) = ""
                dtMain.Rows(i).Item(8) = ""
                dtMain.Rows(i).Item(9) = ""
                dtMain.Rows(i).Item(10) = ""
                dtMain.Rows(i).Item(11) = ""
                dtMain.Rows(i).Item(12) = ""
            End If
        Next
        r = Nothing
    End Sub

    ''' <summary>
    ''' Fills and shows the B2CL register. src picks the fifth argument of MR_B2CLGSTREPORT, and the
    ''' remaining flags and prjnm are passed through unchanged. mrflag is also passed on, and it
    ''' switches on the grid layout below.
    ''' </summary>
    Public Sub MR_B2CLGST_MAIN(dg As DataGridView, prjname As String, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False _
        , Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False _
        , Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional prjnm As String = "PMS")

        ' A failing statement is skipped and execution continues, which is why the connection is
        ' still closed at the end even when the report fill fails.
        On Error Resume Next

        Dim cnSaleRegister As New OleDbConnection
        ' One connection serves both the company lookup and the report fill, and it is closed only
        ' after the grid is bound.
        pmsOpenConnection(cnSaleRegister)
        Dim dtSaleRegister As New DataTable
        Dim dtSaleRegister6 As New DataTable
        Dim dtSaleRegister4 As New DataTable
        Dim dtcompany As New DataTable

        dtSaleRegister = New DataTable
        dtSaleRegister6 = New DataTable
        dtSaleRegister4 = New DataTable
        dtcompany = New DataTable

        dtcompany.Rows.Clear()
        dtcompany.Columns.Clear()
        ' The company table is replaced by the query result, and only its first row's yearfrom and
        ' yearto are read. If the query returns no rows, Rows(0) throws while the arguments are
        ' evaluated. The whole MR_B2CLGSTREPORT call is then skipped, and the grid is bound to the
        ' table as the two column helpers left it.
        dtcompany = pmsFillTable("Select * from company", cnSaleRegister)

        Dim dtB2clRegister As New DataTable
        dtB2clRegister.Clear()
        dtB2clRegister.Columns.Clear()
        dtB2clRegister = New DataTable
        dtB2clRegister.TableName = "SaleTable"
        MR_B2CLCOLUMN1(dtB2clRegister)
        MR_B2CLCOLUMN2(dtB2clRegister)

        ' Example: src = 0 calls the report with True, and src = 1 or -1 calls it with False.
        ' Every other argument is the same in both branches.
        If src = 0 Then

            Call MR_B2CLGSTREPORT(dtB2clRegister, dtcompany.Rows(0).Item("yearfrom"), dtcompany.Rows(0).Item("yearto"), cnSaleRegister, True, ExNilAll, ExNilHsn, ExAll,
                                ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else

            Call MR_B2CLGSTREPORT(dtB2clRegister, dtcompany.Rows(0).Item("yearfrom"), dtcompany.Rows(0).Item("yearto"), cnSaleRegister, False, ExNilAll, ExNilHsn, ExAll,
                                  ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If

        ' The data source is cleared first because a DataGridView refuses Rows.Clear while it is
        ' data-bound. Clearing the columns then drops the previous binding's generated columns, so
        ' the new binding builds its own.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtB2clRegister
        ' The layout is applied to grid cells rather than the table, so it is lost on rebinding
        ' and is set again on each call. It assumes at least ten columns and three rows; any index
        ' past the end throws, and only that statement is skipped.
        If mrflag = True Then
            ' The headers of columns 1 to 9 are blanked, which leaves column 0's header as the
            ' only visible column caption.
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""
            dg.Columns(5).HeaderText = ""
            dg.Columns(6).HeaderText = ""
            dg.Columns(7).HeaderText = ""
            dg.Columns(8).HeaderText = ""
            dg.Columns(9).HeaderText = ""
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

            ' Rows 0 and 2 are centred across cells 0 to 8. Row 1 centres cell 0 and right-aligns
            ' cells 2, 6 and 7.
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

            ' Cell 4 of row 2 sits in a 70-pixel column, so it wraps. The row is raised to 30
            ' pixels to give a wrapped caption room for a second line.
            dg.Rows(2).Cells(4).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        cnSaleRegister.Close()

        ' Runs after the connection is closed and asks the runtime for a full collection of the
        ' tables discarded during this call.
        GC.Collect()
    End Sub

End Module
