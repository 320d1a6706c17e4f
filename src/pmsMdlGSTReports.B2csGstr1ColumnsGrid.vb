' Builds a B2CS summary grid for a GSTR-1 style report. MR_B2CSGST opens a database connection and
' takes the year range from the first row of the company table. Shared GSTR3 helpers then build
' and fill a table named SaleTable, which is bound to the supplied DataGridView with header text,
' widths, alignment and wrapping. The two private helpers lay out a separate seven-column table
' with three caption rows. Every procedure uses On Error Resume Next, so a failing statement is
' skipped and the rest still runs.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Adds seven Object-typed columns. The first column's name is the section title and A1 to A6
    ''' are placeholder names, so the visible captions come from row data written by MR_B2CSCOLUMN2.
    ''' </summary>
    Private Sub MR_B2CSCOLUMN1(dtAdv As DataTable)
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
    ''' Expects the seven columns from MR_B2CSCOLUMN1 to exist already. It appends three rows and
    ''' writes captions by column index 0 to 6, so a missing column makes that assignment fail
    ''' silently.
    ''' </summary>
    Private Sub MR_B2CSCOLUMN2(dtAdv As DataTable)
        On Error Resume Next
        Dim drAdv As DataRow

        Dim Rc As Integer = 0
        ' Runs exactly three times: Rc goes 1, 2, 3 and the loop exits at 3, creating rows 0, 1
        ' and 2.
        Do
            drAdv = dtAdv.NewRow
            dtAdv.Rows.Add(drAdv)
            Rc += 1
            If Rc = 3 Then
                Exit Do
            End If
        Loop


        ' Row 0 gets total captions only above Taxable Value and Cess Amount (columns 4 and 5),
        ' row 1 is an all-blank spacer, and row 2 holds the seven column titles.
        For Cnt As Integer = 0 To 2
            If Cnt = 2 Then
                dtAdv.Rows(Cnt).Item(0) = "Type"
                dtAdv.Rows(Cnt).Item(1) = "Place Of Supply"
                dtAdv.Rows(Cnt).Item(2) = "Applicable % of Tax Rate"
                dtAdv.Rows(Cnt).Item(3) = "Rate"
                dtAdv.Rows(Cnt).Item(4) = "Taxable Value"
                dtAdv.Rows(Cnt).Item(5) = "Cess Amount"
                dtAdv.Rows(Cnt).Item(6) = "E-Commerce GSTIN"
            Else
                If Cnt = 0 Then
                    dtAdv.Rows(Cnt).Item(0) = ""
                    dtAdv.Rows(Cnt).Item(1) = ""
                    dtAdv.Rows(Cnt).Item(2) = ""
                    dtAdv.Rows(Cnt).Item(3) = ""
                    dtAdv.Rows(Cnt).Item(4) = "Total Taxable  Value"
                    dtAdv.Rows(Cnt).Item(5) = "Total Cess"
                    dtAdv.Rows(Cnt).Item(6) = ""
                Else
                    dtAdv.Rows(Cnt).Item(0) = ""
                    dtAdv.Rows(Cnt).Item(1) = ""
                    dtAdv.Rows(Cnt).Item(2) = ""
                    dtAdv.Rows(Cnt).Item(3) = ""
                    dtAdv.Rows(Cnt).Item(4) = ""
                    dtAdv.Rows(Cnt).Item(5) = ""
                    dtAdv.Rows(Cnt).Item(6) = ""
                End If
            End If
        Next Cnt
        drAdv = Nothing

    End Sub

    ''' <summary>
    ''' src chooses the Boolean passed to MR_PrepairDataTableWithqueryGSTR3: 0 sends True and any
    ''' other value sends False. The remaining flags are forwarded unchanged.
    ''' </summary>
    Public Sub MR_B2CSGST(dg As DataGridView, prjname As String, Optional src As Integer = 0, Optional b2cscdnr As Boolean = False, Optional ExNilAll As Boolean = False, Optional ExNilHsn As Boolean = False, Optional ExAll As Boolean = False, Optional ExHsn As Boolean = False, Optional NilAll As Boolean = False, Optional NilHsn As Boolean = False, Optional NonGstAll As Boolean = False, Optional NonGstHsn As Boolean = False, Optional NonOpt As Boolean = False)
        On Error Resume Next
        Dim cnGSTR3B As New OleDbConnection
        mdlCommon.pmsOpenConnection(cnGSTR3B)
        Dim dtCommon As New DataTable
        Dim dtCredit As New DataTable
        Dim dtCredits As New DataTable
        Dim dtAdv As New DataTable
        dtCommon = New DataTable
        dtCredit = New DataTable
        dtCredits = New DataTable
        dtAdv = New DataTable
        dtAdv.Rows.Clear()
        dtAdv.Columns.Clear()
        ' Replaces dtAdv with the company table, and only yearfrom and yearto of its first row are
        ' read below. If the table has no rows, the fill statement errors and is skipped, which
        ' leaves dt without filled data.
        dtAdv = mdlCommon.pmsFillTable("Select * from company", cnGSTR3B)
        'Adding Because B2cs Repet in Gstr1 Crdit Note Data Not Added 
        Dim dt As New DataTable
        dt.Clear()
        dt.Columns.Clear()
        dt = New DataTable
        dt.TableName = "SaleTable"
        ' Runs on the same open connection before the SaleTable columns are created and filled.
        pmsLoadGrossGSTR1(cnGSTR3B)
        MR_CreateColumnForAdvanceDetailsGSTR33(dt)
        MR_CreateColumnForAdvanceDetailsGSTR3(dt)

        If src = 0 Then
            MR_PrepairDataTableWithqueryGSTR3(dt, CDate(dtAdv.Rows(0).Item("yearfrom")), CDate(dtAdv.Rows(0).Item("yearto")), prjname, cnGSTR3B, True, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        Else
            MR_PrepairDataTableWithqueryGSTR3(dt, CDate(dtAdv.Rows(0).Item("yearfrom")), CDate(dtAdv.Rows(0).Item("yearto")), prjname, cnGSTR3B, False, b2cscdnr, ExNilAll, ExNilHsn, ExAll, ExHsn, NilAll, NilHsn, NonGstAll, NonGstHsn, NonOpt)
        End If

        ' The grid must be unbound first because a bound DataGridView refuses Rows.Clear. Clearing
        ' the columns lets the grid regenerate them from dt when it is rebound.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dt
        ' Column 0 keeps its generated header, while columns 1 to 6 get empty headers. The indexes
        ' here assume at least seven columns and three rows, and any absent index is skipped.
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

        ' Only rows 0 and 2 are centred cell by cell, so row 1 keeps the column default alignment.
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
        ' Wrapping plus a 30-pixel height lets text in row 2, column 2 span two lines inside its
        ' 70-pixel column.
        dg.Rows(2).Cells(2).Style.WrapMode = DataGridViewTriState.True
        dg.Rows(2).Height = 30
        ' Because errors are resumed, this Close still runs even when earlier steps failed.
        cnGSTR3B.Close()
    End Sub
End Module
