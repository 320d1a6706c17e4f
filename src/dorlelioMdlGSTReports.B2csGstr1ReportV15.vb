' Builds the B2CS section of a GSTR-1 report into a DataTable and shows it in a grid, with helpers
' that shape a ten-column table of summary and heading rows for B2CL invoice details. The main
' routine opens one OleDb connection and reads the company row to get the financial year bounds.
' It then prepares the sale table's columns, fills it for that range and binds it to the grid. The
' same open connection is passed to each loading step, so it is closed only after the grid is
' bound or on the early exit. Every routine runs under On Error Resume Next, so a failing
' statement is skipped rather than stopping the build.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Math
Imports brimeRa.modEncy4
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Partial Module dorlelioMdlGSTReports
    ''' <summary>
    ''' Adds one title column and nine placeholder columns, A1 to A9, all typed Object, giving the
    ''' ten-column layout that the row routine below writes by index 0 to 9. A name that already
    ''' exists on the table raises a duplicate-name error, which On Error Resume Next skips
    ''' silently.
    ''' </summary>
    Friend Sub MR_CreateColumnForAdvanceDetailsGSTR22_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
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
    ''' Appends three blank rows and fills them by position: row 0 holds summary labels, row 1 is
    ''' all empty strings and row 2 holds the per-invoice headings. It expects at least ten columns,
    ''' as the routine above creates; with fewer, each out-of-range Item assignment is skipped. The
    ''' loop below writes rows 0 to 2 directly, so the new rows are the ones written only when the
    ''' table was empty on entry.
    ''' </summary>
    Friend Sub MR_CreateColumnForAdvanceDetailsGSTR2_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        For i = 0 To 2
            dr = dtAdv.NewRow
            dtAdv.Rows.Add(dr)
        Next

        For i = 0 To 2
            If i = 2 Then
                dtAdv.Rows(i).Item(0) = "Invoice Number"
                dtAdv.Rows(i).Item(1) = "Invoice date"
                dtAdv.Rows(i).Item(2) = "Invoice Value"
                dtAdv.Rows(i).Item(3) = "Place Of Supply"
                dtAdv.Rows(i).Item(4) = "Applicable % of Tax Rate"
                dtAdv.Rows(i).Item(5) = "Rate"
                dtAdv.Rows(i).Item(6) = "Taxable Value"
                dtAdv.Rows(i).Item(7) = "Cess Amount"
                dtAdv.Rows(i).Item(8) = "E-Commerce GSTIN"
                dtAdv.Rows(i).Item(9) = "Sale from Bonded WH"

            ElseIf i = 0 Then
                dtAdv.Rows(i).Item(0) = "No. of Invoices"
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = "Total Inv Value"
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = ""
                dtAdv.Rows(i).Item(5) = ""
                dtAdv.Rows(i).Item(6) = "Total Taxable Value"
                dtAdv.Rows(i).Item(7) = "Total Cess"
                dtAdv.Rows(i).Item(8) = ""
                dtAdv.Rows(i).Item(9) = ""

            Else
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = ""
                dtAdv.Rows(i).Item(5) = ""
                dtAdv.Rows(i).Item(6) = ""
                dtAdv.Rows(i).Item(7) = ""
                dtAdv.Rows(i).Item(8) = ""
                dtAdv.Rows(i).Item(9) = ""

            End If
        Next
        dr = Nothing
    End Sub

    Public Sub MR_B2CSGST_MAIN_Vr1_5(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal b2cscdnr As Boolean = False, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False)
        ' On Error Resume Next skips any failing statement and carries on. If the company table
        ' has no rows, a message is shown and the sub returns before the grid is bound.
        On Error Resume Next
        Dim cnCompany As New OleDb.OleDbConnection
        mdlCommon.dorlelioOpenConnection(cnCompany)

        Dim dtCompany As New DataTable
        Dim dtHsn As New DataTable
        Dim dtTrn2 As New DataTable
        Dim dtCmpDetl As New DataTable

        dtCompany = New DataTable
        dtHsn = New DataTable
        dtTrn2 = New DataTable
        dtCmpDetl = New DataTable

        dtCmpDetl.Rows.Clear()
        dtCmpDetl.Columns.Clear()
        ' Only row 0 is read later, for yearfrom and yearto, so if more company rows exist the
        ' first one decides the report period.
        dtCmpDetl = mdlCommon.dorlelioFillTable("Select * from company", cnCompany)
        If dtCmpDetl Is Nothing OrElse dtCmpDetl.Rows.Count = 0 Then
            MsgBox("Company details could not be loaded, so the report cannot be built.", MsgBoxStyle.Exclamation)
            cnCompany.Close()
            Exit Sub
        End If

        Dim dtget As New DataTable
        dtget.Clear()
        dtget.Columns.Clear()

        dtget = New DataTable
        dtget.TableName = "SaleTable"

        ' Called before the column setup and the report fill, on the shared open connection, so
        ' whatever it loads is in place before MR_B2CSGSTREPORT_Vr1_5 runs.
        pmsLoadGrossGSTR1(cnCompany)

        MR_B2CSCOLUMN1_Vr1_5(dtget)
        MR_B2CSCOLUMN2_Vr1_5(dtget)
        ' src only chooses the sixth argument: 0 passes True and any other value passes False,
        ' while every other argument is the same. If CDate fails on a null or non-date yearfrom or
        ' yearto, the whole call is skipped and dtget stays as the column routines left it.
        If src = 0 Then
            MR_B2CSGSTREPORT_Vr1_5(dtget, CDate(dtCmpDetl.Rows(0).Item("yearfrom")), CDate(dtCmpDetl.Rows(0).Item("yearto")), prjname, cnCompany, True, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag)
        Else
            MR_B2CSGSTREPORT_Vr1_5(dtget, CDate(dtCmpDetl.Rows(0).Item("yearfrom")), CDate(dtCmpDetl.Rows(0).Item("yearto")), prjname, cnCompany, False, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag)
        End If

        ' DataSource is cleared first because a bound grid does not allow Rows.Clear. After
        ' unbinding, the columns are removed so that binding dtget regenerates them from its own
        ' columns.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtget
        ' Formatting addresses columns 0 to 6 and rows 0 and 2 by index, so it assumes dtget has
        ' at least seven columns and three rows. Any missing one turns that statement into a
        ' skipped error. Column 0 keeps its header text while columns 1 to 6 are blanked.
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

            ' Rows 0 and 2 are centred across all seven columns; row 1 keeps the column defaults
            ' set above.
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

            ' Only the third cell of row 2 wraps, and the row is raised to 30 pixels so the
            ' wrapped text has room for a second line.
            dg.Rows(2).Cells(2).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If

        ' On the normal path the connection is closed only here, after every call that received
        ' cnCompany has returned.
        cnCompany.Close()
    End Sub

End Module
