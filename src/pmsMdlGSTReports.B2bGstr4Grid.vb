' Loads a sale table for the company's financial year and binds it to a DataGridView, then lays
' the grid out. MR_PGST4 opens a connection and reads the company row for its year range. It
' builds the table's columns with two helper calls, fills it through
' MR_PrepairDataTableWithqueryPGSTR4, and binds it to the grid. It then sets the header text,
' widths and alignments of 18 columns and of the first three rows before closing the connection.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.VisualBasic.PowerPacks
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' The company's yearfrom and yearto bound the data. The ByRef dtmain2 and the flag are handed
    ''' unchanged to the fill routine, so whatever it does to dtmain2 reaches the caller.
    ''' </summary>
    Public Sub MR_PGST4(ByVal dg As DataGridView, ByVal prjname As String, Optional ByVal src As Integer = 0, Optional ByVal ssno1 As Integer = 0, Optional ByVal ssno2 As Integer = 0, Optional ByVal ssno3 As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional ByVal flag As Boolean = False)

        ' Errors do not stop the routine. Each failing statement is skipped and execution moves to
        ' the next one. A missing company row, fewer than 18 columns or fewer than 3 rows
        ' therefore leaves part of the grid unformatted instead of raising an error. An error
        ' while loading the data is reported to the user.
        On Error Resume Next
        Dim rsview As New DataTable
        Dim tempTable As New DataTable
        Dim dtair As New DataTable
        Dim rsCompany As New DataTable
        Dim conntemp As New OleDbConnection

        pmsOpenConnection(conntemp)
        rsview = New DataTable
        tempTable = New DataTable
        dtair = New DataTable
        rsCompany = New DataTable
        rsCompany.Rows.Clear()
        rsCompany.Columns.Clear()

        ' Only row 0 of the company table is read below. If the table is empty, Rows(0) throws and
        ' the whole fill statement is skipped, leaving dtsale with columns but no rows.
        rsCompany = pmsFillTable("Select * from company", conntemp)

        Dim dtsale As New DataTable
        dtsale.Clear()
        dtsale.Columns.Clear()
        dtsale = New DataTable
        dtsale.TableName = "SaleTable"

        ' The order of these two calls fixes the column order in dtsale, and the grid indexes 0 to
        ' 17 used below depend on that order.
        MR_CreateColumnForAdvanceDetailsPGSTR44(dtsale)
        MR_CreateColumnForAdvanceDetailsPGSTR4(dtsale)

        ' Only src = 0 passes True to the fill routine; any other value, such as 1 or -1, passes
        ' False.
        If src = 0 Then
            MR_PrepairDataTableWithqueryPGSTR4(dtsale, CDate(rsCompany.Rows(0).Item("yearfrom")), CDate(rsCompany.Rows(0).Item("yearto")), prjname, conntemp, True, ssno1, ssno2, ssno3, dtmain2, flag)
        Else
            MR_PrepairDataTableWithqueryPGSTR4(dtsale, CDate(rsCompany.Rows(0).Item("yearfrom")), CDate(rsCompany.Rows(0).Item("yearto")), prjname, conntemp, False, ssno1, ssno2, ssno3, dtmain2, flag)
        End If
        ' Err still holds the last error raised by any earlier statement, such as opening the
        ' connection, reading the company table or filling. That error is shown once and cleared,
        ' and errors raised after this point are not reported.
        If Err.Number <> 0 Then
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
            Err.Clear()
        End If

        ' DataSource is released first because a data-bound grid does not allow its rows to be
        ' cleared directly.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        ' Binding creates one grid column per dtsale column in table order, so the formatting
        ' below assumes at least 18 columns.
        dg.DataSource = dtsale


        ' Columns 1 to 17 get empty headers, while column 0 keeps its generated header.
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

        ' Columns 3, 8 to 11 and 14 to 17 are right-aligned, and columns 5 and 12 are centred.
        ' Columns 0, 1, 2, 4, 6, 7 and 13 keep the grid's default alignment.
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

        ' A cell style overrides its column's default, so row 0 cell 3 is centred even though
        ' column 3 is right-aligned. Cells 11 to 17 of row 0 keep their column alignment.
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

        ' In row 1 only cells 0 and 1 are centred, and its other cells follow their column
        ' settings.
        dg.Rows(1).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
        dg.Rows(1).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter

        ' Row 2 is centred over the same cells 0 to 10 as row 0. Rows after index 2 get no
        ' cell-level alignment.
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

        ' Because errors resume at the next statement, this close is still reached after a failed
        ' load or a failed formatting step.
        conntemp.Close()

    End Sub

End Module
