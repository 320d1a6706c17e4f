' Builds GST report tables for two sections: a summary of nil rated, exempted and non-GST outward
' supplies, and a documents grid. The summary's column routine and row routine must run in that
' order on the same empty DataTable. MR_DOCS reads the financial-year bounds from the first
' company row, fills a table named "DOCS DETAILS" through three helpers in a fixed order, and
' binds it to a DataGridView. Every routine runs under On Error Resume Next, so a failing
' statement is skipped silently and later statements still run.
Option Compare Binary

Imports System.data
Imports System.data.odbc
Imports System.data.oledb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.Reflection
Imports System.Data.DataSetExtensions

Imports Newtonsoft.Json


Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds four object-typed columns; the three blank-named ones receive default names from the
    ''' DataTable, so their empty names do not clash with each other.
    ''' </summary>
    Friend Sub MR_NILRATED_EXEMPTED_NONGSTCOL1(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For Nil rated, exempted and non GST outward supplies (8)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))

    End Sub

    Friend Sub MR_NILRATED_EXEMPTED_NONGSTCOL2(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim drCurr As DataRow
        ' Appends three blank rows; the loop below writes by absolute index 0 to 2, so the table
        ' must start empty or the captions land on rows that already exist.
        For j = 0 To 2
            drCurr = dtMain.NewRow()
            dtMain.Rows.Add(drCurr)
        Next
        ' Row 0 gets the total captions, row 1 stays blank and row 2 gets the description
        ' captions; each row writes columns 0 to 3, which need the four columns added by
        ' MR_NILRATED_EXEMPTED_NONGSTCOL1.
        For index = 0 To 2

            If index = 2 Then
                dtMain.Rows(index)(0) = "Description"
                dtMain.Rows(index)(1) = "Nil Rated Supplies"
                dtMain.Rows(index)(2) = "Exempted (other than nil rated/non GST supply )"
                dtMain.Rows(index)(3) = "Non-GST supplies"

            ElseIf index = 0 Then
                dtMain.Rows(index)(0) = ""
                dtMain.Rows(index)(1) = "Total Nil Rated Supplies"
                dtMain.Rows(index)(2) = "Total Exempted Supplies"
                dtMain.Rows(index)(3) = "Total Non-GST Supplies"
            Else
                dtMain.Rows(index)(0) = ""
                dtMain.Rows(index)(1) = ""
                dtMain.Rows(index)(2) = ""
                dtMain.Rows(index)(3) = ""
            End If


        Next


        drCurr = Nothing
    End Sub
    Public Sub MR_DOCS(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
        On Error Resume Next

        Dim pblLoadQut As New DataTable
        Dim pblEstmaster As New DataTable
        Dim poInputItemGrid As New DataTable
        Dim pblCompany As New DataTable
        Dim dc As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        mdlCommon.pmsOpenConnection(dc)
        pblLoadQut = New DataTable
        pblEstmaster = New DataTable
        poInputItemGrid = New DataTable
        pblCompany = New DataTable

        pblCompany.Rows.Clear()
        pblCompany.Columns.Clear()
        ' Only row 0 of company is used; if it is missing, the CDate calls below fail, the fill
        ' statement is skipped and the grid shows an unfilled table.
        pblCompany = mdlCommon.pmsFillTable("Select * from company", dc)
        Dim Ist_Reversal_DocIssued As New DataTable
        Ist_Reversal_DocIssued.Clear()
        Ist_Reversal_DocIssued.Columns.Clear()
        Ist_Reversal_DocIssued = New DataTable


        Ist_Reversal_DocIssued.TableName = "DOCS DETAILS"
        ' Both column helpers run before the fill helper, which receives the same table and the
        ' open connection dc.
        MR_CreateColumnForAdvanceDetailsGSTR122(Ist_Reversal_DocIssued)
        MR_CreateColumnForAdvanceDetailsGSTR12(Ist_Reversal_DocIssued)

        MR_PrepairDataTableWithqueryGSTR12(Ist_Reversal_DocIssued, CDate(pblCompany.Rows(0)("yearfrom")), CDate(pblCompany.Rows(0)("yearto")), dc)

        ' Unbinding and then clearing rows and columns drops columns generated from the previous
        ' table, so the new binding regenerates them.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        dg.DataSource = Ist_Reversal_DocIssued
        ' This layout expects at least five columns and three rows: headers 1 to 4 are blanked,
        ' columns 1 and 2 are left-aligned and 3 and 4 right-aligned, and cells in rows 0 and 2
        ' are centred; any missing index is skipped while the remaining settings still apply.
        If mrflag = True Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(4).HeaderText = ""

            dg.Columns(0).Width = 255
            dg.Columns(1).Width = 80
            dg.Columns(2).Width = 80
            dg.Columns(3).Width = 85
            dg.Columns(4).Width = 95

            dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter


            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        End If
        ' Because errors are resumed, this close is still reached after earlier failures,
        ' releasing the connection opened by pmsOpenConnection.
        dc.Close()
    End Sub
End Module
