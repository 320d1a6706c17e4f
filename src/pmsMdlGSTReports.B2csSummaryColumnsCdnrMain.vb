' Builds and shows a GST report grid. MR_CDNRGST_MAIN opens an OleDb connection and reads the
' financial year bounds from the first company row. It then prepares a table named SaleTable
' through MR_CDNRCOLUMN1 and MR_CDNRCOLUMN2, fills it through MR_CDNRGSTREPORT and binds it to the
' given DataGridView. When mrflag is set, the grid is restyled so rows 0 to 2 are laid out as a
' header block and later rows get per-column centring. The two private helpers build a separate
' seven-column table in the same three-row shape, and the column routine must run before the row
' routine. Every routine uses On Error Resume Next, so a failing statement is skipped and the next
' one runs.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports VB = Microsoft.VisualBasic
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports
	''' <summary>
	''' Adds seven Object-typed columns: a caption column, then A1 to A6. The row routine reads them
	''' only by position 0 to 6. If the table already has one of these names, that Add raises and
	''' only that Add is skipped.
	''' </summary>
	Private Sub MR_CreateColumnForAdvanceDetailsGSTR33(ByVal dtAdv As DataTable)
		On Error Resume Next
		dtAdv.Columns.Add(New DataColumn("Summary For B2CS(7)", GetType(Object)))
		dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
		dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
		dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
		dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
		dtAdv.Columns.Add(New DataColumn("A5", GetType(Object)))
		dtAdv.Columns.Add(New DataColumn("A6", GetType(Object)))
	End Sub

	''' <summary>
	''' Appends three rows and then writes them by index 0 to 2, so dtAdv should start empty or the
	''' captions land on older rows. It also needs at least seven columns, as built by
	''' MR_CreateColumnForAdvanceDetailsGSTR33; with fewer, each out-of-range assignment is silently
	''' skipped.
	''' </summary>
	Private Sub MR_CreateColumnForAdvanceDetailsGSTR3(ByVal dtAdv As DataTable)
		On Error Resume Next
		Dim k As Integer
		Dim r As DataRow
		For k = 0 To 2
			r = dtAdv.NewRow
			dtAdv.Rows.Add(r)
		Next
		For k = 0 To 2
			' Row 2 holds the column captions and row 0 the totals captions over columns 4 and 5.
			' Row 1 stays blank.
			If k = 2 Then
				dtAdv.Rows(k)(0) = "Type"
				dtAdv.Rows(k)(1) = "Place Of Supply"
				dtAdv.Rows(k)(2) = "Applicable % of Tax Rate"
				dtAdv.Rows(k)(3) = "Rate"
				dtAdv.Rows(k)(4) = "Taxable Value"
				dtAdv.Rows(k)(5) = "Cess Amount"
				dtAdv.Rows(k)(6) = "E-Commerce GSTIN"
			ElseIf k = 0 Then
				dtAdv.Rows(k)(0) = ""
				dtAdv.Rows(k)(1) = ""
				dtAdv.Rows(k)(2) = ""
				dtAdv.Rows(k)(3) = ""
				dtAdv.Rows(k)(4) = "Total Taxable  Value"
				dtAdv.Rows(k)(5) = "Total Cess"
				dtAdv.Rows(k)(6) = ""
			Else
				dtAdv.Rows(k)(0) = ""
				dtAdv.Rows(k)(1) = ""
				dtAdv.Rows(k)(2) = ""
				dtAdv.Rows(k)(3) = ""
				dtAdv.Rows(k)(4) = ""
				dtAdv.Rows(k)(5) = ""
				dtAdv.Rows(k)(6) = ""
			End If
		Next
		r = Nothing
	End Sub

	''' <summary>
	''' Loads the company year, builds and fills SaleTable, rebinds dg to it and, when mrflag is
	''' True, applies a fixed 14-column layout. The connection is opened here, shared with every
	''' fill and report call, and closed at the end.
	''' </summary>
	Public Sub MR_CDNRGST_MAIN(ByVal dg As DataGridView, Optional ByVal mrflag As Boolean = False)
		On Error Resume Next

		Dim DtB2cplz As New DataTable
		Dim Dt_Company As New DataTable

		Dim r As Integer
		Dim Dt_PurchData As New DataTable
		Dim DtFillCompPlz As New DataTable

		Dim con As OleDbConnection = New OleDbConnection

		Call pmsOpenConnection(con)
		DtB2cplz = New DataTable
		Dt_Company = New DataTable
		Dt_PurchData = New DataTable
		DtFillCompPlz = New DataTable
		DtFillCompPlz.Rows.Clear()
		DtFillCompPlz.Columns.Clear()
		' Only row 0 is used later. An empty result triggers the warning, but execution continues.
		DtFillCompPlz = mdlCommon.pmsFillTable("Select * from company", con)
		If DtFillCompPlz Is Nothing OrElse DtFillCompPlz.Rows.Count = 0 Then
			MsgBox("Company year details could not be loaded, so the report period is unknown.", MsgBoxStyle.Exclamation)
		End If

		Dim dtSaleTbl As New DataTable
		dtSaleTbl.Clear()
		dtSaleTbl.Columns.Clear()
		dtSaleTbl = New DataTable
		dtSaleTbl.TableName = "SaleTable"
		MR_CDNRCOLUMN1(dtSaleTbl)
		MR_CDNRCOLUMN2(dtSaleTbl)
		' With no company row, Rows(0) raises and On Error Resume Next skips this whole call.
		' dtSaleTbl then keeps only the columns the two column routines gave it.
		Call MR_CDNRGSTREPORT(dtSaleTbl, CDate(DtFillCompPlz.Rows(0)("yearfrom")), CDate(DtFillCompPlz.Rows(0)("yearto")), con, mrflag)

		' The data source is detached first because a bound grid refuses Rows.Clear. Clearing the
		' columns stops columns from an earlier binding from mixing with the new ones.
		dg.DataSource = Nothing
		dg.Rows.Clear()
		dg.Columns.Clear()

		dg.DataSource = dtSaleTbl
		' This layout expects at least 14 columns and 3 rows. Each reference to a missing index
		' raises, and only that statement is skipped.
		If mrflag = True Then
			'Final table layout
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

			dg.Columns(0).Width = 130
			dg.Columns(1).Width = 170
			dg.Columns(2).Width = 170
			dg.Columns(3).Width = 160
			dg.Columns(4).Width = 160
			dg.Columns(5).Width = 150
			dg.Columns(6).Width = 85
			dg.Columns(7).Width = 130
			dg.Columns(8).Width = 170
			dg.Columns(9).Width = 70
			dg.Columns(10).Width = 50
			dg.Columns(11).Width = 115
			dg.Columns(12).Width = 80
			dg.Columns(13).Width = 80

			dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
			dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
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
			dg.Columns(13).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

			' Rows 0 and 2 centre all 14 cells, while row 1 centres only cells 0, 1, 2 and 4.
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
			dg.Rows(0).Cells(13).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

			dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
			dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
			dg.Rows(1).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
			dg.Rows(1).Cells(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

			' Styles every row from index 3 to the last one. For example, RowCount 10 gives rows 3
			' to 9. With exactly 3 rows the guard passes, but 3 > 2 ends the loop at once.
			r = 3
			If dg.RowCount > 2 Then
				Do Until r > dg.RowCount - 1
					dg.Rows(r).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
					dg.Rows(r).Cells(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
					dg.Rows(r).Cells(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
					r = r + 1
				Loop
			End If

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
			dg.Rows(2).Cells(13).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
			' Wrapping plus a 30-pixel row height let longer text in row 2's cell 9 show on more
			' than one line, since that column is only 70 wide.
			dg.Rows(2).Cells(9).Style.WrapMode = DataGridViewTriState.True
			dg.Rows(2).Height = 30
		End If
		' Closing here releases the connection opened by pmsOpenConnection. This runs even after
		' earlier statements fail, because each error is skipped.
		con.Close()
	End Sub

End Module
