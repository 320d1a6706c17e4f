' Builds e-invoice and e-way bill tables for display. One routine defines a fixed list of 31 item
' columns, all typed Object, on a caller's table. The main routine opens an OleDb connection and
' reads the company table. It passes the first company row's year bounds, with the caller's flags,
' to MRV_EWBPREPARATIONTOOLCOLUMN1 and MRV_EWBPREPARATIONTOOL, which build and fill a new table.
' It then rebinds the grid to that table. When mrflag is set, it also lays out the grid's first 13
' columns and first 3 rows, and it closes the shared connection at the end.
Imports Microsoft.VisualBasic.Compatibility
Imports CrystalDecisions
Imports CrystalDecisions.Windows.Forms
Imports CrystalDecisions.Reporting
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports System
Imports System.Data
Imports System.Math
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports Newtonsoft.Json.Linq

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds the 31 item columns in a fixed order, so a column's index is its position in this list:
    ''' "Document Type *" is 0 and "Warranty Dt" is 30. Adding a name the table already has raises
    ''' DuplicateNameException, which is skipped here. A second call on the same table therefore
    ''' leaves each column once, and a null table makes every Add fail silently.
    ''' </summary>
    Private Sub MRV_EINVOICINGITEMSCOLUMN1(ByVal dtAdv As DataTable)
        On Error Resume Next
        ' Object columns accept any value as given, such as text, numbers or DBNull, with no
        ' conversion or type check on later rows.
        dtAdv.Columns.Add(New DataColumn("Document Type *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Document Number *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Document Date (DD/MM/YYYY) *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Sl.No. *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Product Description", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Is_Service *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("HSN code *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Bar code", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Quantity *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Free Quantity", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Unit *", GetType(Object)))

        dtAdv.Columns.Add(New DataColumn("Unit Price *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Gross Amount *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Discount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Pre Tax Value", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Taxable value *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("GST Rate (%) *", GetType(Object)))

        dtAdv.Columns.Add(New DataColumn("Sgst Amt(Rs)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Cgst Amt (Rs)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Igst Amt (Rs)", GetType(Object)))

        dtAdv.Columns.Add(New DataColumn("Cess Rate (%)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Cess Amt Adval (Rs)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Cess Non Adval Amt (Rs)", GetType(Object)))

        dtAdv.Columns.Add(New DataColumn("State Cess Rate (%)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("State Cess Adval Amt (Rs)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("State Cess Non-Adval Amt (Rs)", GetType(Object)))

        dtAdv.Columns.Add(New DataColumn("Other Charges", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Item Total *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Batch Name", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Batch Expiry Dt", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Warranty Dt", GetType(Object)))
    End Sub
    ''' <summary>
    ''' src only chooses the seventh argument of MRV_EWBPREPARATIONTOOL: 0 gives True, and any other
    ''' value (for example 1 or -1) gives False. All other flags, prjnm and RegisterType pass
    ''' through unchanged. dtMn is handed on as given.
    ''' </summary>
    Public Sub MRV_EWBPREPARATIONTOOL_MAIN(ByVal dg As DataGridView, ByVal prjname As String, ByVal bill_no As String, ByVal dtMn As DataTable, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS", Optional ByVal RegisterType As String = "Register Wise")
        ' Errors are skipped statement by statement. If the company table has no rows, reading
        ' Rows(0) fails, the whole MRV_EWBPREPARATIONTOOL call is skipped, a message is shown, and
        ' the grid shows only the empty columns. Any index past the grid's columns or rows in the
        ' formatting below is skipped the same way.
        On Error Resume Next
        ' One connection serves both the company query and MRV_EWBPREPARATIONTOOL, so it must stay
        ' open until that call returns. It is closed only at the end of this routine.
        Dim cn As New OleDb.OleDbConnection
        mdlCommon.pmsOpenConnection(cn)
        Dim dt As New DataTable
        Dim dtInvStk As New DataTable
        Dim dtCn As New DataTable
        Dim dtCompany As New DataTable
        dt = New DataTable
        dtInvStk = New DataTable
        dtCn = New DataTable
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' The result of pmsFillTable replaces the DataTable object built above. Only its first row
        ' is read, for yearfrom and yearto.
        dtCompany = pmsFillTable("Select * from company", cn)
        Dim dtAdvancedata As New DataTable
        dtAdvancedata.Clear()
        dtAdvancedata.Columns.Clear()
        dtAdvancedata = New DataTable
        dtAdvancedata.TableName = "SaleTable"
        ' Columns are added to the fresh table before it is filled. When the grid generates its
        ' columns from this table, their order sets the indexes 0 to 12 used in the mrflag layout
        ' below.
        MRV_EWBPREPARATIONTOOLCOLUMN1(dtAdvancedata)
        If src = 0 Then
            ' yearfrom and yearto are passed as the raw field values of the first company row,
            ' with no conversion.
            MRV_EWBPREPARATIONTOOL(dtAdvancedata, dtCompany.Rows(0)("yearfrom"), dtCompany.Rows(0)("yearto"), cn, bill_no, dtMn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm, RegisterType)
        Else
            MRV_EWBPREPARATIONTOOL(dtAdvancedata, dtCompany.Rows(0)("yearfrom"), dtCompany.Rows(0)("yearto"), cn, bill_no, dtMn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm, RegisterType)
        End If
        ' Err keeps the last error raised by any statement since the routine began, including
        ' opening the connection or querying the company table. It is shown once here and cleared.
        ' Errors raised later, in the grid formatting, are never shown.
        If Err.Number <> 0 Then
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
            Err.Clear()
        End If
        ' The grid is unbound first because DataGridView refuses Rows.Clear while bound to a data
        ' source. Clearing rows and columns before rebinding leaves no old columns or rows mixed
        ' in with the new table's.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtAdvancedata
        ' The layout assumes at least 13 columns and 3 rows. With fewer, each out-of-range
        ' statement is skipped and the rest still apply. Header text is blanked for columns 1 to
        ' 12, while column 0 keeps its generated header.
        If mrflag Then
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
            ' The 13 fixed widths add up to 1350 pixels:
            ' 120+170+105+75+130+120+100+70+70+130+50+125+85.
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
            ' Columns 4, 10, 11 and 12 default to right alignment, and columns 6 and 7 to centre.
            ' A cell's own Style overrides its column's DefaultCellStyle, so the row settings
            ' below apply in those rows.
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
            ' Every cell of rows 0 and 2 across columns 0 to 12 is centred. This overrides the
            ' right alignment of columns 4, 10, 11 and 12 in those two rows only. Row 1 gets
            ' centring only in cells 0 and 2.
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
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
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
            ' Wrapping is set on one cell only. Row height is fixed at 30 because turning on wrap
            ' does not resize a row while row auto-sizing is off, which is the grid's default.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If
        ' Because errors are skipped, this line runs even when earlier steps failed. The
        ' connection is therefore closed on every path that reaches the end of the routine.
        cn.Close()
        prjname = Nothing
    End Sub
End Module
