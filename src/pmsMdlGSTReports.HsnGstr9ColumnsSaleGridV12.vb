' Builds an HSN-wise tax summary as DataTables and shows it in a DataGridView. Two private helpers
' shape a twelve-column table. One adds the columns. The other then adds three rows: totals
' labels, a blank row and column headings, so it must run second. The public routine opens a
' connection and reads the company's year range. It has other module routines build and fill a
' sale table, optionally copies that table's rows from index 3 onward into a caller's table, then
' binds the sale table to the grid and styles its first ten columns and first three rows. Every
' routine runs under On Error Resume Next, so a failing statement is skipped and execution
' continues.
Imports System
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Point
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Math
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Windows.Forms

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds the twelve columns that MR_HSNGSTR9COLUMN2V1_2 later fills by position (indexes 0 to
    ''' 11). Only column 0 gets a real name, which also serves as the summary title; the other
    ''' eleven are added with an empty name.
    ''' </summary>
    Private Sub MR_HSNGSTR9COLUMN1V1_2(ByRef dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New System.Data.DataColumn("Summary For HSN(12)", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Appends three rows and fills them. Row 0 holds the totals labels, row 1 is all empty strings
    ''' and row 2 holds the column headings. It needs the twelve columns from
    ''' MR_HSNGSTR9COLUMN1V1_2; a write to a missing index raises and is skipped by On Error Resume
    ''' Next.
    ''' </summary>
    Private Sub MR_HSNGSTR9COLUMN2V1_2(ByRef dtAdv As DataTable)
        On Error Resume Next
        Dim rowindex As Integer, drow As DataRow
        For rowindex = 0 To 2
            drow = dtAdv.NewRow : dtAdv.Rows.Add(drow)
        Next
        ' The labels are written to Rows(0) to Rows(2) by absolute index, so the table must start
        ' empty. If it already had rows, the three new rows land after them and the labels
        ' overwrite the earlier first three rows instead.
        For rowindex = 0 To 2
            If rowindex = 2 Then
                dtAdv.Rows(rowindex).Item(0) = "HSN Code*"
                dtAdv.Rows(rowindex).Item(1) = "Description"
                dtAdv.Rows(rowindex).Item(2) = "UQC *"
                dtAdv.Rows(rowindex).Item(3) = "Total quantity*"
                dtAdv.Rows(rowindex).Item(4) = "Total Taxable value (|)*"
                dtAdv.Rows(rowindex).Item(5) = "Is supply applicable for concessional rate of tax*"
                dtAdv.Rows(rowindex).Item(6) = "Rate of Tax (%)*"
                dtAdv.Rows(rowindex).Item(7) = "Integrated Tax (|)"
                dtAdv.Rows(rowindex).Item(8) = "Central Tax (|)"
                dtAdv.Rows(rowindex).Item(9) = "State/UT Tax (|)"
                dtAdv.Rows(rowindex).Item(10) = "Cess"
                dtAdv.Rows(rowindex).Item(11) = "Action*"
            ElseIf rowindex = 0 Then
                dtAdv.Rows(rowindex).Item(0) = "No. of HSN"
                dtAdv.Rows(rowindex).Item(1) = ""
                dtAdv.Rows(rowindex).Item(2) = ""
                dtAdv.Rows(rowindex).Item(3) = ""
                dtAdv.Rows(rowindex).Item(4) = "Total Taxable Value"
                dtAdv.Rows(rowindex).Item(5) = ""
                dtAdv.Rows(rowindex).Item(6) = ""
                dtAdv.Rows(rowindex).Item(7) = "Total Integrated Tax"
                dtAdv.Rows(rowindex).Item(8) = "Total Central Tax"
                dtAdv.Rows(rowindex).Item(9) = "Total State/UT Tax"
                dtAdv.Rows(rowindex).Item(10) = "Total Cess"
                dtAdv.Rows(rowindex).Item(11) = ""
            Else
                dtAdv.Rows(rowindex).Item(0) = ""
                dtAdv.Rows(rowindex).Item(1) = ""
                dtAdv.Rows(rowindex).Item(2) = ""
                dtAdv.Rows(rowindex).Item(3) = ""
                dtAdv.Rows(rowindex).Item(4) = ""
                dtAdv.Rows(rowindex).Item(5) = ""
                dtAdv.Rows(rowindex).Item(6) = ""
                dtAdv.Rows(rowindex).Item(7) = ""
                dtAdv.Rows(rowindex).Item(8) = ""
                dtAdv.Rows(rowindex).Item(9) = ""
                dtAdv.Rows(rowindex).Item(10) = ""
                dtAdv.Rows(rowindex).Item(11) = ""
            End If
        Next
        drow = Nothing
    End Sub

    ''' <summary>
    ''' Fills a sale table for the company's year range, optionally copies its rows from index 3
    ''' onward into hsntable2, and binds it to dg with fixed widths and alignments. exemptrate,
    ''' nilrate, nongstrate, lcr and lcrall are passed straight to MR_PrepairDataTableForGSTRSALE9;
    ''' src only decides the one Boolean argument that follows nongstrate.
    ''' </summary>
    Public Sub MR_HSNSUMMARYGSTRSALE9(ByVal dg As Windows.Forms.DataGridView, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, Optional ByVal src As Integer = 0, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByRef hsntable2 As DataTable = Nothing)
        On Error Resume Next
        Dim dtpur As New DataTable, dtsr As New DataTable
        Dim dtckp As New DataTable
        Dim dtcom As New DataTable
        Dim rowindex As Integer, cols As Integer
        Dim mcn As New Data.OleDb.OleDbConnection

        ' The connection stays open for every load below and is closed at the end. Because of On
        ' Error Resume Next, the Close is still reached after any earlier failure.
        pmsOpenConnection(mcn)

        dtpur = New DataTable
        dtsr = New DataTable
        dtckp = New DataTable
        dtcom = New DataTable
        dtcom.Rows.Clear()
        dtcom.Columns.Clear()
        ' Row 0 of company supplies yearfrom and yearto. If company has no rows, that access
        ' raises, the whole fill call below is skipped, and dtType keeps only its columns.
        dtcom = pmsFillTable("Select * from company", mcn)

        Dim dtType As New DataTable
        dtType.Clear()
        dtType.Columns.Clear()

        dtType = New DataTable : dtType.TableName = "SaleTable"
        pmsLoadGrossGSTR1(mcn)

        ' Both column builders run on the same empty table before any fill, in this order, so the
        ' fill can rely on the columns they create.
        MR_CreateColumnForGSTRSALE99(dtType)
        MR_CreateColumnForGSTRSALE9(dtType)

        ' src = 0 passes True; any other value, such as 1 or -1, passes False.
        If src = 0 Then

            MR_PrepairDataTableForGSTRSALE9(dtType, dtcom.Rows(0)!yearfrom, dtcom.Rows(0)!yearto, mcn, exemptrate, nilrate, nongstrate, True, lcr, lcrall)

        Else
            MR_PrepairDataTableForGSTRSALE9(dtType, dtcom.Rows(0)!yearfrom, dtcom.Rows(0)!yearto, mcn, exemptrate, nilrate, nongstrate, False, lcr, lcrall)

        End If
        ' The copy runs only when the caller passes a table; the default Nothing skips it.
        If Not hsntable2 Is Nothing Then
            Dim rw As DataRow

            ' Rows of an earlier report are dropped, as the other HSN summaries do. A new row is
            ' prepared here before the loop, and each copied row is appended. With 8 rows in
            ' dtType, rows 3 to 7 give five rows.
            hsntable2.Clear()
            rw = hsntable2.NewRow
            rowindex = 3
            cols = 0
            While rowindex <= dtType.Rows.Count - 1
                cols = 0
                While cols <= dtType.Columns.Count - 1
                    ' The copy writes each dtType row from index 3 onward into a new hsntable2
                    ' row, by column position. hsntable2 needs at least as many columns
                    ' as dtType. Writes into missing columns are skipped silently.
                    rw(cols) = dtType.Rows(rowindex)(cols)
                    cols = cols + 1
                End While
                ' A DataRow can be added to a table only once, so a fresh NewRow is taken after
                ' each Add. The row made after the last pass is never added and stays detached.
                hsntable2.Rows.Add(rw)
                rw = hsntable2.NewRow
                rowindex = rowindex + 1
            End While
        End If
        ' Unbinding comes first because Rows.Clear throws on a data-bound DataGridView. Rebinding
        ' then rebuilds the grid's columns from dtType. Every index from 0 to 9 below assumes at
        ' least ten columns; on a narrower table the extra lines raise and are skipped.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtType
        ' Column 0 keeps the header text taken from dtType's column name; the headers of columns 1
        ' to 9 are emptied.
        dg.Columns(1).HeaderText = ""
        dg.Columns(2).HeaderText = ""
        dg.Columns(3).HeaderText = ""
        dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = ""
        dg.Columns(6).HeaderText = ""
        dg.Columns(7).HeaderText = ""
        dg.Columns(8).HeaderText = ""
        dg.Columns(9).HeaderText = ""

        dg.Columns(0).Width = 140 : dg.Columns(1).Width = 180 : dg.Columns(2).Width = 90
        dg.Columns(3).Width = 80 : dg.Columns(4).Width = 100 : dg.Columns(5).Width = 130
        dg.Columns(6).Width = 130 : dg.Columns(7).Width = 130 : dg.Columns(8).Width = 130
        dg.Columns(9).Width = 110

        ' Column 0 is centred and columns 3 to 9 are right-aligned; columns 1 and 2 keep the
        ' default alignment.
        dg.Columns(0).DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleRight
        dg.Columns(4).DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleRight
        dg.Columns(6).DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleRight
        dg.Columns(7).DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleRight

        dg.Columns(0).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(1).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(2).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(4).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(5).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(6).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(7).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(8).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Columns(9).HeaderCell.Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        ' Rows 0 and 2 are centred across columns 0 to 9, while row 1 centres only cell 0. With
        ' fewer than three rows, the lines for missing rows raise and are skipped.
        dg.Rows(0).Cells(0).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(1).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(2).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(3).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(4).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(5).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(6).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(7).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(8).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(0).Cells(9).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(0).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(0).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(1).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(2).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(3).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(4).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(5).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(6).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(7).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(8).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        dg.Rows(2).Cells(9).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter

        ' From row 3 onward only column 0 is centred, so other cells keep their column alignment.
        ' With 6 grid rows, rows 3, 4 and 5 are styled; with 3 rows or fewer the loop body never
        ' runs.
        rowindex = 3

        If dg.RowCount > 2 Then
            While rowindex <= dg.RowCount - 1
                dg.Rows(rowindex).Cells(0).Style.Alignment = Windows.Forms.DataGridViewContentAlignment.MiddleCenter

                rowindex = rowindex + 1
            End While
        End If
        mcn.Close()
        rowindex = 0 : cols = 0
    End Sub

End Module
