' Builds the on-screen purchase GST grid for supplies from unregistered suppliers (B2BUR, table
' 4B), along with the layout tables behind it. MR_PURGST2 opens an OleDb connection and reads the
' financial-year range from the first company row. It then builds an empty table through two
' column helpers, hands that table and the connection to the query routine that fills it, binds
' the result to the grid and sets captions, widths and alignments. The two private helpers build a
' 17-column table and its three caption rows; the caption helper writes to columns 0 to 16, so the
' column helper must run first on the same table. Every routine runs under On Error Resume Next,
' so a failing statement is skipped and the next one still executes.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Math
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Data
Imports System.Web.Script.Serialization
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds 17 columns: a title column at index 0, then A1 to A16 at indexes 1 to 16. These match
    ''' the 17 cells that MR_CreateColumnForB2CSGSTR22 writes in each row. Each column is typed
    ''' Object, so it accepts any value, including the text captions written into the heading rows.
    ''' </summary>
    Private Sub MR_CreateColumnForB2CSGSTR2(ByVal dtAdv As DataTable)
        ' With errors resumed, a name that already exists in the table makes only that Columns.Add
        ' fail, and the remaining columns are still added.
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
    End Sub

    ''' <summary>
    ''' Appends three rows and fills them as a two-level heading. Row 0 holds summary captions
    ''' (counts and totals), row 1 is a blank spacer, and row 2 holds the per-invoice captions.
    ''' Columns that have no total get an empty string in row 0: invoice date, place of supply,
    ''' supply type, rate and ITC eligibility.
    ''' </summary>
    Private Sub MR_CreateColumnForB2CSGSTR22(ByVal dtMain As DataTable)
        On Error Resume Next

        ' The rows are then addressed by absolute index 0 to 2, so the table must be empty on
        ' entry. Otherwise the appended rows stay blank and the captions overwrite whatever rows
        ' already sit at 0 to 2.
        For irow = 0 To 2
            Dim NewRow As DataRow = dtMain.NewRow()
            dtMain.Rows.Add(NewRow)
        Next

        For irow = 0 To 2
            ' Row 2 is tested first. Row 0 is caught by the inner test, and row 1, for example,
            ' fails both tests and falls to the blank branch.
            If irow = 2 Then
                dtMain.Rows(irow)(0) = "Supplier Name"
                dtMain.Rows(irow)(1) = "Invoice Number"
                dtMain.Rows(irow)(2) = "Invoice date"
                dtMain.Rows(irow)(3) = "Invoice Value"
                dtMain.Rows(irow)(4) = "Place Of Supply"
                dtMain.Rows(irow)(5) = "Supply Type"
                dtMain.Rows(irow)(6) = "Rate"
                dtMain.Rows(irow)(7) = "Taxable Value"
                dtMain.Rows(irow)(8) = "Integrated Tax Paid"
                dtMain.Rows(irow)(9) = "Central Tax Paid"
                dtMain.Rows(irow)(10) = "State/UT Tax Paid"
                dtMain.Rows(irow)(11) = "Cess Paid"
                dtMain.Rows(irow)(12) = "Eligibility For ITC"
                dtMain.Rows(irow)(13) = "Availed ITC Integrated Tax"
                dtMain.Rows(irow)(14) = "Availed ITC Central Tax"
                dtMain.Rows(irow)(15) = "Availed ITC State/UT Tax"
                dtMain.Rows(irow)(16) = "Availed ITC Cess"
            Else
                If irow = 0 Then
                    dtMain.Rows(irow)(0) = "No. of Suppliers"
                    dtMain.Rows(irow)(1) = "No. of Invoices (Of Reg Recipient)"
                    dtMain.Rows(irow)(2) = ""
                    dtMain.Rows(irow)(3) = "Total Invoice Value"
                    dtMain.Rows(irow)(4) = ""
                    dtMain.Rows(irow)(5) = ""
                    dtMain.Rows(irow)(6) = ""
                    dtMain.Rows(irow)(7) = "Total Taxable Value"
                    dtMain.Rows(irow)(8) = "Total Integrated Tax Paid"
                    dtMain.Rows(irow)(9) = "Total Central Tax Paid"
                    dtMain.Rows(irow)(10) = "Total TState/UT Tax Paid"
                    dtMain.Rows(irow)(11) = "Total Cess Paid"
                    dtMain.Rows(irow)(12) = ""
                    dtMain.Rows(irow)(13) = "Total Availed ITC Integrated Tax"
                    dtMain.Rows(irow)(14) = "Total Availed ITC Central Tax"
                    dtMain.Rows(irow)(15) = "Total Availed ITC State/UT Tax"
                    dtMain.Rows(irow)(16) = "Total Availed ITC Cess"
                Else
                    ' Empty strings are assigned so the spacer cells hold empty text rather than
                    ' the DBNull that a new row starts with.
                    dtMain.Rows(irow)(0) = ""
                    dtMain.Rows(irow)(1) = ""
                    dtMain.Rows(irow)(2) = ""
                    dtMain.Rows(irow)(3) = ""
                    dtMain.Rows(irow)(4) = ""
                    dtMain.Rows(irow)(5) = ""
                    dtMain.Rows(irow)(6) = ""
                    dtMain.Rows(irow)(7) = ""
                    dtMain.Rows(irow)(8) = ""
                    dtMain.Rows(irow)(9) = ""
                    dtMain.Rows(irow)(10) = ""
                    dtMain.Rows(irow)(11) = ""
                    dtMain.Rows(irow)(12) = ""
                    dtMain.Rows(irow)(13) = ""
                    dtMain.Rows(irow)(14) = ""
                    dtMain.Rows(irow)(15) = ""
                    dtMain.Rows(irow)(16) = ""
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Fills dg with the B2BUR purchase report for the company's financial year. ssno1, ssno2,
    ''' dtmain2 and flag are forwarded unchanged to the query routine. When flag is True, dtmain2 is
    ''' first emptied of rows and columns, so the caller must pass a table in that case.
    ''' </summary>
    Public Sub MR_PURGST2(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False)
        On Error Resume Next

        Dim dtadv As New DataTable
        Dim dtadv2 As New DataTable
        Dim dtadvp As New DataTable
        Dim dtCompany As New DataTable
        Dim con As New OleDbConnection

        ' The connection stays open through the query call and is closed only at the end of this
        ' routine.
        pmsOpenConnection(con)
        If flag Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If
        dtadv = New DataTable
        dtadv2 = New DataTable
        dtadvp = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' Only the first company row is used: its yearfrom and yearto values become the date range
        ' passed to the query. If there is no company row, the statement that reads Rows(0) fails
        ' and is skipped, and the grid is bound to the unfilled table.
        dtCompany = pmsFillTable("Select * from company", con)

        Dim dtAdvance As New DataTable
        dtAdvance.Clear()
        dtAdvance.Columns.Clear()
        dtAdvance = New DataTable
        dtAdvance.TableName = "SaleTable"

        MR_CreateColumnForAdvanceDetailsPURGSTR22(dtAdvance)
        MR_CreateColumnForAdvanceDetailsPURGSTR2(dtAdvance)

        ' Both branches pass the same arguments except the sixth, which is True only when src is
        ' 0.
        If src = 0 Then
            MR_PrepairDataTableWithqueryPURGSTR2(dtAdvance, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), prjname, con, True, ssno1, ssno2, dtmain2, flag)
        Else
            MR_PrepairDataTableWithqueryPURGSTR2(dtAdvance, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), prjname, con, False, ssno1, ssno2, dtmain2, flag)
        End If

        ' DataSource is set to Nothing before Rows.Clear because clearing rows of a bound grid
        ' throws. Clearing the columns too drops any left from an earlier report, so the indexes
        ' below refer only to columns generated from dtAdvance.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdvance
        ' Headers of columns 1 to 17 are blanked, so column 0 is the only one that shows a header
        ' caption.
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
        dg.Columns(16).HeaderText = ""
        dg.Columns(17).HeaderText = ""

        ' Widths are in pixels and are set for columns 0 to 16.
        dg.Columns(0).Width = 140
        dg.Columns(1).Width = 180
        dg.Columns(2).Width = 75
        dg.Columns(3).Width = 130
        dg.Columns(4).Width = 120
        dg.Columns(5).Width = 100
        dg.Columns(6).Width = 70
        dg.Columns(7).Width = 140
        dg.Columns(8).Width = 160
        dg.Columns(9).Width = 140
        dg.Columns(10).Width = 140
        dg.Columns(11).Width = 90
        dg.Columns(12).Width = 100
        dg.Columns(13).Width = 180
        dg.Columns(14).Width = 160
        dg.Columns(15).Width = 160
        dg.Columns(16).Width = 140


        ' Columns 3, 7 to 11 and 13 to 16 are right-aligned, and columns 5, 6 and 12 are centred.
        ' The others keep the grid's default alignment.
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(13).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(15).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(16).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' Header captions are centred for every column from 0 to 16 except 6 and 7.
        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(13).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(14).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(15).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(16).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Cell styles override the column defaults above for the first three rows. Row 0 and row 2
        ' are centred in cells 0 to 10, while row 1 is centred only in cells 0 and 1. The grid
        ' needs at least three rows; with fewer, each line that references a missing row fails and
        ' is skipped.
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

        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter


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

        ' Closing the connection does not unbind anything: dtAdvance is already in memory and
        ' stays bound to dg.
        con.Close()
    End Sub

End Module
