' Builds a GST supply and transport table and shows it in a DataGridView. One routine defines 45
' columns in a fixed order. The main routine opens a database connection and reads the period
' bounds from the first company row. It then creates a table named SaleTable and has other module
' routines add its columns and fill its rows. Finally it binds that table to the grid and, when
' mrflag is set, gives the first 13 columns and first three rows a fixed layout. Both routines use
' On Error Resume Next, so a failing statement is skipped and execution continues.
Imports System.Data.OleDb
Imports System.Drawing.Printing

Imports CrystalDecisions.CrystalReports.Engine
Imports System.Windows.Forms

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds 45 columns in a fixed order, which fixes each column's index once the table is bound to
    ''' a grid. Every column is typed Object, so any value, including DBNull, can be stored without
    ''' conversion. Under On Error Resume Next, a name the table already has makes only that Add
    ''' fail, and the remaining columns are still added.
    ''' </summary>
    Private Sub MRV_EWBPREPARATIONTOOLCOLUMN1(dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Supply Type *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Sub Type *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Doc Type *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Doc No *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Doc Date *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Transaction Type *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("From_OtherPartyName", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("From_GSTIN *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("From_Address1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("From_Address2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("From_Place", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("From_Pin Code *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("From_State *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Dispatch State *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("To_OtherPartyName", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("To_GSTIN *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("To_Address1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("To_Address2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("To_Place", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("To_Pin Code *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("To_State *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Ship To State *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Product", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Description", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("HSN *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Unit", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Qty", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Assessable Value *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Tax Rate (S+C+I+Cess+Cess Non Advol)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CGST Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("SGST Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("IGST Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CESS Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("CESS Non Advol Amount", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Others", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Total Invoice Value *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Mode", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Distance (Km) *", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Name", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Trans ID", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Trans DocNo", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Trans Date", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Vehicle No", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Vehicle Type", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("Supply_type_desc", GetType(Object)))
    End Sub
    ''' <summary>
    ''' The exclusion and nil flags, mrflag and prjnm are passed unchanged to
    ''' MRV_CEWBPREPARATIONTOOL. src only chooses the boolean given as its seventh argument, and
    ''' mrflag also switches on the grid layout below.
    ''' </summary>
    Public Sub MRV_CEWBPREPARATIONTOOL_MAIN(dg As Windows.Forms.DataGridView, prjname As String, bill_no As String, dtMn As DataTable, Optional src As Integer = 0, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional mrflag As Boolean = False, Optional prjnm As String = "PMS")

        ' If the company table is empty, Rows(0) fails and the whole fill call is skipped, leaving
        ' the grid with columns but no rows. Likewise, a layout line that names a missing column
        ' or row is skipped on its own.
        On Error Resume Next

        Dim dbsub As New OleDb.OleDbConnection
        ' This one connection serves both the company query and the fill routine, and it stays
        ' open until the Close near the end.
        pmsOpenConnection(dbsub)
        Dim dt As New DataTable, dt3 As New DataTable, dtc As New DataTable, dtt As New DataTable

        dt = New DataTable
        dt3 = New DataTable
        dtc = New DataTable
        dtt = New DataTable
        dtt.Rows.Clear()
        dtt.Columns.Clear()
        ' Only the first company row is read; its yearfrom and yearto become the period bounds
        ' passed to the fill routine.
        dtt = pmsFillTable("Select * from company", dbsub)
        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()
        dtAdv = New DataTable
        ' The table is named and given its columns by MRV_CEWBPREPARATIONTOOLCOLUMN1 before the
        ' fill call, so the fill routine receives a table that already has columns.
        dtAdv.TableName = "SaleTable"
        MRV_CEWBPREPARATIONTOOLCOLUMN1(dtAdv)
        ' src = 0 passes True, and any other value, such as 1 or -1, passes False. The two calls
        ' differ only in that argument.
        If src = 0 Then
            MRV_CEWBPREPARATIONTOOL(dtAdv, dtt.Rows(0).Item("yearfrom"), dtt.Rows(0).Item("yearto"), dbsub, bill_no, dtMn, True, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        Else
            MRV_CEWBPREPARATIONTOOL(dtAdv, dtt.Rows(0).Item("yearfrom"), dtt.Rows(0).Item("yearto"), dbsub, bill_no, dtMn, False, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, mrflag, prjnm)
        End If
        ' DataSource is cleared first because calling Rows.Clear on a data-bound grid raises an
        ' exception. Columns.Clear removes columns left from an earlier binding, so the new
        ' binding starts from an empty column set.
        dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
        dg.DataSource = dtAdv

        ' The layout addresses columns 0 to 12 and rows 0 to 2 by index, so it relies on at least
        ' 13 columns and three rows being present.
        If mrflag = True Then
            ' Headers of columns 1 through 12 are blanked, while column 0 keeps the header taken
            ' from its DataColumn name.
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

            ' Widths are in pixels and add up to 1350 across the 13 columns.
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

            ' Body cells in columns 4, 10, 11 and 12 are right-aligned and those in columns 6 and
            ' 7 are centered. The other columns keep the default alignment.
            dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            ' All 13 header cells are centered, including those whose text was blanked above.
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

            ' A cell's own style overrides its column default. So in row 0, cell 4 is centered
            ' even though column 4 is right-aligned.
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

            ' In row 1 only cells 0 and 2 are centered. Its other cells keep their column
            ' alignment, so cell 10, for example, stays right-aligned.
            dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

            ' Row 2 is centered in every one of its 13 cells, just as row 0 is.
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

            ' Wrapping is enabled only for row 2, cell 7. The 30-pixel row height gives that
            ' wrapped text more vertical room than the default row height.
            dg.Rows(2).Cells(7).Style.WrapMode = DataGridViewTriState.True
            dg.Rows(2).Height = 30
        End If

        ' Because of On Error Resume Next, this Close is reached even when the query, the fill or
        ' the layout failed earlier.
        dbsub.Close()


        prjname = vbNullString
    End Sub
End Module
