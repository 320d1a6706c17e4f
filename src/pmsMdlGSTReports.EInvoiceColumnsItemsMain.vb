' Defines the columns of an e-invoice header table and shows the item-level e-invoice report for
' one bill in a grid. MRV_EINVOICINGITEMS_MAIN opens one database connection and reads the company
' table for the financial-year bounds. It shapes an empty SaleTable with
' MRV_EINVOICINGITEMSCOLUMN1, then passes that table, the connection and all filter flags to
' MRV_EINVOICINGITEMSREPORT before binding it to the caller's grid. When mrflag is set, the grid
' is also laid out as a fixed form with blank headers and styled first three rows. The connection
' is closed before the method returns, whether the report succeeds or fails.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO.Compression


Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds 57 columns in a fixed order, so their positions run from 0 to 56. Each column is typed
    ''' Object, so any value or DBNull can be stored without conversion.
    ''' </summary>
    Private Sub MRV_EINVOICINGCOLUMN1(ByVal dtAdv As DataTable)
        ' If a column name already exists, Add throws and that one statement is skipped. Calling
        ' this twice on the same table therefore adds no duplicates and leaves the first set of
        ' columns unchanged.
        On Error Resume Next

        With dtAdv
            .Columns.Add(New DataColumn("Supply Type code *", GetType(Object)))
            .Columns.Add(New DataColumn("Reverse Charge", GetType(Object)))
            .Columns.Add(New DataColumn("e-Comm GSTIN", GetType(Object)))
            .Columns.Add(New DataColumn("Igst On Intra", GetType(Object)))
            .Columns.Add(New DataColumn("Document Type *", GetType(Object)))
            .Columns.Add(New DataColumn("Document Number *", GetType(Object)))
            .Columns.Add(New DataColumn("Document Date (DD/MM/YYYY) *", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer GSTIN *", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer Legal Name *", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer Trade Name", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer POS *", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer Addr1 *", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer Addr2", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer Location *", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer Pin Code", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer State *", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer Phone Number", GetType(Object)))
            .Columns.Add(New DataColumn("Buyer Email Id", GetType(Object)))
            .Columns.Add(New DataColumn("Dispatch Name", GetType(Object)))
            .Columns.Add(New DataColumn("Dispatch Addr1", GetType(Object)))
            .Columns.Add(New DataColumn("Dispatch Addr2", GetType(Object)))
            .Columns.Add(New DataColumn("Dispatch Location", GetType(Object)))
            .Columns.Add(New DataColumn("Dispatch Pin Code", GetType(Object)))
            .Columns.Add(New DataColumn("Dispatch State", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping GSTIN", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping Legal Name", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping Trade Name", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping Addr1", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping Addr2", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping Location", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping Pin Code", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping State", GetType(Object)))
            .Columns.Add(New DataColumn("Total Taxable value *", GetType(Object)))
            .Columns.Add(New DataColumn("Sgst Amt", GetType(Object)))
            .Columns.Add(New DataColumn("Cgst Amt", GetType(Object)))
            .Columns.Add(New DataColumn("Igst Amt", GetType(Object)))
            .Columns.Add(New DataColumn("Cess Amt", GetType(Object)))
            .Columns.Add(New DataColumn("State Cess Amt", GetType(Object)))
            .Columns.Add(New DataColumn("Discount", GetType(Object)))
            .Columns.Add(New DataColumn("Other charges", GetType(Object)))
            .Columns.Add(New DataColumn("Round off", GetType(Object)))
            .Columns.Add(New DataColumn("Total Invoice value *", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping Bill No", GetType(Object)))
            .Columns.Add(New DataColumn("Shipping Bill Dt", GetType(Object)))
            .Columns.Add(New DataColumn("Port", GetType(Object)))
            .Columns.Add(New DataColumn("Supplier Refund", GetType(Object)))
            .Columns.Add(New DataColumn("Foreign Currency", GetType(Object)))
            .Columns.Add(New DataColumn("Country Code", GetType(Object)))
            .Columns.Add(New DataColumn("Export Duty Amount", GetType(Object)))
            .Columns.Add(New DataColumn("Trans ID", GetType(Object)))
            .Columns.Add(New DataColumn("Trans Name", GetType(Object)))
            .Columns.Add(New DataColumn("Trans Mode", GetType(Object)))
            ' The trailing space is part of the column name. Any lookup by name must include it.
            .Columns.Add(New DataColumn("Distance ", GetType(Object)))
            .Columns.Add(New DataColumn("Trans Doc No.", GetType(Object)))
            .Columns.Add(New DataColumn("Trans Doc Date", GetType(Object)))
            .Columns.Add(New DataColumn("Vehicle No.", GetType(Object)))
            .Columns.Add(New DataColumn("Vehicle Type", GetType(Object)))
        End With
    End Sub

#Region "E-INVOICING"
    ''' <summary>
    ''' Only src being zero or non-zero matters. The Boolean filters, dtMn, bill_no and prjnm are
    ''' passed unchanged to the report call. prjname is never read. dg receives the finished table.
    ''' </summary>
    Public Sub MRV_EINVOICINGITEMS_MAIN(ByVal dg As DataGridView, ByVal prjname As String, ByVal bill_no As String, ByVal dtMn As DataTable, Optional ByVal src As Integer = 0, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False,
                              Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional ByVal NonOpt As Boolean = False, Optional ByVal mrflag As Boolean = False, Optional ByVal prjnm As String = "PMS")
        ' A failure while building the report closes the connection and is passed on to the
        ' caller; the grid layout below skips failing statements instead.
        On Error GoTo ReportFailed
        ' This one connection is shared by pmsFillTable and MRV_EINVOICINGITEMSREPORT. It must
        ' stay open until both have run.
        Dim dbcon As New OleDbConnection
        Call pmsOpenConnection(dbcon)
        Dim dtItems As New DataTable
        Dim dtSUP As New DataTable
        Dim dtHSN As New DataTable
        Dim dtCmp As New DataTable

        dtItems = New DataTable
        dtSUP = New DataTable
        dtHSN = New DataTable

        dtCmp = New DataTable
        With dtCmp
            .Rows.Clear()
            .Columns.Clear()
        End With
        ' The cleared instance is discarded, because the reference is replaced by the table
        ' pmsFillTable returns. Only the first row's yearfrom and yearto are used afterwards.
        dtCmp = pmsFillTable("Select * from company", dbcon)

        Dim dtSaleTable As New DataTable
        With dtSaleTable
            .Clear()
            .Columns.Clear()
        End With

        ' A fresh table named SaleTable gets its columns from MRV_EINVOICINGITEMSCOLUMN1 before
        ' the report call. The report therefore receives an already shaped table.
        dtSaleTable = New DataTable
        dtSaleTable.TableName = "SaleTable"
        Call MRV_EINVOICINGITEMSCOLUMN1(dtSaleTable)

        ' Both calls are identical except for the seventh argument, True when src is 0 and False
        ' otherwise. If the company table has no rows, the argument lookup fails and the error
        ' is passed on to the caller.
        If src = 0 Then
            ' For example, src = 0 passes True, while src = 3 or src = -1 passes False.
            Call MRV_EINVOICINGITEMSREPORT(dtSaleTable, dtCmp.Rows(0)("yearfrom"), dtCmp.Rows(0)("yearto"), dbcon, bill_no, dtMn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            Call MRV_EINVOICINGITEMSREPORT(dtSaleTable, dtCmp.Rows(0)("yearfrom"), dtCmp.Rows(0)("yearto"), dbcon, bill_no, dtMn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If

        ' From here on, errors no longer reach ReportFailed. A grid statement that fails, for
        ' example because the table has fewer than 13 columns or 3 rows, is skipped and execution
        ' carries on to closing the connection.
        On Error Resume Next
        ' Unbinding comes first because Rows.Clear throws on a grid that still has a DataSource.
        ' Clearing the columns also drops any layout left by an earlier call before the new table
        ' is bound.
        dg.DataSource = Nothing
        With dg
            .Rows.Clear()
            .Columns.Clear()
            .DataSource = dtSaleTable
        End With
        ' This layout indexes columns 0 to 12 and rows 0 to 2 directly. Each statement that points
        ' past the actual grid is silently skipped.
        If mrflag = True Then
            With dg
                ' Headers 1 to 12 are blanked, so column 0 keeps the only visible header.
                .Columns(1).HeaderText = ""
                .Columns(2).HeaderText = ""
                .Columns(3).HeaderText = ""
                .Columns(4).HeaderText = ""
                .Columns(5).HeaderText = ""
                .Columns(6).HeaderText = ""
                .Columns(7).HeaderText = ""
                .Columns(8).HeaderText = ""
                .Columns(9).HeaderText = ""
                .Columns(10).HeaderText = ""
                .Columns(11).HeaderText = ""
                .Columns(12).HeaderText = ""
                ' The widths add up to 1350 pixels across the 13 columns:
                ' 120+170+105+75+130+120+100+70+70+130+50+125+85.
                .Columns(0).Width = 120
                .Columns(1).Width = 170
                .Columns(2).Width = 105
                .Columns(3).Width = 75
                .Columns(4).Width = 130
                .Columns(5).Width = 120
                .Columns(6).Width = 100
                .Columns(7).Width = 70
                .Columns(8).Width = 70
                .Columns(9).Width = 130
                .Columns(10).Width = 50
                .Columns(11).Width = 125
                .Columns(12).Width = 85
                ' These are column defaults: 4, 10, 11 and 12 align right, 6 and 7 center, and the
                ' rest keep the grid default. The row-level cell styles below override them for
                ' the cells they touch.
                .Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                .Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                .Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                .Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                ' Header alignment is set for all 13 columns, even though only column 0 still
                ' shows text.
                .Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

                ' Every cell of row 0 is centered. A cell's own style wins over the column
                ' default, so the right-aligned columns are also centered in this row.
                .Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(0).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

                ' Only cells 0 and 2 of row 1 are centered. The other cells keep their column
                ' defaults, so cell 4 of row 1 stays right-aligned.
                .Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

                ' Row 2 is centered across all 13 cells, just like row 0.
                .Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(10).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(11).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .Rows(2).Cells(12).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

                ' Wrapping is turned on only for cell 7 of row 2. The fixed height of 30 makes
                ' room for the wrapped text.
                .Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
                .Rows(2).Height = 30
            End With
        End If
        ' The connection opened at the start is closed here, or in the handler below when
        ' building the report fails.
        dbcon.Close()
        ' prjname is passed ByVal, so clearing it changes only this method's copy and nothing the
        ' caller holds.
        prjname = Nothing
        ' Leaving here keeps the success path from falling into the handler, which would close the
        ' connection again and rethrow.
        Exit Sub
' Reached only from errors raised before the switch to Resume Next. This includes a failure in
' pmsOpenConnection, pmsFillTable, a missing company row or the report call itself.
ReportFailed:
        dbcon.Close()
        ' Err.GetException returns the exception that triggered the jump, so the caller sees its
        ' original type and message.
        Throw Err.GetException()
    End Sub
#End Region


End Module
