' Builds an HSN-wise summary table and shows it in a grid, with the date range taken from the
' first row of the company table. MR_HSNWISE fills the nine-column table. It also returns a
' comma-separated list of row indexes through s11. Once the grid is bound, the first two cells of
' each listed row are coloured yellow. The connection opened at the start is shared with
' MR_HSNWISE and closed at the end.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports System.Web

Partial Module pmsMdlGSTReports

    
    Public Sub MR_HSNSUMMARY_30318(ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal src As Integer = 0)
        ' Any failing statement is skipped and execution carries on with the next one, so a bad
        ' row index or an empty company table does not stop the method.
        On Error Resume Next
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dtTmp As New DataTable
        Dim j As Integer
        Dim k As Integer
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        dt = New DataTable
        dt1 = New DataTable
        dt2 = New DataTable
        dtTmp = New DataTable
        dtTmp.Rows.Clear()
        dtTmp.Columns.Clear()
        ' Only the first company row is read, and its yearfrom and yearto give the range passed to
        ' MR_HSNWISE.
        dtTmp = pmsFillTable("Select * from company", cn)
        Dim dt3 As New DataTable
        dt3.Clear()
        dt3.Columns.Clear()
        dt3 = New DataTable
        dt3.TableName = "SaleTable"
        Dim s11 As String
        Dim arr11(500) As String
        ' The widths and alignments below address these nine columns by index 0 to 8, so adding or
        ' reordering columns shifts that formatting.
        dt3.Columns.Add(New DataColumn("HSN/RATE/DATE", GetType(Object)))
        dt3.Columns.Add(New DataColumn("INV NO/TAXPER", GetType(Object)))
        dt3.Columns.Add(New DataColumn("PARTY", GetType(Object)))
        dt3.Columns.Add(New DataColumn("QTY", GetType(Object)))
        dt3.Columns.Add(New DataColumn("TAXABLE", GetType(Object)))
        dt3.Columns.Add(New DataColumn("IGST", GetType(Object)))
        dt3.Columns.Add(New DataColumn("CGST", GetType(Object)))
        dt3.Columns.Add(New DataColumn("SGST", GetType(Object)))
        dt3.Columns.Add(New DataColumn("CESS", GetType(Object)))

        ' When src is 0, True is passed as the final argument; any other src passes False.
        If src = 0 Then
            MR_HSNWISE(dt3, CDate(dtTmp.Rows(0).Item("yearfrom")), CDate(dtTmp.Rows(0).Item("yearto")), cn, s11, lbl, True)
        Else
            MR_HSNWISE(dt3, CDate(dtTmp.Rows(0).Item("yearfrom")), CDate(dtTmp.Rows(0).Item("yearto")), cn, s11, lbl, False)
        End If
        ' For example, s11 = "0,5,9" gives arr11 = {"0","5","9"} with UBound 2.
        arr11 = Split(s11, ",")
        ' The grid's DataSource is removed first, since rows cannot be cleared directly while the
        ' grid is data-bound.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dt3
        dg.Columns(0).Width = 140
        dg.Columns(1).Width = 180
        dg.Columns(2).Width = 220
        dg.Columns(3).Width = 70
        dg.Columns(4).Width = 100
        dg.Columns(5).Width = 100
        dg.Columns(6).Width = 100

        dg.Columns(7).Width = 100
        dg.Columns(8).Width = 100

        dg.Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(4).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(5).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg.Columns(8).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        j = 0

        ' j and k advance together over arr11. With "0,5,9", rows 0, 5 and 9 are coloured, then
        ' the loop exits once j reaches UBound.
        If dg.RowCount > 2 Then
            k = 0
            Do While Not j > UBound(arr11)
                dg.Rows(CInt(arr11(k))).Cells(0).Style.BackColor = Color.Yellow
                dg.Rows(CInt(arr11(k))).Cells(1).Style.BackColor = Color.Yellow
                If j < UBound(arr11) Then
                    j += 1 : k += 1
                Else
                    Exit Do
                End If
            Loop
        End If
        ' This closes the connection opened by pmsOpenConnection, after MR_HSNWISE has finished
        ' using it.
        cn.Close()

        j = 0 : k = 0
    End Sub

    
End Module
