' Summarises sales amounts for the selected period into four groups. Parties are split by whether
' their bstno is filled and by whether their STATECODE matches the company's, and within each
' group sales are summed for product categories 2, 3 and 4. MR_PrepairDataTableWithqueryGSTR8_Rpt
' runs the twelve sum queries through pmsFillTable on a caller-supplied connection and returns a
' single row with one pipe-joined line per group. MR_DOCS works differently: it opens its own
' connection, reloads the company record, builds a "SaleTable" and passes it, with the company's
' year bounds, to MR_PrepairDataTableWithqueryGSTR12. It closes that connection on both the
' success path and the error path.
Imports System.Data.OleDb

Partial Public Class frmGSTNew
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Adds four Object-typed columns, so cells can hold formatted text or DBNull. Only the first
	''' has a caption; the three empty names are replaced by DataTable's automatic "ColumnN" names,
	''' since column names must be unique. Under On Error Resume Next, a failing Add is skipped
	''' without notice.
	''' </summary>
	Private Sub MR_CreateColumnForAdvanceDetailsGSTR88(ByVal dtAdv As DataTable)
		On Error Resume Next

		dtAdv.Columns.Add(New DataColumn("Summary For Nil rated, exempted and non GST outward supplies (8)", GetType(Object)))
		dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
		dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
		dtAdv.Columns.Add(New DataColumn("", GetType(Object)))

	End Sub

	''' <summary>
	''' Reads the form fields cdt1 and cdt2 as the invoice date range and refreshes the shared
	''' dtCompany. It returns dt1 with one row whose columns A to D each hold "x|y|z" for one party
	''' group. Because of On Error Resume Next, a failing statement is skipped and the method
	''' carries on, leaving earlier values in place.
	''' </summary>
	Private Function MR_PrepairDataTableWithqueryGSTR8_Rpt(ByVal asCon As OleDbConnection) As DataTable
		On Error Resume Next

		' The STATECODE in the first company row splits every query below into same-state and
		' other-state sales.
		dtCompany = pmsFillTable("select * from Company", asCon)

		Dim lsQuery As String = ""
		Dim lsQuery1 As String = ""
		Dim lsQuery2 As String = ""
		Dim dtAdv As New DataTable()
		' dtAdv receives one labelled row for each group that has a positive sum in at least one
		' category.
		MR_CreateColumnForAdvanceDetailsGSTR88(dtAdv)

		Dim dt1 As New DataTable
		dt1.Columns.Add("A")
		dt1.Columns.Add("B")
		dt1.Columns.Add("C")
		dt1.Columns.Add("D")
		Dim dr1 As DataRow
		Dim lsLine As String = ""
		dr1 = dt1.NewRow

		Dim dr As DataRow
		Dim lskey As Object = ""
		Dim lsGSTN As Object = ""
		Dim lsPartyName As Object = ""
		Dim lsDesp As Object = ""
		Dim lnNetTaxValue As Object = 0
		Dim lnIGST As Object = 0
		Dim lnCGST As Object = 0
		Dim lnSGST As Object = 0
		Dim lnCESS As Object = 0
		Dim lbisNull As Boolean = False

		Dim dtGross As New DataTable()
		Dim dtGross1 As New DataTable()
		Dim dtGross2 As New DataTable()

		' Group A covers registered parties (bstno not empty) in a state other than the company's,
		' with categories 2, 3 and 4 in lsQuery, lsQuery1 and lsQuery2. Dates are Access
		' #MM/dd/yyyy# literals, and BETWEEN includes both end dates. The joins are LEFT, but the
		' WHERE tests on party and product fields drop sale lines that have no matching party or
		' product.
		lsQuery = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=2 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross = pmsFillTable(lsQuery, asCon)
		lsQuery1 = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=3 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross1 = pmsFillTable(lsQuery1, asCon)
		lsQuery2 = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=4 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross2 = pmsFillTable(lsQuery2, asCon)

		' A group counts as present when any one of its three sums is above zero. A sum over no
		' rows comes back as DBNull, whose text is empty and which Val turns into 0. A group whose
		' sums are all missing, zero or negative therefore takes the "0|0|0" branch.
		If Val(dtGross.Rows(0)("Gross").ToString) > 0 Then
			lbisNull = True
		Else
			If Val(dtGross1.Rows(0)("Gross").ToString) > 0 Then
				lbisNull = True
			Else
				If Val(dtGross2.Rows(0)("Gross").ToString) > 0 Then
					lbisNull = True
				End If
			End If
		End If

		' Example: sums of 1500, 200 and 50 add an "INTRB2B" row to dtAdv and set dr1("A") to the
		' three formatted cells joined with "|". The lnCGST, lnSGST and lnCESS totals accumulate
		' the first, second and third category sums across all groups.
		If lbisNull = True Then
			dr = dtAdv.NewRow
			dr(0) = "INTRB2B"
			dr(1) = Format(dtGross.Rows(0)("Gross").ToString, "########0.00")
			lnCGST = lnCGST + Val(dtGross.Rows(0)("Gross").ToString)
			dr(2) = Format(dtGross1.Rows(0)("Gross").ToString, "########0.00")
			lnSGST = lnSGST + Val(dtGross1.Rows(0)("Gross"))
			dr(3) = Format(dtGross2.Rows(0)("Gross"), "########0.00")
			lnCESS = lnCESS + Val(dtGross2.Rows(0)("Gross"))
			lsLine = dr(1) & "|" & dr(2) & "|" & dr(3)
			dr1("A") = lsLine
			lsLine = ""
			dtAdv.Rows.Add(dr)
		Else
			' The placeholder keeps the three-field, pipe-separated shape, so column A has the
			' same layout whether or not the group had sales.
			lsLine = "0" & "|" & "0" & "|" & "0"
			dr1("A") = lsLine
			lsLine = ""
		End If

		' The flag must be reset here. Otherwise a positive result in the group above would force
		' a row, and a formatted line, for this group even when all of its sums are zero.
		lbisNull = False

		' Group B: registered parties in the company's own state, written to column B with the
		' label "INTRAB2B".
		lsQuery = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE = '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=2 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross = pmsFillTable(lsQuery, asCon)
		lsQuery1 = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE = '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=3 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross1 = pmsFillTable(lsQuery1, asCon)
		lsQuery2 = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where Party.bstno <> '' and Party.STATECODE = '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=4 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross2 = pmsFillTable(lsQuery2, asCon)

		If Val(dtGross.Rows(0)("Gross").ToString) > 0 Then
			lbisNull = True
		Else
			If Val(dtGross1.Rows(0)("Gross").ToString) > 0 Then
				lbisNull = True
			Else
				If Val(dtGross2.Rows(0)("Gross").ToString) > 0 Then
					lbisNull = True
				End If
			End If
		End If

		If lbisNull = True Then
			dr = dtAdv.NewRow
			dr(0) = "INTRAB2B"
			' For example, a sum of 1500 formats as "1500.00"; the leading # signs only allow
			' larger amounts without adding padding.
			dr(1) = Format(dtGross.Rows(0)("Gross"), "########0.00")
			lnCGST = lnCGST + Val(dtGross.Rows(0)("Gross"))
			dr(2) = Format(dtGross1.Rows(0)("Gross"), "########0.00")
			lnSGST = lnSGST + Val(dtGross1.Rows(0)("Gross"))
			dr(3) = Format(dtGross2.Rows(0)("Gross"), "########0.00")
			lnCESS = lnCESS + Val(dtGross2.Rows(0)("Gross"))
			lsLine = dr(1) & "|" & dr(2) & "|" & dr(3)
			dr1("B") = lsLine
			lsLine = ""
			dtAdv.Rows.Add(dr)
		Else
			lsLine = "0" & "|" & "0" & "|" & "0"
			dr1("B") = lsLine
			lsLine = ""
		End If

		lbisNull = False

		' Group C: parties with no bstno, whether stored as null or as empty text, in another
		' state; written to column C as "INTRB2C".
		lsQuery = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=2 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross = pmsFillTable(lsQuery, asCon)
		lsQuery1 = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=3 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross1 = pmsFillTable(lsQuery1, asCon)
		lsQuery2 = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=4 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross2 = pmsFillTable(lsQuery2, asCon)

		If Val(dtGross.Rows(0)("Gross").ToString) > 0 Then
			lbisNull = True
		Else
			If Val(dtGross1.Rows(0)("Gross").ToString) > 0 Then
				lbisNull = True
			Else
				If Val(dtGross2.Rows(0)("Gross").ToString) > 0 Then
					lbisNull = True
				End If
			End If
		End If

		If lbisNull = True Then
			dr = dtAdv.NewRow
			dr(0) = "INTRB2C"
			dr(1) = Format(dtGross.Rows(0)("Gross"), "########0.00")
			lnCGST = lnCGST + Val(dtGross.Rows(0)("Gross"))
			dr(2) = Format(dtGross1.Rows(0)("Gross"), "########0.00")
			lnSGST = lnSGST + Val(dtGross1.Rows(0)("Gross"))
			dr(3) = Format(dtGross2.Rows(0)("Gross"), "########0.00")
			lnCESS = lnCESS + Val(dtGross2.Rows(0)("Gross"))
			lsLine = dr(1) & "|" & dr(2) & "|" & dr(3)
			dr1("C") = lsLine
			lsLine = ""
			dtAdv.Rows.Add(dr)
		Else
			lsLine = "0" & "|" & "0" & "|" & "0"
			dr1("C") = lsLine
			lsLine = ""
		End If

		lbisNull = False

		' Group D: parties with no bstno in the company's own state; written to column D as
		' "INTRAB2C".
		lsQuery = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE = '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=2 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross = pmsFillTable(lsQuery, asCon)
		lsQuery1 = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE = '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=3 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross1 = pmsFillTable(lsQuery1, asCon)
		lsQuery2 = "select sum(saledetail.amount) as gross FROM ((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)left join party on sale.pcode=party.pcode  where (party.bstno is null or party.bstno ='') and Party.STATECODE = '" & dtCompany.Rows(0)("STATECODE") & "' and product.gstProdCategory=4 and  sale.invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
		dtGross2 = pmsFillTable(lsQuery2, asCon)

		If Val(dtGross.Rows(0)("Gross").ToString) > 0 Then
			lbisNull = True
		Else
			If Val(dtGross1.Rows(0)("Gross").ToString) > 0 Then
				lbisNull = True
			Else
				If Val(dtGross2.Rows(0)("Gross").ToString) > 0 Then
					lbisNull = True
				End If
			End If
		End If

		If lbisNull = True Then
			dr = dtAdv.NewRow
			dr(0) = "INTRAB2C"
			dr(1) = Format(dtGross.Rows(0)("Gross"), "########0.00")
			lnCGST = lnCGST + Val(dtGross.Rows(0)("Gross"))
			dr(2) = Format(dtGross1.Rows(0)("Gross"), "########0.00")
			lnSGST = lnSGST + Val(dtGross1.Rows(0)("Gross"))
			dr(3) = Format(dtGross2.Rows(0)("Gross"), "########0.00")
			lnCESS = lnCESS + Val(dtGross2.Rows(0)("Gross"))
			lsLine = dr(1) & "|" & dr(2) & "|" & dr(3)
			dr1("D") = lsLine
			lsLine = ""
			dtAdv.Rows.Add(dr)
		Else
			lsLine = "0" & "|" & "0" & "|" & "0"
			dr1("D") = lsLine
			lsLine = ""
		End If

		' dr1 is added only once, after all four groups have filled their columns, so the returned
		' table holds exactly one row when no step fails.
		dt1.Rows.Add(dr1)

		Return dt1

	End Function
	''' <summary>
	''' Returns whatever MR_PrepairDataTableWithqueryGSTR12 produces from the "SaleTable" prepared
	''' here, using a connection this method opens and closes itself.
	''' </summary>
	Private Function MR_DOCS() As System.Data.DataTable
		' Any runtime error jumps to CloseAndRaise, so the connection opened below is closed
		' before the error leaves the method.
		On Error GoTo CloseAndRaise

		Dim asCon As New OleDbConnection

		pmsOpenConnection(asCon)

		' These form-level tables get new empty instances, so no rows from an earlier run remain
		' before the company table is reloaded.
		dtTaxPlan = New DataTable
		dtTaxStructure = New DataTable
		dtParty = New DataTable
		dtCompany = New DataTable
		dtCompany.Rows.Clear()
		dtCompany.Columns.Clear()
		dtCompany = pmsFillTable("Select * from company", asCon)


		Dim dtAdv As New DataTable()
		dtAdv.Clear()
		dtAdv.Columns.Clear()
		dtAdv.Dispose()
		dtAdv = New DataTable()
		dtAdv.TableName = "SaleTable"
		MR_CreateColumnForAdvanceDetailsGSTR122(dtAdv)
		' The year bounds come from the first company row through CDate. An empty company table or
		' a value that is not a date raises an error and goes to the handler.
		MR_DOCS = MR_PrepairDataTableWithqueryGSTR12(dtAdv, CDate(dtCompany.Rows(0)("yearfrom")), CDate(dtCompany.Rows(0)("yearto")), asCon)
		' When an earlier step fails, the connection is closed before the error is passed on.
		asCon.Close()
		' Without this exit, the success path would fall into the handler, close the connection
		' again and throw with no pending error.
		Exit Function

CloseAndRaise:
		asCon.Close()
		' Err.GetException turns the captured error back into an exception, so the caller sees the
		' original failure once the connection is closed.
		Throw Err.GetException()

	End Function

End Class
