' Builds an HSN-wise GSTR-1 sales summary and shows it in a Windows Forms DataGridView. The public
' routine opens an OleDb connection and reads the financial year bounds from the first row of the
' company table. It then calls pmsLoadGrossGSTR1, shapes a DataTable with the column routines,
' fills it through the query routine and binds it to the grid. Captions sit in the first three
' data rows rather than in column headers, so after binding the routine blanks headers 1 to 9 and
' styles those rows by index. Every routine uses On Error Resume Next, so a failing statement is
' skipped silently and the next one still runs.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Gives the table ten Object columns. The first carries the section caption, and the other
    ''' nine are added with empty names, which DataTable replaces with unique default names such as
    ''' Column1, so the repeated empty names do not clash.
    ''' </summary>
    Private Sub MR_HSNCOLUMN1_Vr1_5(dtAdv As DataTable)
        ''''' OUR SALES GST R1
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


    End Sub
    ''' <summary>
    ''' Appends three rows and writes captions into cells 0 to 9. Row 0 holds the totals captions,
    ''' row 1 is a blank spacer and row 2 holds the per-HSN headings. The table needs at least ten
    ''' columns first, for example from MR_HSNCOLUMN1_Vr1_5; a missing column makes that assignment
    ''' fail and the cell stays unset. Indexes 0 to 2 reach the new rows only when the table was
    ''' empty beforehand.
    ''' </summary>
    Private Sub MR_HSNCOLUMN2_Vr1_5(dtAdv As DataTable)
        ''''' OUR SALES GST R1
        On Error Resume Next

        Dim dr As DataRow
        For i = 0 To 2
            dr = dtAdv.NewRow()
            dtAdv.Rows.Add(dr)
        Next

        For i = 0 To 2
            If i = 2 Then
                dtAdv.Rows(i).Item(0) = "HSN"
                dtAdv.Rows(i).Item(1) = "Description"
                dtAdv.Rows(i).Item(2) = "UQC"
                dtAdv.Rows(i).Item(3) = "Total Quantity"
                dtAdv.Rows(i).Item(4) = "Total Value"
                dtAdv.Rows(i).Item(5) = "Taxable Value"
                dtAdv.Rows(i).Item(6) = "Integrated Tax Amount"
                dtAdv.Rows(i).Item(7) = "Central Tax Amount"
                dtAdv.Rows(i).Item(8) = "State/UT Tax Amount"
                dtAdv.Rows(i).Item(9) = "Cess Amount"
            Else
                If i = 0 Then
                    dtAdv.Rows(i).Item(0) = "No. of HSN"
                    dtAdv.Rows(i).Item(1) = ""
                    dtAdv.Rows(i).Item(2) = ""
                    dtAdv.Rows(i).Item(3) = ""
                    dtAdv.Rows(i).Item(4) = "Total Value"
                    dtAdv.Rows(i).Item(5) = "Total Taxable Value"
                    dtAdv.Rows(i).Item(6) = "Total Integrated Tax"
                    dtAdv.Rows(i).Item(7) = "Total Central Tax"
                    dtAdv.Rows(i).Item(8) = "Total State/UT Tax"
                    dtAdv.Rows(i).Item(9) = "Total Cess"
                Else
                    ' Row 1 gets empty strings instead of DBNull, so every cell shows blank.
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
            End If
        Next

        dr = Nothing
    End Sub


    ''' <summary>
    ''' src picks the flag passed after NonOpt to the query routine: 0 passes True, and any other
    ''' value, such as 1 or -1, passes False. The exemption, nil, non-GST and lcr flags go through
    ''' unchanged, so their meaning lies in MR_PrepairDataTableWithqueryGSTR7_Vr1_5.
    ''' </summary>
    Public Sub MR_HSNSUMMARY_Vr1_5(ByVal dg As DataGridView, Optional ByVal ExNilAll As Boolean = False, Optional ByVal ExNilHsn As Boolean = False, Optional ByVal ExAll As Boolean = False, Optional ByVal ExHsn As Boolean = False, Optional ByVal NilAll As Boolean = False, Optional ByVal NilHsn As Boolean = False, Optional ByVal NonGstAll As Boolean = False, Optional ByVal NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False, Optional ByVal src As Integer = 0, Optional lcr As Boolean = False, Optional lcrall As Boolean = False)
        ''''' OUR SALES GST R1
        On Error Resume Next
        ' One connection is opened here and shared by every database call below; it is closed only
        ' at the end.
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)

        Dim dt As New DataTable
        Dim dtName As New DataTable
        Dim dtBank As New DataTable
        Dim dtCompany As New DataTable

        dt = New DataTable
        dtName = New DataTable
        dtBank = New DataTable
        dtCompany = New DataTable


        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' dtCompany is replaced by the table pmsFillTable returns. Only yearfrom and yearto of its
        ' first row are read later.
        dtCompany = pmsFillTable("Select * from company", cn)


        Dim dtAdv As New DataTable
        dtAdv.Clear()
        dtAdv.Columns.Clear()


        ' The fresh table starts with no columns or rows, ready for the column routines below.
        dtAdv = New DataTable
        dtAdv.TableName = "SaleTable"


        pmsLoadGrossGSTR1(cn)

        'Total no of hsn
        'Total State Tax
        'Total Central Tax
        'Total Integrated Tax
        'Total Cess

        'Descriptions of goods Unit quantity Code Total Quantity Total Value Taxable Value Integrated Tax
        'Central Tax Amt State / UT Tax Amount Cess Amount 
        MR_CreateColumnForAdvanceDetailsGSTR77_Vr1_5(dtAdv)
        ' Columns are created before the fill call. The formatting further down addresses columns
        ' 0 to 9 by index, so at least ten must exist or those lines are skipped.
        MR_CreateColumnForAdvanceDetailsGSTR7_Vr1_5(dtAdv)
        ' If the company table is empty, Rows(0) raises an error and the whole call is skipped,
        ' leaving dtAdv with columns but no data rows.
        If src = 0 Then
            MR_PrepairDataTableWithqueryGSTR7_Vr1_5(dtAdv, CDate(dtCompany.Rows(0).Item("yearfrom")), CDate(dtCompany.Rows(0).Item("yearto")), cn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, True, lcr, lcrall)
        Else
            MR_PrepairDataTableWithqueryGSTR7_Vr1_5(dtAdv, CDate(dtCompany.Rows(0).Item("yearfrom")), CDate(dtCompany.Rows(0).Item("yearto")), cn, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt, False, lcr, lcrall)
        End If


        ' DataSource is cleared before Rows.Clear because a DataGridView refuses to clear rows
        ' while it is data-bound. Columns.Clear then drops leftover columns, so the indexes below
        ' refer to the new binding.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        dg.DataSource = dtAdv


        ' Headers of columns 1 to 9 are blanked because the captions are in the data rows; column
        ' 0 keeps its header text.
        dg.Columns(1).HeaderText = ""
        dg.Columns(2).HeaderText = ""
        dg.Columns(3).HeaderText = ""
        dg.Columns(4).HeaderText = ""
        dg.Columns(5).HeaderText = ""
        dg.Columns(6).HeaderText = ""
        dg.Columns(7).HeaderText = ""
        dg.Columns(8).HeaderText = ""
        dg.Columns(9).HeaderText = ""

        ' Widths are fixed per index, for example 180 for the description column and 130 for
        ' columns 5 to 8.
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

        ' Columns 3 to 9 are right-aligned for quantities and amounts; columns 0 to 2 keep the
        ' grid's default alignment.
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
        ' Cell styles override the column alignment. Caption rows 0 and 2 are centered across all
        ' ten cells, while the spacer row 1 centers only its first cell.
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


        ' From index 3 on, only the first cell of each row is centered, so amount cells keep the
        ' right alignment of their column. For example, with RowCount 6 the loop styles rows 3, 4
        ' and 5.
        Dim i As Integer = 3
        If dg.RowCount > 2 Then
            Do While (i <= dg.RowCount - 1)
                dg.Rows(i).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                i = i + 1
            Loop
        End If

        ' Close is still reached after earlier errors because On Error Resume Next carries
        ' execution on to this line.
        cn.Close()
    End Sub



End Module
