' Builds and styles the on-screen grid for a purchase-side GST return. One routine reads the
' company's financial-year bounds, hands a fresh table named SaleTable to three builder calls,
' then binds it to a DataGridView and formats it by fixed column and row positions. Two private
' helpers shape a similar table: one adds eighteen untyped columns, and the other appends three
' caption rows that fill columns 0 to 17, so it needs those columns to exist first. Every routine
' runs under On Error Resume Next, so a failing statement is skipped silently and the next one
' still runs.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO.Compression
Imports System.Windows
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds eighteen columns of type Object: a long summary caption at index 0, then A1 to A17 at
    ''' indices 1 to 17, which the caption rows fill. Under Resume Next, a name already in the table
    ''' makes that one Add fail and be skipped, so a second call leaves the table with its original
    ''' eighteen columns.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsPURGSTR44(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary Of Supplies From Unregistered Suppliers B2BUR(4B)", GetType(Object)))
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
        dtAdv.Columns.Add(New DataColumn("A13", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A14", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A15", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A16", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A17", GetType(Object)))
    End Sub

    ''' <summary>
    ''' Appends three blank rows, then fills columns 0 to 17 of rows 0 to 2. Row 2 gets per-invoice
    ''' captions, row 0 gets totals captions, and row 1 is all empty strings. Rows are addressed by
    ''' absolute index, so the captions land on the new rows only when the table starts empty; with
    ''' two rows already present, row 2 would be the first appended one.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsPURGSTR4(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        For i = 0 To 2
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
        Next
        For i = 0 To 2
            If i = 2 Then
                dtMain.Rows(i).Item(0) = "Supplier Name"
                dtMain.Rows(i).Item(1) = "Invoice Number"
                dtMain.Rows(i).Item(2) = "Invoice date"
                dtMain.Rows(i).Item(3) = "Invoice Value"
                dtMain.Rows(i).Item(4) = "Place Of Supply"
                dtMain.Rows(i).Item(5) = "Supply Type"
                dtMain.Rows(i).Item(6) = "Rate"
                dtMain.Rows(i).Item(7) = "Taxable Value"
                dtMain.Rows(i).Item(8) = "Integrated Tax Paid"
                dtMain.Rows(i).Item(9) = "Central Tax Paid"
                dtMain.Rows(i).Item(10) = "State/UT Tax Paid"
                dtMain.Rows(i).Item(11) = "Cess Paid"
                dtMain.Rows(i).Item(12) = "Action"
                dtMain.Rows(i).Item(13) = "Eligibility For ITC"
                dtMain.Rows(i).Item(14) = "Availed ITC Integrated Tax"
                dtMain.Rows(i).Item(15) = "Availed ITC Central Tax"
                dtMain.Rows(i).Item(16) = "Availed ITC State/UT Tax"
                dtMain.Rows(i).Item(17) = "Availed ITC Cess"
            Else
                ' Row 0 is the totals line. Columns 2, 4, 5, 6, 12 and 13 are blank here, matching
                ' the date, place, supply type, rate, action and eligibility captions in row 2.
                If i = 0 Then
                    dtMain.Rows(i).Item(0) = "No. of Suppliers"
                    dtMain.Rows(i).Item(1) = "No. of Invoices (Of Reg Recipient)"
                    dtMain.Rows(i).Item(2) = ""
                    dtMain.Rows(i).Item(3) = "Total Invoice Value"
                    dtMain.Rows(i).Item(4) = ""
                    dtMain.Rows(i).Item(5) = ""
                    dtMain.Rows(i).Item(6) = ""
                    dtMain.Rows(i).Item(7) = "Total Taxable Value"
                    dtMain.Rows(i).Item(8) = "Total Integrated Tax Paid"
                    dtMain.Rows(i).Item(9) = "Total Central Tax Paid"
                    dtMain.Rows(i).Item(10) = "Total TState/UT Tax Paid"
                    dtMain.Rows(i).Item(11) = "Total Cess Paid"
                    dtMain.Rows(i).Item(12) = ""
                    dtMain.Rows(i).Item(13) = ""
                    dtMain.Rows(i).Item(14) = "Total Availed ITC Integrated Tax"
                    dtMain.Rows(i).Item(15) = "Total Availed ITC Central Tax"
                    dtMain.Rows(i).Item(16) = "Total Availed ITC State/UT Tax"
                    dtMain.Rows(i).Item(17) = "Total Availed ITC Cess"
                Else
                    ' Empty strings rather than DBNull, so every cell of this spacer row holds a
                    ' value.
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
                    dtMain.Rows(i).Item(13) = ""
                    dtMain.Rows(i).Item(14) = ""
                    dtMain.Rows(i).Item(15) = ""
                    dtMain.Rows(i).Item(16) = ""
                    dtMain.Rows(i).Item(17) = ""

                End If
            End If
        Next
        dr = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch: it opens a connection, reads company, builds dtMain, binds
    ''' it, then applies fixed widths, alignments and wrapping by position. dtmain2 and flag are
    ''' only passed through to the prepare call. Every styling index assumes at least sixteen
    ''' columns and three rows; under Resume Next, a missing index skips just that one line.
    ''' </summary>
    Public Sub MR_PRGST4(ByVal dg As DataGridView, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False)
        On Error Resume Next
        Dim dtDNVS As DataTable = New DataTable
        Dim dtTotal As DataTable = New DataTable
        Dim dtTotalDNSV As DataTable = New DataTable
        Dim dtComp As DataTable = New DataTable
        Dim pb As Integer
        Dim cnHSN As OleDb.OleDbConnection = New OleDb.OleDbConnection
        ' The connection stays open through the prepare call, which receives it, and is closed
        ' only at the end.
        pmsOpenConnection(cnHSN)
        dtDNVS = New DataTable
        dtTotal = New DataTable
        dtTotalDNSV = New DataTable
        dtComp = New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        ' Only the first company row is used. Its yearfrom and yearto become the period bounds for
        ' the prepare call.
        dtComp = pmsFillTable("Select * from company", cnHSN)

        Dim dtMain As DataTable = New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        MR_CreateColumnPRGSTR44(dtMain)
        MR_CreateColumnPRGSTR4(dtMain)
        ' If company has no row or either date fails CDate, the error is raised while the
        ' arguments are evaluated. Resume Next then skips this whole call, and dtMain keeps only
        ' what the two column calls added.
        MR_PrepairDataTablePRGSTR4(dtMain, CDate(dtComp.Rows(0)("yearfrom")), CDate(dtComp.Rows(0)("yearto")), cnHSN, dtmain2, flag)

        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain
        ' Headers of columns 1 to 15 are blanked, leaving the caption rows in the data as the
        ' visible labels. Column 0 keeps its dtMain column name, and columns from 16 on are not
        ' touched.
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
        dg.Columns(14).HeaderText = ""
        dg.Columns(15).HeaderText = ""

        ' Widths are in pixels and are set for columns 0 to 15 only; any later column keeps the
        ' grid's default width.
        dg.Columns(0).Width = 130
        dg.Columns(1).Width = 75
        dg.Columns(2).Width = 120
        dg.Columns(3).Width = 170
        dg.Columns(4).Width = 120
        dg.Columns(5).Width = 75
        dg.Columns(6).Width = 70
        dg.Columns(7).Width = 90
        dg.Columns(8).Width = 140
        dg.Columns(9).Width = 65
        dg.Columns(10).Width = 120
        dg.Columns(11).Width = 140
        dg.Columns(12).Width = 120
        dg.Columns(13).Width = 130
        dg.Columns(14).Width = 90
        dg.Columns(15).Width = 100

        ' Data in columns 8 and 15 is left-aligned, and columns 9 to 11, 13 and 14 are
        ' right-aligned. Columns 0 to 7 and 12 keep the default, and the per-cell styles set below
        ' override these for particular rows.
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(13).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(15).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft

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
        ' Row 0 is centered across columns 0 to 11, overriding column defaults such as the right
        ' alignment of 9 to 11.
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

        ' In row 1 only cells 0, 1 and 3 are centered; the rest keep their column alignment.
        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Rows after index 2 come below the three heading rows. In each, cells 2, 4 and 5 are
        ' centered and cell 15 is left-aligned. With RowCount 5, pb takes 3 and 4; with three or
        ' fewer rows the loop does not run.
        For pb = 3 To dg.RowCount - 1
            dg.Rows(pb).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(pb).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(pb).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(pb).Cells(15).Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        Next

        ' Row 2 is centered across columns 0 to 11, like row 0.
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

        ' Wrapping is on for row 2 cells 1 to 4, 6 and 8. The AllCellsExceptHeaders auto-size
        ' below then grows that row's height, so the wrapped text shows in full.
        dg.Rows(2).Cells(1).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Cells(2).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Cells(3).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Cells(4).Style.WrapMode = DataGridViewTriState.True

        dg.Rows(2).Cells(6).Style.WrapMode = DataGridViewTriState.True


        dg.Rows(2).Cells(8).Style.WrapMode = DataGridViewTriState.True

        dg.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders

        ' Reached whether or not earlier steps failed, since Resume Next carries control through
        ' to here.
        cnHSN.Close()
        pb = 0
    End Sub
End Module
