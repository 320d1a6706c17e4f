' Builds a three-row caption layout for a GSTR-4 style purchase report and shows the report in a
' DataGridView. The first helper adds nineteen Object-typed columns to a table. The second appends
' three rows and fills them with summary labels, a blank spacer and per-invoice headings.
' MR_PURGST4 reads the financial-year range from the first company row and builds a table named
' "SaleTable" through two column routines and a query routine. It then binds that table to the
' grid and sets headers, widths and alignment. Every routine runs under On Error Resume Next, so a
' failing step is skipped and the next one still runs.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Microsoft.VisualBasic.PowerPacks
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds a captioned first column followed by A1 to A18, giving nineteen columns at indexes 0 to
    ''' 18 to match the label routine below. A second call on the same table raises a duplicate-name
    ''' error on each Add, and On Error Resume Next skips it, so the table keeps its original
    ''' nineteen columns.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsPGSTR44(ByVal dtAdv As DataTable)
        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("Summary Of Supplies From Registered Suppliers B2B(3)", GetType(Object)))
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
        dtAdv.Columns.Add(New DataColumn("A18", GetType(Object)))

    End Sub

    ''' <summary>
    ''' Expects dtMain to have at least nineteen columns and no rows. If a column index is missing,
    ''' the Item assignment fails and is skipped, so only the existing columns get labels. Labels
    ''' are written by position to Rows(0) to Rows(2). If the table already held rows, those first
    ''' three rows would be overwritten and the three new rows would stay empty.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsPGSTR4(ByVal dtMain As DataTable)
        On Error Resume Next

        Dim rowd1 As DataRow
        ' Three rows are appended first so that the index loop below can address rows 0, 1 and 2.
        For rr = 0 To 2
            rowd1 = dtMain.NewRow()
            dtMain.Rows.Add(rowd1)
        Next

        For rr = 0 To 2

            ' Row 2 carries the per-invoice column headings.
            If rr = 2 Then

                dtMain.Rows(rr).Item(0) = "GSTIN of Supplier"
                dtMain.Rows(rr).Item(1) = "Invoice Number"
                dtMain.Rows(rr).Item(2) = "Invoice date"
                dtMain.Rows(rr).Item(3) = "Invoice Value"
                dtMain.Rows(rr).Item(4) = "Place Of Supply"
                dtMain.Rows(rr).Item(5) = "Reverse Charge"
                dtMain.Rows(rr).Item(6) = "Invoice Type"
                dtMain.Rows(rr).Item(7) = "Rate"
                dtMain.Rows(rr).Item(8) = "Taxable Value"
                dtMain.Rows(rr).Item(9) = "Integrated Tax Paid"
                dtMain.Rows(rr).Item(10) = "Central Tax Paid"
                dtMain.Rows(rr).Item(11) = "State/UT Tax Paid"
                dtMain.Rows(rr).Item(12) = "Cess Paid"
                dtMain.Rows(rr).Item(13) = "Action"
                dtMain.Rows(rr).Item(14) = "Eligibility For ITC"
                dtMain.Rows(rr).Item(15) = "Availed ITC Integrated Tax"
                dtMain.Rows(rr).Item(16) = "Availed ITC Central Tax"
                dtMain.Rows(rr).Item(17) = "Availed ITC State/UT Tax"
                dtMain.Rows(rr).Item(18) = "Availed ITC Cess"


            ElseIf rr = 0 Then

                dtMain.Rows(rr).Item(0) = "No. of Suppliers"
                dtMain.Rows(rr).Item(1) = "No. of Invoices"
                dtMain.Rows(rr).Item(2) = ""
                dtMain.Rows(rr).Item(3) = "Total Invoice Value"
                dtMain.Rows(rr).Item(4) = ""
                dtMain.Rows(rr).Item(5) = ""
                dtMain.Rows(rr).Item(6) = ""
                dtMain.Rows(rr).Item(7) = ""
                dtMain.Rows(rr).Item(8) = "Total Taxable Value"
                dtMain.Rows(rr).Item(9) = "Total Integrated Tax Paid"
                dtMain.Rows(rr).Item(10) = "Total Central Tax Paid"
                dtMain.Rows(rr).Item(11) = "Total TState/UT Tax Paid"
                dtMain.Rows(rr).Item(12) = "Total Cess"
                dtMain.Rows(rr).Item(13) = ""
                dtMain.Rows(rr).Item(14) = ""
                dtMain.Rows(rr).Item(15) = "Total Availed ITC Integrated Tax"
                dtMain.Rows(rr).Item(16) = "Total Availed ITC Central Tax"
                dtMain.Rows(rr).Item(17) = "Total Availed ITC State/UT Tax"
                dtMain.Rows(rr).Item(18) = "Total Availed ITC Cess"


            Else
                dtMain.Rows(rr).Item(0) = ""
                dtMain.Rows(rr).Item(1) = ""
                dtMain.Rows(rr).Item(2) = ""
                dtMain.Rows(rr).Item(3) = ""
                dtMain.Rows(rr).Item(4) = ""
                dtMain.Rows(rr).Item(5) = ""
                dtMain.Rows(rr).Item(6) = ""
                dtMain.Rows(rr).Item(7) = ""
                dtMain.Rows(rr).Item(8) = ""
                dtMain.Rows(rr).Item(9) = ""
                dtMain.Rows(rr).Item(10) = ""
                dtMain.Rows(rr).Item(11) = ""
                dtMain.Rows(rr).Item(12) = ""
                dtMain.Rows(rr).Item(13) = ""
                dtMain.Rows(rr).Item(14) = ""
                dtMain.Rows(rr).Item(15) = ""
                dtMain.Rows(rr).Item(16) = ""
                dtMain.Rows(rr).Item(17) = ""
                dtMain.Rows(rr).Item(18) = ""

            End If

        Next

        rowd1 = Nothing

    End Sub
    ''' <summary>
    ''' Builds and displays the report in dg. src = 0 passes True to the query routine and any other
    ''' value passes False. ssno1 to ssno3, dtmain2 and flag are passed through unchanged. When flag
    ''' is True, dtmain2 loses its rows and columns first. If dtmain2 is Nothing at that point, the
    ''' error is skipped.
    ''' </summary>
    Public Sub MR_PURGST4(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0, Optional ByVal ssno3 As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False)
        On Error Resume Next
        Dim mdtRec1 As New DataTable
        Dim mdtRec2 As New DataTable
        Dim mdtRec3 As New DataTable
        Dim dtcom As New DataTable
        Dim cnj As New OleDbConnection
        ' The connection opened here is used by the company lookup and by the query routine, and
        ' it is closed at the end.
        pmsOpenConnection(cnj)

        If flag = True Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If


        mdtRec1 = New DataTable
        mdtRec2 = New DataTable
        mdtRec3 = New DataTable
        dtcom = New DataTable
        dtcom.Rows.Clear()
        dtcom.Columns.Clear()
        ' Only the first company row is read. Its yearfrom and yearto values become the date range
        ' for the query. If the table has no rows, reading Rows(0) fails inside the argument list,
        ' so the whole query call is skipped and the grid shows only what the column routines
        ' produced.
        dtcom = pmsFillTable("Select * from company", cnj)


        Dim dtSale1 As DataTable = New DataTable



        dtSale1.Clear()
        dtSale1.Columns.Clear()
        dtSale1 = New DataTable
        dtSale1.TableName = "SaleTable"
        MR_CreateColumnForAdvanceDetailsPURGSTR44(dtSale1)
        MR_CreateColumnForAdvanceDetailsPURGSTR4(dtSale1)
        ' Both branches are identical except for the Boolean argument: src 0 gives True, and any
        ' nonzero src, such as 1 or -1, gives False.
        If src = 0 Then
            MR_PrepairDataTableWithqueryPURGSTR4(dtSale1, CDate(dtcom.Rows(0).Item("yearfrom")), CDate(dtcom.Rows(0).Item("yearto")), prjname, cnj, True, ssno1, ssno2, ssno3, dtmain2, flag)
        Else
            MR_PrepairDataTableWithqueryPURGSTR4(dtSale1, CDate(dtcom.Rows(0).Item("yearfrom")), CDate(dtcom.Rows(0).Item("yearto")), prjname, cnj, False, ssno1, ssno2, ssno3, dtmain2, flag)
        End If

        ' The grid is unbound before Rows.Clear, because clearing the rows of a data-bound
        ' DataGridView raises an error. Rebinding to dtSale1 lets the grid generate its columns
        ' from the table's columns.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtSale1
        ' Generated headers show the table's column names. Columns 1 to 17 are blanked, so in
        ' effect the caption rows inside the data act as headers. Column 0 keeps its generated
        ' header. An index beyond the grid's column count fails and is skipped.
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

        ' Widths are set for columns 0 to 16 only. Any later column keeps the grid's default
        ' width.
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

        ' These are column-wide defaults for every row: amount-style columns are right aligned and
        ' columns 5, 6 and 12 are centered. The per-cell styles set below take precedence for the
        ' three caption rows.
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

        ' Header text is centered for columns 0 to 5 and 8 to 16. Columns 6 and 7 keep the default
        ' header alignment.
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

        ' Centers cells 0 to 10 of grid row 0. A cell style overrides the column default, so, for
        ' example, column 3 is right aligned in data rows but centered here. Cells 11 and up keep
        ' their column alignment.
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

        ' Only the first two cells of row 1 are centered; the rest follow their column defaults.
        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Centers cells 0 to 10 of row 2, the same span as row 0.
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

        ' Because of On Error Resume Next, this line is reached even when an earlier step failed,
        ' so the connection opened at the top is always closed.
        cnj.Close()
    End Sub
End Module
