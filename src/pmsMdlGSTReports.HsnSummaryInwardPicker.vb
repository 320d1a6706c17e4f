' Gathers options for a purchase HSN summary through two passes of the shared picker form
' JK_FrmCusparty, then runs MR_HSNSUMMARYIN. Each pass fills the form with JK_LoadCusparty. The
' column-0 checkbox states in its grids are then read into an integer mode and boolean flags
' before the form is closed. One OleDb connection is passed to both picker calls and the report,
' and it is closed on cancel and after the report runs.
Imports brimeRa.JK_ModCommonForAll
Imports brimeRa.pmsMdlGSTReportForTwo
Imports brimeRa.pmsMdlGSTReports2
Imports brimeRa.pmsMdlGSTReports3
Imports brimeRa.pmsMdlGSTReports4
Imports brimeRa.pmsMdlGSTReports5
Imports brimeRa.pmsMdlGSTReports6
Imports brimeRa.pmsMdlGSTReports7
Imports brimeRa.pmsMdlGSTReports8

Partial Module pmsMdlGSTReports

    Public Sub MR_HSNSUMMARYIN_MAIN(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)

        ' Any runtime error, such as indexing a grid row that does not exist, is skipped and
        ' execution continues with the next statement.
        On Error Resume Next
        Dim cn3 As New OleDb.OleDbConnection

        pmsOpenConnection(cn3)

        Dim dt6, dt7, dt31, dt2 As New DataTable
        Dim srno, incldnilr, OptVal As Integer
        Dim FDel5, FDel6, FDel7, FDel8, FDel1, FDel2, FDel3, FDel4 As String
        Dim IncldDebitnot, Inclbasic, IncludeCDN, IncludeISD, CFCheck, deemedrptCheck, CFltr As Boolean
        IncldDebitnot = False : Inclbasic = False : IncludeCDN = False : IncludeISD = False : CFCheck = False : deemedrptCheck = False : CFltr = False

        dt6 = New DataTable
        dt7 = New DataTable
        dt31 = New DataTable
        dt2 = New DataTable

        dt2.Rows.Clear()
        dt2.Columns.Clear()
        dt2 = pmsFillTable("Select * from company", cn3)

        Dim dt3 As New DataTable
        dt3.Clear()
        dt3.Columns.Clear()

        dt3 = New DataTable
        dt3.TableName = "SaleTable"
        srno = 1
        FDel1 = "|SL|PURCHASE,TRANSFERIN"
        FDel2 = "Select All"
        FDel3 = "1000" : FDel4 = "1"
        JK_LoadCusparty(FDel1, 1, FDel2, FDel3, FDel4, 1, cn3, 0, "", "", "|SL|Rec Date,Inv Date", 1, "Select:", "600", "1", 2, cn3, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
        ' Cancelling the picker sets JK_Close, so the connection is closed and no report runs.
        If JK_FrmCusparty.JK_Close = True Then cn3.Close() : Exit Sub
        ' Row choices map to srno: rows 0 and 1 both checked give 3, row 0 alone gives 1, and row
        ' 1 alone gives 2. With neither checked, srno keeps its initial 1.
        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
            srno = 3
        ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
            srno = 1
        ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
            srno = 2
        End If

        If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then CFltr = True

        ' The form is closed before the second JK_LoadCusparty call reuses it.
        JK_FrmCusparty.Close()

        FDel1 = "Include Exempted,Include Nilrated,Include Non-Gst"
        FDel2 = "Select All"
        FDel3 = "1000" : FDel4 = "1"
        FDel5 = "|SL|Less All UnRegister Debit From HSN" : FDel6 = "Select All" : FDel7 = "600" : FDel8 = "1"
        ' In the second pass, row 0 of grid 1 and rows 0 to 2 of grid 3 are read back below by
        ' index.
        JK_LoadCusparty(FDel5, 1, FDel6, FDel7, FDel8, 2, cn3, 1, "", "", "", 0, "", "", "", 0, Nothing, FDel1, 1, FDel2, FDel3, FDel4, 2, cn3, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
        If JK_FrmCusparty.JK_Close = True Then cn3.Close() : Exit Sub
        ' IncldDebitnot is set whenever this pass is not cancelled, whatever was checked.
        IncldDebitnot = True

        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then Inclbasic = True : deemedrptCheck = True
        If JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True Then IncludeCDN = True
        If JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then IncludeISD = True
        If JK_FrmCusparty.DataGridView3.Rows(2).Cells(0).Value = True Then CFCheck = True

        JK_FrmCusparty.Close()

        ' The title shows JK_ModCommonForAll.cdt1 and cdt2, not the FromDate and ToDate passed to
        ' the report.
        lbl.Text = "PURCHASE HSN SUMMARY REPORT [" & Format(JK_ModCommonForAll.cdt1, "dd/MM/yyyy") & " To " & Format(JK_ModCommonForAll.cdt2, "dd/MM/yyyy") & "]"
        ' dt3 is a fresh empty table named SaleTable, and the two literal True arguments are
        ' fixed.
        MR_HSNSUMMARYIN(frm1, dt3, dg, FromDate, ToDate, srno, cn3, IncludeCDN, IncludeISD, CFCheck, CFltr, True, IncldDebitnot, Inclbasic, True)
        cn3.Close()

    End Sub

End Module
