' Builds the B2B section of a GSTR1 return and shows it in a DataGridView. MR_B2BCOLUMN2 writes
' three heading rows into a 13-column table: summary labels, a blank row, then column captions.
' MR_B2BGST reads the company's year range and builds a "SaleTable" through the column-setup and
' query routines. It then binds that table to the grid and sets widths, alignment and a taller,
' wrapped third row, which match the layout MR_B2BCOLUMN2 produces. Both routines run under On
' Error Resume Next, so any failing statement is skipped and execution carries on.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Imports System.Data
Imports System.Data.OleDb
Imports CrystalDecisions.Windows.Forms
Imports pmsExcel = Microsoft.Office.Interop.Excel


Partial Module pmsMdlGSTReports
#Region "GSTR1-Nov2019Return"
    ''' <summary>
    ''' Expects dtMain to be empty and to have at least 13 columns. The rows added here then become
    ''' indices 0 to 2, which the second loop fills by position. If rows already exist, the second
    ''' loop overwrites the first three existing rows and the appended rows stay blank.
    ''' </summary>
    Private Sub MR_B2BCOLUMN2(ByVal dtMain As DataTable)


        ' A failing assignment, such as one to a column index the table lacks, is skipped and the
        ' loop continues, so a narrow table ends up partly filled with no error raised.
        On Error Resume Next
        Dim drMain As DataRow
        Dim i As Integer

        ' All three rows are appended before any cell is written, so Rows(0) to Rows(2) exist when
        ' the next loop indexes them.
        For i = 0 To 2
            drMain = dtMain.NewRow
            dtMain.Rows.Add(drMain)
        Next i
        For i = 0 To 2
            ' Row 2 holds the column captions, one per column 0 to 12.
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

        Next i
        drMain = Nothing
    End Sub
    ''' <summary>
    ''' When src is 0, the query routine gets True; any other value gives False. The eight
    ''' Ex/Nil/NonGst flags and NonOpt are passed through unchanged.
    ''' </summary>
    Sub MR_B2BGST(ByVal dg As System.Windows.Forms.DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0 _
                  , Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False _
                  , Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False _
                  , Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False)


        ' If the company table comes back empty, the Rows(0) reads fail and the fill call is
        ' skipped, leaving DtReport with columns but no rows. After that, each dg.Rows(n) line
        ' below is skipped as well.
        On Error Resume Next

        Dim cnGST As New OleDbConnection
        ' The connection opened here serves both pmsFillTable and the query routine, and it is
        ' closed near the end.
        pmsOpenConnection(cnGST)
        Dim dtMainCount As New DataTable
        Dim dtSummary As New DataTable
        Dim dtCreditNote As New DataTable
        Dim dtCompany As New DataTable

        dtMainCount = New DataTable
        dtSummary = New DataTable
        dtCreditNote = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' Only the first company row is read; its yearfrom and yearto values become the date range
        ' for the query.
        dtCompany = pmsFillTable("Select * from company", cnGST)
        Dim DtReport As New DataTable
        DtReport.Clear()
        DtReport.Columns.Clear()
        DtReport = New DataTable
        DtReport.TableName = "SaleTable"
        ' The two column routines run in this order before the table is filled. The grid code
        ' below indexes columns 0 to 12, so together they must create at least 13 columns.
        MR_CreateColumnForAdvanceDetailsGSTR11(DtReport)

        MR_CreateColumnForAdvanceDetailsGSTR1(DtReport)
        If src = 0 Then
            MR_PrepairDataTableWithqueryGSTR1(DtReport, CDate(dtCompany.Rows(0).Item("yearfrom")), CDate(dtCompany.Rows(0).Item("yearto")), prjname, cnGST, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        Else
            MR_PrepairDataTableWithqueryGSTR1(DtReport, CDate(dtCompany.Rows(0).Item("yearfrom")), CDate(dtCompany.Rows(0).Item("yearto")), prjname, cnGST, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        End If
        ' DataSource is set to Nothing before Rows.Clear, because clearing rows on a data-bound
        ' DataGridView throws. Rebinding to DtReport then auto-generates columns from its schema.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = DtReport

        ' Headers of columns 1 to 12 are blanked, while column 0 keeps its generated header.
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

        ' Widths are in pixels; the thirteen values add up to 1350.
        dg.Columns(0).Width = 120
        dg.Columns(1).Width = 170
        dg.Columns(2).Width = 105
        dg.Columns(3).Width = 75

        dg.Columns(4).Width = 130
        dg.Columns(5).Width = 120
        dg.Columns(6).Width = 100
        dg.Columns(7).Width = 70

        dg.Columns(8).Width = 70
        dg.Columns(9).Width = 130
        dg.Columns(10).Width = 50
        dg.Columns(11).Width = 125
        dg.Columns(12).Width = 85


        ' Columns 4, 10, 11 and 12 are right-aligned for figures, and columns 6 and 7 are centred.
        ' The other columns keep the default alignment.
        dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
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


        ' Every cell of row 0 is centred.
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

        ' In row 1, only cells 0 and 2 are centred.
        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Every cell of row 2 is centred.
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

        ' Wrapping cell 7 and raising row 2 to 30 pixels lets its text take more than one line
        ' within the 70-pixel column.
        dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Height = 30

        ' Closes the connection opened by pmsOpenConnection. prjname is ByVal, so setting it to
        ' Nothing affects only this local copy, not the caller's variable.
        cnGST.Close()
        prjname = Nothing


    End Sub

#End Region
End Module
