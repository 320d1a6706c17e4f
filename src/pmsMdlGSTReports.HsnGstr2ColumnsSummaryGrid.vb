' Lays out and displays a ten-column HSN summary grid of quantities and tax amounts.
' MR_HSNGST2COLUMN1 and MR_HSNGST2COLUMN2 shape a caller's DataTable: first the ten columns, then
' three label rows, so they must run in that order. MR_HSNSUMMARYGSTR2 is separate: it opens an
' OLE DB connection, reads the company period dates, hands a new table and the connection to other
' module routines to fill, binds the result to the grid, then sizes and aligns cells by fixed
' column and row positions. Every routine runs under On Error Resume Next, so a failing statement
' is skipped and the rest still run.
#Disable Warning BC42016
#Disable Warning BC42016
#Disable Warning BC42016
#Disable Warning BC42016

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports DataTable = System.Data.DataTable

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Adds the ten columns that the indexes in MR_HSNGST2COLUMN2 rely on. Only the first column
    ''' has a caption. The column collection gives the nine blank names default names such as
    ''' Column1, so they do not collide.
    ''' </summary>
    Friend Sub MR_HSNGST2COLUMN1(dtAdv As DataTable)
        ' If the table already has a column with the first caption, that Add fails silently and
        ' the nine blank columns are still appended.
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
    ''' Needs at least ten columns, as MR_HSNGST2COLUMN1 gives. Row 0 holds totals captions, row 1
    ''' is a spacer of empty strings, and row 2 holds the per-HSN column headings.
    ''' </summary>
    Friend Sub MR_HSNGST2COLUMN2(dtAdv As DataTable)
        On Error Resume Next

        Dim drAdvPur As DataRow

        ' Rows are appended before the indexed writes so that rows 0 to 2 exist. On a table that
        ' already has rows, those indexes hit the older rows and the three new rows stay blank.
        For o As Integer = 0 To 2
            drAdvPur = dtAdv.NewRow
            dtAdv.Rows.Add(drAdvPur)
        Next

        For L As Integer = 0 To 2
            If (L = 2) Then
                dtAdv.Rows(L).Item(0) = "HSN"
                dtAdv.Rows(L).Item(1) = "Description"
                dtAdv.Rows(L).Item(2) = "UQC"
                dtAdv.Rows(L).Item(3) = "Total Quantity"
                dtAdv.Rows(L).Item(4) = "Total Value"
                dtAdv.Rows(L).Item(5) = "Taxable Value"
                dtAdv.Rows(L).Item(6) = "Integrated Tax Amount"
                dtAdv.Rows(L).Item(7) = "Central Tax Amount"
                dtAdv.Rows(L).Item(8) = "State/UT Tax Amount"
                dtAdv.Rows(L).Item(9) = "Cess Amount"

            ElseIf L = 0 Then
                dtAdv.Rows(L).Item(0) = "No. of HSN"
                dtAdv.Rows(L).Item(1) = ""
                dtAdv.Rows(L).Item(2) = ""
                dtAdv.Rows(L).Item(3) = ""
                dtAdv.Rows(L).Item(4) = "Total Value"
                dtAdv.Rows(L).Item(5) = "Total Taxable Value"
                dtAdv.Rows(L).Item(6) = "Total Integrated Tax"
                dtAdv.Rows(L).Item(7) = "Total Central Tax"
                dtAdv.Rows(L).Item(8) = "Total State/UT Tax"
                dtAdv.Rows(L).Item(9) = "Total Cess"
            Else
                dtAdv.Rows(L).Item(0) = ""
                dtAdv.Rows(L).Item(1) = ""
                dtAdv.Rows(L).Item(2) = ""
                dtAdv.Rows(L).Item(3) = ""
                dtAdv.Rows(L).Item(4) = ""
                dtAdv.Rows(L).Item(5) = ""
                dtAdv.Rows(L).Item(6) = ""
                dtAdv.Rows(L).Item(7) = ""
                dtAdv.Rows(L).Item(8) = ""
                dtAdv.Rows(L).Item(9) = ""
            End If
        Next
        drAdvPur = Nothing
    End Sub
    ''' <summary>
    ''' src chooses the Boolean passed to MR_PrepairDataTablePURGSTR7: 0, the default, passes True,
    ''' and any other value passes False. ssno1 and ssno2 pass through unchanged.
    ''' </summary>
    Public Sub MR_HSNSUMMARYGSTR2(dg As DataGridView, Optional src As Integer = 0, Optional ssno1 As Integer = 0, Optional ssno2 As Integer = 0)
        ' With errors ignored, a missing company row makes the whole prepare call below skip. A
        ' grid with fewer than ten columns or three rows just skips the styling lines that miss.
        On Error Resume Next

        Dim dtNEW As DataTable = New DataTable
        Dim dtCN As DataTable = New DataTable
        Dim dtADV As DataTable = New DataTable
        Dim dtComp As DataTable = New DataTable
        Dim k As Integer
        Dim cn As OleDb.OleDbConnection = New OleDb.OleDbConnection
        Call pmsOpenConnection(cn)
        dtNEW = New DataTable
        dtCN = New DataTable
        dtADV = New DataTable
        dtComp = New DataTable
        dtComp.Rows.Clear()
        dtComp.Columns.Clear()
        ' Only the first company row is used, for its yearfrom and yearto dates, which become the
        ' period passed to the prepare routine.
        dtComp = pmsFillTable("Select * from company", cn)

        Dim Dt4 As DataTable = New DataTable
        Dt4.Clear()
        Dt4.Columns.Clear()

        ' This empty table, named SaleTable, is the one handed to the column routines and the
        ' prepare routine below, in that order, on the same connection.
        Dt4 = New DataTable With {.TableName = "SaleTable"}
        pmsLoadGrossGSTR1(cn)

        MR_CreateColumnPURGSTR77(Dt4)
        MR_CreateColumnPURGSTR7(Dt4)
        If src = 0 Then
            MR_PrepairDataTablePURGSTR7(Dt4, CDate(dtComp.Rows(0).Item("yearfrom")), CDate(dtComp.Rows(0).Item("yearto")), cn, True, ssno1, ssno2)
        Else
            MR_PrepairDataTablePURGSTR7(Dt4, CDate(dtComp.Rows(0).Item("yearfrom")), CDate(dtComp.Rows(0).Item("yearto")), cn, False, ssno1, ssno2)
        End If
        ' DataSource is cleared before Rows.Clear because a bound DataGridView will not clear its
        ' rows directly. Rebinding to Dt4 then builds the grid columns from the table.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = Dt4

        ' Column 0 keeps the header text from the table, and columns 1 to 9 get blank headers, so
        ' the label rows inside the data serve as headings.
        dg.Columns.Item(1).HeaderText = ""
        dg.Columns.Item(2).HeaderText = ""
        dg.Columns.Item(3).HeaderText = ""
        dg.Columns.Item(4).HeaderText = ""
        dg.Columns.Item(5).HeaderText = ""
        dg.Columns.Item(6).HeaderText = ""
        dg.Columns.Item(7).HeaderText = ""
        dg.Columns.Item(8).HeaderText = ""
        dg.Columns.Item(9).HeaderText = ""


        ' Fixed widths sum to 1,220 pixels across the ten columns: 140 + 180 + 90 + 80 + 100 + 4 ×
        ' 130 + 110.
        dg.Columns.Item(0).Width = 140
        dg.Columns.Item(1).Width = 180
        dg.Columns.Item(2).Width = 90
        dg.Columns.Item(3).Width = 80
        dg.Columns.Item(4).Width = 100
        dg.Columns.Item(5).Width = 130
        dg.Columns.Item(6).Width = 130
        dg.Columns.Item(7).Width = 130
        dg.Columns.Item(8).Width = 130
        dg.Columns.Item(9).Width = 110


        ' Columns 3 to 9 are right-aligned, the positions where MR_HSNGST2COLUMN2 places quantity
        ' and amount headings. Columns 0 to 2 keep the default alignment.
        dg.Columns.Item(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns.Item(9).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        dg.Columns.Item(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns.Item(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns.Item(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns.Item(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns.Item(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns.Item(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns.Item(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns.Item(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns.Item(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Columns.Item(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' A cell's own style overrides the column default, so rows 0 and 2 are centred in every
        ' column, even in the right-aligned ones. These are the rows where MR_HSNGST2COLUMN2
        ' writes its captions.
        dg.Rows.Item(0).Cells.Item(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(0).Cells.Item(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' In row 1, only column 0 is centred. Columns 3 to 9 stay right-aligned.
        dg.Rows.Item(1).Cells.Item(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        dg.Rows.Item(2).Cells.Item(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(4).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(5).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(6).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(7).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(8).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows.Item(2).Cells.Item(9).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        ' From row 3 to the last grid row, only column 0 is centred. With three or fewer rows the
        ' loop body does not run.
        For k = 3 To dg.RowCount - 1
            dg.Rows.Item(k).Cells.Item(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        Next
        ' Because errors never leave the method early, this close is reached even when earlier
        ' steps failed.
        cn.Close()
        k = 0
    End Sub

End Module
