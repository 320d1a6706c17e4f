' Prepares in-memory tables for a supplier-invoice summary and shows one in a DataGridView. Two
' private helpers shape a table. One adds an 18-column schema of untyped columns. The other
' appends three label rows: totals captions, an empty spacer and per-invoice captions. It must run
' after the schema exists, since it writes cells 0 to 17. The public routine opens an OleDb
' connection and reads the year bounds from the first company row. It builds a table named
' SaleTable through two column builders, has MR_B2CSGST2 fill it for that range, binds it to the
' grid, then sets headers, widths and alignments before closing the connection. Every routine uses
' On Error Resume Next, so failures are skipped rather than raised.
Imports System.Data.OleDb
Imports CrystalDecisions
Imports CrystalDecisions.ReportSource

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module pmsMdlGSTReports


    ''' <summary>
    ''' Adds 18 Object-typed columns, so a cell can hold either a text caption or a number; the
    ''' count matches the indexes 0 to 17 written by the row filler below. Adding a name that
    ''' already exists raises DuplicateNameException, which Resume Next skips, so a second call
    ''' leaves the schema as it was.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsPGSTR22(ByVal dtAdv As DataTable)
        '########## D E T A I L S ########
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

    End Sub

    ''' <summary>
    ''' Appends three blank rows and writes captions into them by position. It expects at least 18
    ''' columns and an empty table, because rows are addressed as Rows(0) to Rows(2). With existing
    ''' rows, the captions land on the first three old rows and the new rows stay blank. With fewer
    ''' columns, each out-of-range write errors and is skipped.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsPGSTR2(ByVal dtMain As DataTable)

        On Error Resume Next
        Dim r As DataRow
        Dim c As Integer

        ' All three rows are added before any caption is written, so indexes 0 to 2 exist
        ' throughout the second loop.
        For c = 0 To 2
            r = dtMain.NewRow
            dtMain.Rows.Add(r)
        Next

        For c = 0 To 2
            ' Row 2 holds per-invoice captions and row 0 the matching totals, column for column;
            ' for example column 3 pairs Total Invoice Value in row 0 with Invoice Value in row 2.
            If c = 2 Then
                dtMain.Rows(c)(0) = "GSTIN of Supplier"
                dtMain.Rows(c)(1) = "Invoice Number"
                dtMain.Rows(c)(2) = "Invoice date"
                dtMain.Rows(c)(3) = "Invoice Value"


                dtMain.Rows(c)(4) = "Place Of Supply"
                dtMain.Rows(c)(5) = "Reverse Charge"
                dtMain.Rows(c)(6) = "Invoice Type"
                dtMain.Rows(c)(7) = "Rate"

                dtMain.Rows(c)(8) = "Taxable Value"
                dtMain.Rows(c)(9) = "Integrated Tax Paid"
                dtMain.Rows(c)(10) = "Central Tax Paid"
                dtMain.Rows(c)(11) = "State/UT Tax Paid"
                dtMain.Rows(c)(12) = "Cess Paid"

                dtMain.Rows(c)(13) = "Eligibility For ITC"
                dtMain.Rows(c)(14) = "Availed ITC Integrated Tax"
                dtMain.Rows(c)(15) = "Availed ITC Central Tax"
                dtMain.Rows(c)(16) = "Availed ITC State/UT Tax"
                dtMain.Rows(c)(17) = "Availed ITC Cess"

            ElseIf c = 0 Then
                dtMain.Rows(c)(0) = "No. of Suppliers"
                dtMain.Rows(c)(1) = "No. of Invoices"
                dtMain.Rows(c)(2) = ""
                dtMain.Rows(c)(3) = "Total Invoice Value"

                dtMain.Rows(c)(4) = ""
                dtMain.Rows(c)(5) = ""
                dtMain.Rows(c)(6) = ""
                dtMain.Rows(c)(7) = ""

                dtMain.Rows(c)(8) = "Total Taxable Value"
                dtMain.Rows(c)(9) = "Total Integrated Tax Paid"
                dtMain.Rows(c)(10) = "Total Central Tax Paid"
                dtMain.Rows(c)(11) = "Total TState/UT Tax Paid"
                dtMain.Rows(c)(12) = "Total Cess"

                dtMain.Rows(c)(13) = ""
                dtMain.Rows(c)(14) = "Total Availed ITC Integrated Tax"
                dtMain.Rows(c)(15) = "Total Availed ITC Central Tax"
                dtMain.Rows(c)(16) = "Total Availed ITC State/UT Tax"
                dtMain.Rows(c)(17) = "Total Availed ITC Cess"

            Else
                dtMain.Rows(c)(0) = ""
                dtMain.Rows(c)(1) = ""
                dtMain.Rows(c)(2) = ""
                dtMain.Rows(c)(3) = ""


                dtMain.Rows(c)(4) = ""
                dtMain.Rows(c)(5) = ""
                dtMain.Rows(c)(6) = ""
                dtMain.Rows(c)(7) = ""

                dtMain.Rows(c)(8) = ""
                dtMain.Rows(c)(9) = ""
                dtMain.Rows(c)(10) = ""
                dtMain.Rows(c)(11) = ""
                dtMain.Rows(c)(12) = ""

                dtMain.Rows(c)(13) = ""
                dtMain.Rows(c)(14) = ""
                dtMain.Rows(c)(15) = ""
                dtMain.Rows(c)(16) = ""
                dtMain.Rows(c)(17) = ""

            End If
        Next
        r = Nothing
    End Sub


    ''' <summary>
    ''' Every optional flag and both numbers are passed through unchanged to MR_B2CSGST2; only src
    ''' is turned into a boolean. The grid is rebuilt from scratch on each call, so earlier columns
    ''' and styles do not carry over.
    ''' </summary>
    Public Sub MR_B2CSGST2_Main(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal b2cscdnr As Boolean = False, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False,
                            Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional prjnm As String = "PMS")
        On Error Resume Next
        Dim dtSaleA As New DataTable, dtSaleB As New DataTable
        Dim dtSaleA1 As New DataTable, dtSaleB1 As New DataTable
        Dim dtClient As New DataTable
        Dim cn1 As New OleDb.OleDbConnection
        ' This one connection is shared by pmsFillTable and MR_B2CSGST2 and is closed at the end
        ' of this routine.
        pmsOpenConnection(cn1)

        dtSaleA = New DataTable
        dtSaleB = New DataTable
        dtSaleA1 = New DataTable
        dtSaleB1 = New DataTable
        dtClient.Rows.Clear()
        dtClient.Columns.Clear()
        ' The first company row supplies yearfrom and yearto. If the table is empty, Rows(0)
        ' errors and Resume Next skips the whole MR_B2CSGST2 statement, leaving dtadv with columns
        ' but no filled data.
        dtClient = pmsFillTable("Select * from company", cn1)

        Dim dtadv As New DataTable

        dtadv.Clear()
        dtadv.Columns.Clear()


        dtadv = New DataTable

        dtadv.TableName = "SaleTable"

        ' The columns are built before the fill call, so MR_B2CSGST2 receives a table whose schema
        ' is already in place.
        MR_CreateColumnForB2CSGSTR2(dtadv)
        MR_CreateColumnForB2CSGSTR22(dtadv)

        ' src = 0 passes True; any other value, for example 1 or -1, passes False. The two calls
        ' are otherwise identical.
        If src = 0 Then
            MR_B2CSGST2(dtadv, CDate(dtClient.Rows(0)("yearfrom")), CDate(dtClient.Rows(0)("yearto")), prjname, cn1, True, ssno1, ssno2, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            MR_B2CSGST2(dtadv, CDate(dtClient.Rows(0)("yearfrom")), CDate(dtClient.Rows(0)("yearto")), prjname, cn1, False, ssno1, ssno2, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If

        ' The binding is dropped first because Rows.Clear throws on a data-bound grid. Clearing
        ' the columns then removes those generated by the previous binding.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' With automatic column generation, grid columns follow dtadv's column order, so the
        ' indexes used below refer to that order.
        dg.DataSource = dtadv

        ' Headers 1 to 17 are blanked while column 0 keeps its data-column name. If the table has
        ' fewer than 18 columns, the failing lines are skipped.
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

        ' Only columns 0 to 16 get fixed widths; column 17 keeps the grid's default width.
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

        ' Value columns are right-aligned and columns 5, 6 and 12 centered; columns 0, 1, 2, 4 and
        ' 17 keep the default alignment.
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


        ' Header captions are centered for every column except 6, 7 and 17.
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


        ' Cell-level style overrides the column default. Column 3, for example, is right-aligned
        ' below but centered in rows 0 and 2. Rows 0 and 2 are centered across cells 0 to 10, and
        ' row 1 only in cells 0 and 1. If the table has fewer than three rows, these lines error
        ' and are skipped.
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


        ' Because every error resumes at the next statement, execution still reaches this Close
        ' after any earlier failure.
        cn1.Close()

    End Sub

End Module
