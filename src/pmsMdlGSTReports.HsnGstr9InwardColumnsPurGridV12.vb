' Builds the purchase-side HSN summary for an annual GST return: a fixed twelve-column heading
' layout for a DataTable, and a routine that fills a table for the company's year, shows it in a
' DataGridView and can copy it into a caller's table. The summary routine opens one OleDb
' connection and reads the year bounds from the first company row. Helper routines then create and
' fill the table, and the routine binds and formats the grid. The two column helpers work as a
' pair: the second writes to indexes 0 to 11, which the first creates. Every routine uses On Error
' Resume Next, so a failing statement is skipped and the rest still run.
Imports CrystalDecisions.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Math

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds twelve columns after any existing ones, and only the first gets a real name. DataTable
    ''' gives each of the other eleven a default name such as Column1, so the repeated empty names
    ''' do not clash.
    ''' </summary>
    Friend Sub MR_HSNGSTR9INCOLUMN1V1_2(ByRef dtAdv As DataTable)

        On Error Resume Next

        dtAdv.Columns.Add(New DataColumn("Summary For HSN(12)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))

    End Sub

    ''' <summary>
    ''' Appends three rows and labels them by index: row 0 holds the total captions, row 1 stays
    ''' blank and row 2 holds the column headings. Indexes 0 to 11 need the columns from
    ''' MR_HSNGSTR9INCOLUMN1V1_2, and any out-of-range assignment is skipped. Rows 0 to 2 only match
    ''' the new rows when the table starts empty.
    ''' </summary>
    Private Sub MR_HSNGSTR9INCOLUMN2V1_2(ByRef dtAdv As DataTable)

        On Error Resume Next

        Dim dr As DataRow

        ' The first loop only adds rows, so rows 0 to 2 exist before the second loop looks them
        ' up.
        For i = 0 To 2
            dr = dtAdv.NewRow
            dtAdv.Rows.Add(dr)
        Next

        For i = 0 To 2

            If i = 2 Then
                dtAdv.Rows(i).Item(0) = "HSN Code*"
                dtAdv.Rows(i).Item(1) = "Description"
                dtAdv.Rows(i).Item(2) = "UQC *"
                dtAdv.Rows(i).Item(3) = "Total quantity*"
                dtAdv.Rows(i).Item(4) = "Total Taxable value (₹)*"
                dtAdv.Rows(i).Item(5) = "Is supply applicable for concessional rate of tax*"
                dtAdv.Rows(i).Item(6) = "Rate of Tax (%)*"
                dtAdv.Rows(i).Item(7) = "Integrated Tax (₹)"
                dtAdv.Rows(i).Item(8) = "Central Tax (₹)"
                dtAdv.Rows(i).Item(9) = "State/UT Tax (₹)"
                dtAdv.Rows(i).Item(10) = "Cess"
                dtAdv.Rows(i).Item(11) = "Action*"
            Else

                If i = 0 Then
                    dtAdv.Rows(i).Item(0) = "No. of HSN"
                    dtAdv.Rows(i).Item(1) = ""
                    dtAdv.Rows(i).Item(2) = ""
                    dtAdv.Rows(i).Item(3) = ""
                    dtAdv.Rows(i).Item(4) = "Total Taxable Value"
                    dtAdv.Rows(i).Item(5) = ""
                    dtAdv.Rows(i).Item(6) = ""
                    dtAdv.Rows(i).Item(7) = "Total Integrated Tax"
                    dtAdv.Rows(i).Item(8) = "Total Central Tax"
                    dtAdv.Rows(i).Item(9) = "Total State/UT Tax"
                    dtAdv.Rows(i).Item(10) = "Total Cess"
                    dtAdv.Rows(i).Item(11) = ""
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
                    dtAdv.Rows(i).Item(10) = ""
                    dtAdv.Rows(i).Item(11) = ""
                End If

            End If
        Next

        dr = Nothing

    End Sub

    ''' <summary>
    ''' Fills and shows the HSN summary on dg, and copies it into hsntable2 when that is passed. An
    ''' src of 0 sends True as the ninth argument of the fill call, and any other value sends False.
    ''' The other flags go straight through. Cn is closed at the end even after a failed step,
    ''' because On Error Resume Next carries on to the Close call.
    ''' </summary>
    Public Sub MR_HSNSUMMARYGSTRPUR9(ByVal dg As DataGridView, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, ByVal oninvdt As Boolean, Optional ByVal src As Integer = 0, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByRef hsntable2 As DataTable = Nothing)

        On Error Resume Next

        Dim dtTable As New DataTable
        Dim dtMast As New DataTable
        Dim dtSale As New DataTable
        Dim dtCompany As New DataTable
        Dim rowcount, columncount As Integer

        Dim Cn As New OleDbConnection

        ' Cn serves both the company lookup and the fill call.
        Call pmsOpenConnection(Cn)

        dtTable = New DataTable
        dtMast = New DataTable
        dtSale = New DataTable
        dtCompany = New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' Only the first company row is read, for yearfrom and yearto. If no row comes back, the
        ' Rows(0) lookup fails, the whole fill call is skipped, and newDtHsn keeps its columns but
        ' gets no filled rows.
        dtCompany = pmsFillTable("Select * from company", Cn)


        Dim newDtHsn As New DataTable
        newDtHsn.Clear()
        newDtHsn.Columns.Clear()

        newDtHsn = New DataTable
        newDtHsn.TableName = "SaleTable"

        ' Both column helpers run before the fill call, so the table has its columns before it is
        ' filled.
        MR_CreateColumnForGSTR99(newDtHsn)

        MR_CreateColumnForGSTR9(newDtHsn)

        If src = 0 Then
            MR_PrepairDataTableForGSTR9(newDtHsn, CDate(dtCompany.Rows(0).Item("yearfrom")), CDate(dtCompany.Rows(0).Item("yearto")), Cn, exemptrate, nilrate, nongstrate, oninvdt, True, lcr, lcrall)
        Else
            MR_PrepairDataTableForGSTR9(newDtHsn, CDate(dtCompany.Rows(0).Item("yearfrom")), CDate(dtCompany.Rows(0).Item("yearto")), Cn, exemptrate, nilrate, nongstrate, oninvdt, False, lcr, lcrall)
        End If


        ' Cells are copied by position, so hsntable2 needs at least as many columns as newDtHsn.
        ' An assignment to a missing index is skipped, and the loop moves on.
        If IsNothing(hsntable2) = False Then

            Dim dr As DataRow

            ' Rows of an earlier report are dropped, as the other HSN summaries do. A new row is
            ' prepared here before the loop, and each copied row is appended.
            hsntable2.Clear()
            dr = hsntable2.NewRow()


            rowcount = 3
            columncount = 0

            While rowcount <= newDtHsn.Rows.Count - 1

                columncount = 0

                ' Each pass copies one source row into a new hsntable2 row. For example, 5 source
                ' rows give copies of rows 3 and 4. Rows 0 to 2 of newDtHsn are never copied.

                While columncount <= newDtHsn.Columns.Count - 1

                    dr(columncount) = newDtHsn.Rows(rowcount)(columncount)

                    columncount = columncount + 1

                End While
                hsntable2.Rows.Add(dr)
                ' A DataRow can join a table only once, so a fresh row is taken after each Add.
                ' Reusing dr would overwrite the row already added, and the next Add would fail.
                dr = hsntable2.NewRow

                rowcount = rowcount + 1

            End While

        End If

        ' DataSource is cleared first because a bound DataGridView refuses Rows.Clear. Clearing
        ' the columns lets the new binding build its columns from newDtHsn.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        dg.DataSource = newDtHsn

        ' Only headers 1 to 9 are blanked, and column 0 keeps its DataTable column name. The
        ' header, width and alignment settings below do not touch any column from index 10 on.
        dg.Columns(1).HeaderText = ""
        dg.Columns(2).HeaderText = ""

        dg.Columns(3).HeaderText = ""
        dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = ""
        dg.Columns(6).HeaderText = ""
        dg.Columns(7).HeaderText = ""
        dg.Columns(8).HeaderText = ""
        dg.Columns(9).HeaderText = ""

        dg.Columns(0).Width = 140
        dg.Columns(1).Width = 180
        dg.Columns(2).Width = 90
        dg.Columns(3).Width = 80

        dg.Columns(4).Width = 100
        dg.Columns(5).Width = 130
        dg.Columns(6).Width = 130
        dg.Columns(7).Width = 130
        dg.Columns(8).Width = 130
        dg.Columns(9).Width = 110

        ' Column 0 is centred and columns 3 to 9 are right-aligned for every row. The per-cell
        ' settings below override these.
        dg.Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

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

        ' A cell's own Style takes precedence over the column DefaultCellStyle. So rows 0 and 2
        ' are centred across columns 0 to 9, undoing the right alignment of columns 3 to 9, while
        ' row 1 only sets cell 0.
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

        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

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


        ' Cell 0 is centred in each row from index 3 to the last. For example, a RowCount of 5
        ' covers rows 3 and 4.
        rowcount = 3
        If dg.RowCount > 2 Then
            While rowcount <= dg.RowCount - 1
                dg.Rows(rowcount).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                rowcount = rowcount + 1
            End While
        End If

        Cn.Close()

    End Sub

End Module
