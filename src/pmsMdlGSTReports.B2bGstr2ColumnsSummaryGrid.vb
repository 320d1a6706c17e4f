' Builds a GST purchase return table for the company's financial year and shows it in a
' DataGridView with a fixed layout of 18 columns. MR_PGST2 opens an OleDb connection and reads the
' year bounds from the first row of the company table. It passes a new table through three helper
' routines, then rebinds the grid and sets header text, widths and alignment by column index.
' MR_CreateColumnForB2BGSTR22 writes three label rows into a table: total captions, a blank row
' and column headings. Both routines run under On Error Resume Next, so a failing statement is
' skipped instead of stopping the routine.
Partial Module pmsMdlGSTReports


    ''' <summary>
    ''' Expects dtMain to already have at least 18 columns and no rows. Under On Error Resume Next,
    ''' a missing column only skips that one assignment without any notice. The labels fill rows 0
    ''' to 2 as three fixed rows above the data.
    ''' </summary>
    Private Sub MR_CreateColumnForB2BGSTR22(ByVal dtMain As DataTable) 'GSTR 2


        '-----------ADD COLUMN FIRST ROW
        On Error Resume Next

        Dim drow As DataRow
        ' Three empty rows are appended first so that Rows(0) to Rows(2) exist before the label
        ' loop indexes them.
        For i = 0 To 2
            drow = dtMain.NewRow
            dtMain.Rows.Add(drow)
        Next
        ' The loop writes by position into the first three rows of the table, not into the rows
        ' just added. If dtMain already held rows, those rows would be overwritten and the new
        ' rows would stay empty.
        For r = 0 To 2
            ' Row 2, the last of the three, holds one heading per column. Columns 13 to 17 cover
            ' ITC eligibility and the availed ITC amounts.
            If r = 2 Then
                dtMain.Rows(r).Item(0) = "GSTIN of Supplier"
                dtMain.Rows(r).Item(1) = "Invoice Number"
                dtMain.Rows(r).Item(2) = "Invoice date"
                dtMain.Rows(r).Item(3) = "Invoice Value"
                dtMain.Rows(r).Item(4) = "Place Of Supply"
                dtMain.Rows(r).Item(5) = "Reverse Charge"
                dtMain.Rows(r).Item(6) = "Invoice Type"
                dtMain.Rows(r).Item(7) = "Rate"
                dtMain.Rows(r).Item(8) = "Taxable Value"
                dtMain.Rows(r).Item(9) = "Integrated Tax Paid"
                dtMain.Rows(r).Item(10) = "Central Tax Paid"
                dtMain.Rows(r).Item(11) = "State/UT Tax Paid"
                dtMain.Rows(r).Item(12) = "Cess Paid"
                '---------- B2B----------
                dtMain.Rows(r).Item(13) = "Eligibility For ITC"
                dtMain.Rows(r).Item(14) = "Availed ITC Integrated Tax"
                dtMain.Rows(r).Item(15) = "Availed ITC Central Tax"
                dtMain.Rows(r).Item(16) = "Availed ITC State/UT Tax"
                dtMain.Rows(r).Item(17) = "Availed ITC Cess"
            Else
                ' Row 0 holds captions only where a column can be totalled. For example, column 3
                ' gets "Total Invoice Value", while date, place, reverse charge, type, rate and
                ' eligibility (columns 2, 4 to 7 and 13) get empty strings.
                If r = 0 Then
                    dtMain.Rows(r).Item(0) = "No. of Suppliers"
                    dtMain.Rows(r).Item(1) = "No. of Invoices"
                    dtMain.Rows(r).Item(2) = ""
                    dtMain.Rows(r).Item(3) = "Total Invoice Value"
                    dtMain.Rows(r).Item(4) = ""
                    dtMain.Rows(r).Item(5) = ""
                    dtMain.Rows(r).Item(6) = ""
                    dtMain.Rows(r).Item(7) = ""
                    dtMain.Rows(r).Item(8) = "Total Taxable Value"
                    dtMain.Rows(r).Item(9) = "Total Integrated Tax Paid"
                    dtMain.Rows(r).Item(10) = "Total Central Tax Paid"
                    dtMain.Rows(r).Item(11) = "Total TState/UT Tax Paid"
                    dtMain.Rows(r).Item(12) = "Total Cess"
                    '---------- B2B----------
                    dtMain.Rows(r).Item(13) = ""
                    dtMain.Rows(r).Item(14) = "Total Availed ITC Integrated Tax"
                    dtMain.Rows(r).Item(15) = "Total Availed ITC Central Tax"
                    dtMain.Rows(r).Item(16) = "Total Availed ITC State/UT Tax"
                    dtMain.Rows(r).Item(17) = "Total Availed ITC Cess"
                Else
                    ' Row 1 is written as all empty strings, which leaves a blank line between the
                    ' total captions and the headings.
                    dtMain.Rows(r).Item(0) = ""
                    dtMain.Rows(r).Item(1) = ""
                    dtMain.Rows(r).Item(2) = ""
                    dtMain.Rows(r).Item(3) = ""
                    dtMain.Rows(r).Item(4) = ""
                    dtMain.Rows(r).Item(5) = ""
                    dtMain.Rows(r).Item(6) = ""
                    dtMain.Rows(r).Item(7) = ""
                    dtMain.Rows(r).Item(8) = ""
                    dtMain.Rows(r).Item(9) = ""
                    dtMain.Rows(r).Item(10) = ""
                    dtMain.Rows(r).Item(11) = ""
                    dtMain.Rows(r).Item(12) = ""
                    '---------- B2B----------
                    dtMain.Rows(r).Item(13) = ""
                    dtMain.Rows(r).Item(14) = ""
                    dtMain.Rows(r).Item(15) = ""
                    dtMain.Rows(r).Item(16) = ""
                    dtMain.Rows(r).Item(17) = ""
                End If
            End If
        Next r

        drow = Nothing

    End Sub

    ''' <summary>
    ''' The src argument chooses the Boolean flag for the preparation call. The ssno1, ssno2,
    ''' dtmain2 and flag arguments are passed on to that call unchanged, and this routine never
    ''' reads them itself. The grid is fully rebuilt on every call.
    ''' </summary>
    Public Sub MR_PGST2(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False)
        'Registerd Dealer 
        On Error Resume Next

        Dim dt As New DataTable
        Dim dtp As New DataTable
        Dim dtj As New DataTable
        Dim DTt As New DataTable

        Dim cn As New OleDb.OleDbConnection
        ' The same open connection serves the company query and the preparation call. It is closed
        ' only at the end of the routine.
        mdlCommon.pmsOpenConnection(cn)

        dt = New DataTable
        dtp = New DataTable
        dtj = New DataTable
        DTt = New DataTable


        DTt.Rows.Clear()
        DTt.Columns.Clear()
        ' Only row 0 of the company table is used, for its yearfrom and yearto values. If the
        ' table has no rows, reading Rows(0) fails, the whole preparation statement is skipped,
        ' and the error is reported by the check after it.
        DTt = mdlCommon.pmsFillTable("Select * from company", cn)


        Dim dtmain As New DataTable
        dtmain.Clear()
        dtmain.Columns.Clear()
        dtmain = New DataTable
        dtmain.TableName = "SaleTable"


        ' These two routines run in this order on the new table before any data is prepared. Their
        ' work is not shown here.
        MR_CreateColumnForAdvanceDetailsPGSTR22(dtmain)
        MR_CreateColumnForAdvanceDetailsPGSTR2(dtmain)
        ' A src of 0 passes True to the preparation routine. Any other value, such as 1 or 2,
        ' passes False.
        If src = 0 Then
            MR_PrepairDataTableWithqueryPGSTR2(dtmain, DTt.Rows(0)("yearfrom"), DTt.Rows(0)("yearto"), prjname, cn, True, ssno1, ssno2, dtmain2, flag)
        Else
            MR_PrepairDataTableWithqueryPGSTR2(dtmain, DTt.Rows(0)("yearfrom"), DTt.Rows(0)("yearto"), prjname, cn, False, ssno1, ssno2, dtmain2, flag)
        End If
        ' This is the only error check in the routine. It reports whatever error was raised during
        ' the connection, company query or preparation steps, then clears it, so failures in the
        ' grid formatting below pass without a message.
        If Err.Number <> 0 Then MsgBox(Err.Description, MsgBoxStyle.Exclamation) : Err.Clear()

        ' The DataSource must be detached before Rows.Clear, because clearing the rows of a bound
        ' grid raises an error. Clearing the columns drops layout left from an earlier binding.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtmain

        ' Headers of columns 1 to 17 are blanked, and column 0 keeps its bound header text.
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


        ' The widths add up to 2195 pixels across the 18 columns.
        dg.Columns(0).Width = 120
        dg.Columns(1).Width = 105
        dg.Columns(2).Width = 75
        dg.Columns(3).Width = 130
        dg.Columns(4).Width = 120
        dg.Columns(5).Width = 100
        dg.Columns(6).Width = 70
        dg.Columns(7).Width = 75
        dg.Columns(8).Width = 130
        dg.Columns(9).Width = 140
        dg.Columns(10).Width = 140
        dg.Columns(11).Width = 140
        dg.Columns(12).Width = 100
        dg.Columns(13).Width = 120
        dg.Columns(14).Width = 170
        dg.Columns(15).Width = 160
        dg.Columns(16).Width = 160
        dg.Columns(17).Width = 140

        ' Columns 3, 8 to 11 and 14 to 17 are right-aligned. These match the amount positions
        ' labelled by MR_CreateColumnForB2BGSTR22. Columns 5 and 12 are centered.
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(12).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(14).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(15).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(16).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(17).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' All 18 header cells are centered, even though their text is blank from column 1 onward.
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
        dg.Columns(14).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(15).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(16).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns(17).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' A cell's own style overrides its column default. So cells 0 to 10 of rows 0 and 2, and
        ' cells 0 to 1 of row 1, are centered even in right-aligned columns such as 3 and 8. Cells
        ' from column 11 onward in those rows keep their column alignment. These lines assume the
        ' bound table has at least three rows.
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

        ' Because errors are resumed, this line is still reached after any earlier failure, so the
        ' connection opened at the start is closed.
        cn.Close()

    End Sub

End Module
