' Builds a GSTR-3 Crystal Reports preview for a user-chosen date range, and handles printing and
' display styling for the form's two output grids. The preview reloads tax plan tables into shared
' mdlGSTR fields. It then fills a sale table and a purchase table through the form's preparation
' methods and keeps independent copies of both. DataView row filters cut those copies into
' per-section tables, which are bound to the main report and its named subreports. Print preview
' picks the active grid, makes sure it has a current cell, and passes it to a print dialog
' routine, while paint and key handlers on dg colour cells and total rows according to the grid's
' Tag string.
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form

    Public Sub RG_Gstr3Preview()
        ' With On Error Resume Next, a failing step is skipped and execution carries on, so the
        ' viewer can still open with some tables unbound. Examples of such steps are the
        ' connection, the report file or a subreport name.
        On Error Resume Next
        Dim con As New OleDbConnection
        con.ConnectionString = mdlCommon.pmsConnectionString
        con.Open()

        Dim isCancelled As Boolean = False
        ' The dialog sets isCancelled by reference and leaves the chosen range in cdt1/cdt2. On
        ' cancel, the connection opened above is disposed before leaving.
        JK_ModCommonForAll.Sk_CallDateDialog(isCancelled)
        If isCancelled Then
            con.Dispose()
            Exit Sub
        End If

        ' The backslash makes the slash literal, so P_Dt1/P_Dt2 always read month/day/year
        ' whatever the culture's date separator is.
        JK_ModCommonForAll.P_Dt1 = Format(JK_ModCommonForAll.cdt1, "MM\/dd\/yyyy")
        JK_ModCommonForAll.P_Dt2 = Format(JK_ModCommonForAll.cdt2, "MM\/dd\/yyyy")

        ' These tables are reloaded into shared fields on every preview, before the sale and
        ' purchase preparation calls below.
        mdlGSTR.dtTaxPlan = mdlCommon.pmsFillTable("Select * from taxplan", con)
        mdlGSTR.dtTaxStructure = mdlCommon.pmsFillTable("select * from taxplanstructure", con)

        ' dtMain is shared and reused for both the sale and the purchase pass. It is emptied and
        ' replaced by a fresh table so that columns from an earlier run cannot collide with the
        ' ones created next.
        mdlGSTR.dtMain.Clear()
        mdlGSTR.dtMain.Columns.Clear()
        mdlGSTR.dtMain.Dispose()
        mdlGSTR.dtMain = New DataTable
        mdlGSTR.dtMain.TableName = "SaleTable"
        asCreateColumnForDetailsGSTR1(mdlGSTR.dtMain)
        asPrepairDataTableWithqueryGSTR1(mdlGSTR.dtMain, "ALL", JK_ModCommonForAll.cdt1, JK_ModCommonForAll.cdt2, con, 0)

        mdlGSTR.GSTR3_dt_Sale.Clear()
        mdlGSTR.GSTR3_dt_Sale.Columns.Clear()
        mdlGSTR.GSTR3_dt_Sale.Dispose()
        mdlGSTR.GSTR3_dt_Sale = New DataTable
        ' Only the Copy assignment stands. It gives a table with dtMain's schema and rows that
        ' does not depend on dtMain, so rebuilding dtMain for purchases below leaves the sale data
        ' intact.
        mdlGSTR.GSTR3_dt_Sale = mdlGSTR.dtMain.Clone()
        mdlGSTR.GSTR3_dt_Sale = mdlGSTR.dtMain.Copy()
        mdlGSTR.GSTR3_dt_Sale.TableName = "GSTR3_SALE"

        ' The DataSet is replaced so that it holds only the freshly copied sale table. A DataTable
        ' can belong to just one DataSet, and the new copy has none yet.
        mdlGSTR.dsGstr3.Clear()
        mdlGSTR.dsGstr3.Tables.Clear()
        mdlGSTR.dsGstr3.Dispose()
        mdlGSTR.dsGstr3 = New DataSet
        mdlGSTR.dsGstr3.Tables.Add(mdlGSTR.GSTR3_dt_Sale)

        mdlGSTR.dtMain.Clear()
        mdlGSTR.dtMain.Columns.Clear()
        mdlGSTR.dtMain.Dispose()
        mdlGSTR.dtMain = New DataTable
        mdlGSTR.dtMain.TableName = "PurchaseTable"
        asCreateColumnForDetailsGSTR2(mdlGSTR.dtMain)
        asPrepairDataTableWithqueryGSTR2(mdlGSTR.dtMain, "ALL", JK_ModCommonForAll.cdt1, JK_ModCommonForAll.cdt2, con, False)

        mdlGSTR.GSTR3_dt_Purchase.Clear()
        mdlGSTR.GSTR3_dt_Purchase.Columns.Clear()
        mdlGSTR.GSTR3_dt_Purchase.Dispose()
        mdlGSTR.GSTR3_dt_Purchase = New DataTable
        ' As with sales, the copy keeps the purchase rows once dtMain is discarded. Here the table
        ' is only used for filtering and is not put in a DataSet.
        mdlGSTR.GSTR3_dt_Purchase = mdlGSTR.dtMain.Clone()
        mdlGSTR.GSTR3_dt_Purchase = mdlGSTR.dtMain.Copy()
        mdlGSTR.GSTR3_dt_Purchase.TableName = "GSTR3_Purchase"

        Dim dsSection4 As New DataSet
        Dim dt4_1 As New DataTable
        ' Each section table comes from the shared DefaultView. ToTable builds a new table holding
        ' only the rows that match the current filter. Example: a SALE row with TAXPERCENT 18,
        ' OPERATOR 1, StateTaxAmount 0 and IntegratedTaxAmount 90 lands in 4_1 and 8A but not in
        ' 4_2.
        Dim dv As DataView = mdlGSTR.GSTR3_dt_Sale.DefaultView
        dv.RowFilter = "Documenttype='SALE' AND TAXPERCENT>0 AND OPERATOR=1 AND StateTaxAmount=0"
        dt4_1 = dv.ToTable()
        dt4_1.TableName = "GSTR3_4_1"
        dsSection4.Tables.Add(dt4_1)

        Dim dt4_2 As New DataTable
        ' DefaultView belongs to the table, so the filter is cleared before dv moves on. Otherwise
        ' the previous table's view would stay filtered.
        dv.RowFilter = ""
        dv = mdlGSTR.GSTR3_dt_Sale.DefaultView
        dv.RowFilter = "Documenttype='SALE' AND TAXPERCENT>0 AND OPERATOR=1 AND IntegratedTaxAmount=0"
        dt4_2 = dv.ToTable()
        dt4_2.TableName = "GSTR3_4_2"
        dsSection4.Tables.Add(dt4_2)

        Dim ds5I As New DataSet
        Dim dt5I As New DataTable
        dv.RowFilter = ""
        dv = mdlGSTR.GSTR3_dt_Purchase.DefaultView
        ' This filter uses the purchase table, limited to the three listed reverse document types.
        dv.RowFilter = "Documenttype IN ('PURREVERCE','VHRREVERCE','MJRNLREVERCE') AND TAXPERCENT>0 AND OPERATOR=1 AND StateTaxAmount=0"
        dt5I = dv.ToTable()
        dt5I.TableName = "GSTR3_5_I"
        ds5I.Tables.Add(dt5I)

        Dim ds5II As New DataSet
        Dim dt5II As New DataTable
        dv.RowFilter = ""
        dv = mdlGSTR.GSTR3_dt_Purchase.DefaultView
        ' This mirrors the 4_2 split: for the same reverse document types, it keeps the rows whose
        ' IntegratedTaxAmount is zero.
        dv.RowFilter = "Documenttype IN ('PURREVERCE','VHRREVERCE','MJRNLREVERCE') AND TAXPERCENT>0 AND OPERATOR=1 AND IntegratedTaxAmount=0"
        dt5II = dv.ToTable()
        dt5II.TableName = "GSTR3_5_II"
        ds5II.Tables.Add(dt5II)

        Dim ds8A As New DataSet
        Dim dt8A As New DataTable
        dv.RowFilter = ""
        dv = mdlGSTR.GSTR3_dt_Sale.DefaultView
        ' 8A drops the amount conditions. Every row in 4_1 or 4_2 also appears here, along with
        ' rows where both StateTaxAmount and IntegratedTaxAmount are non-zero.
        dv.RowFilter = "Documenttype='SALE' AND TAXPERCENT>0 AND OPERATOR=1"
        dt8A = dv.ToTable()
        dt8A.TableName = "dtGSTR3_8A"
        ds8A.Tables.Add(dt8A)

        Dim ds8B As New DataSet
        Dim dt8B As New DataTable
        dv.RowFilter = ""
        dv = mdlGSTR.GSTR3_dt_Purchase.DefaultView
        dv.RowFilter = "Documenttype IN ('PURREVERCE','VHRREVERCE','MJRNLREVERCE') AND TAXPERCENT>0 AND OPERATOR=1"
        dt8B = dv.ToTable()
        dt8B.TableName = "dtGSTR3_8B"
        ds8B.Tables.Add(dt8B)

        Dim ds8C As New DataSet
        Dim dt8C As New DataTable
        dv.RowFilter = ""
        dv = mdlGSTR.GSTR3_dt_Purchase.DefaultView
        ' 8C takes plain PUR documents rather than the reverse types used in 5 and 8B.
        dv.RowFilter = "Documenttype IN ('PUR') AND TAXPERCENT>0 AND OPERATOR=1"
        dt8C = dv.ToTable()
        dt8C.TableName = "dtGSTR3_8C"
        ds8C.Tables.Add(dt8C)

        mdlGSTR.dtCompany = New DataTable
        mdlGSTR.dtCompany.Rows.Clear()
        mdlGSTR.dtCompany.Columns.Clear()
        ' The filled table replaces the one created above. It is renamed "Company" so that the
        ' main report binding below can fetch it from dsSection4 by name.
        mdlGSTR.dtCompany = mdlCommon.pmsFillTable("Select * from company", con)
        mdlGSTR.dtCompany.TableName = "Company"
        dsSection4.Tables.Add(mdlGSTR.dtCompany)

        Dim rpt As New ReportDocument
        ' The report file is read from the application's startup folder.
        rpt.FileName = Application.StartupPath & "\GSTR-3.rpt"
        ' Main report tables are bound by position: index 0 to company data and index 1 to the
        ' full sale table. The order must match the table order inside the .rpt file.
        rpt.Database.Tables(0).SetDataSource(dsSection4.Tables("Company"))
        rpt.Database.Tables(1).SetDataSource(mdlGSTR.dsGstr3.Tables("GSTR3_SALE"))

        Dim subRpt4_1 As New ReportDocument
        ' Subreports are opened by the names stored in the .rpt file, so each string must match
        ' exactly. A mismatch fails silently under Resume Next.
        subRpt4_1 = rpt.OpenSubreport("SREPORT1")
        subRpt4_1.Database.Tables(0).SetDataSource(dsSection4.Tables("GSTR3_4_1"))

        Dim subRpt4_2 As New ReportDocument
        subRpt4_2 = rpt.OpenSubreport("REPORT2")
        subRpt4_2.Database.Tables(0).SetDataSource(dsSection4.Tables("GSTR3_4_2"))

        Dim subRpt5I As New ReportDocument
        subRpt5I = rpt.OpenSubreport("REPORT3")
        subRpt5I.Database.Tables(0).SetDataSource(ds5I.Tables("GSTR3_5_I"))

        Dim subRpt5II As New ReportDocument
        subRpt5II = rpt.OpenSubreport("SREPORT5II")
        subRpt5II.Database.Tables(0).SetDataSource(ds5II.Tables("GSTR3_5_II"))

        Dim subRpt8A As New ReportDocument
        subRpt8A = rpt.OpenSubreport("REPORT7")
        subRpt8A.Database.Tables(0).SetDataSource(ds8A.Tables("dtGSTR3_8A"))

        Dim subRpt8B As New ReportDocument
        subRpt8B = rpt.OpenSubreport("8B")
        subRpt8B.Database.Tables(0).SetDataSource(ds8B.Tables("dtGSTR3_8B"))

        Dim subRpt8C As New ReportDocument
        subRpt8C = rpt.OpenSubreport("8C")
        subRpt8C.Database.Tables(0).SetDataSource(ds8C.Tables("dtGSTR3_8C"))

        ' Refresh and VerifyDatabase run only after every data source is pushed, so the report and
        ' all subreports see the bound tables.
        rpt.Refresh()
        rpt.VerifyDatabase()
        ' CStr formats the range's end date with the machine's date settings for the report title.
        rpt.SummaryInfo.ReportTitle = CStr(JK_ModCommonForAll.cdt2)

        ' The default form instance is shown modally. The report and connection are released only
        ' after the user closes the viewer.
        Dim frmViewer As pmsReportViewer = My.Forms.pmsReportViewer
        frmViewer.CrystalReportViewer1.ReportSource = rpt
        frmViewer.CrystalReportViewer1.Zoom(75)
        frmViewer.ShowDialog()
        frmViewer = Nothing
        rpt.Close()
        rpt.Dispose()
        con.Dispose()
    End Sub

    Public Sub RG_Gstr4Preview()

    End Sub

    Private Sub InOutSummaryToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub GenerateExcelOfflilne3BToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub GenerateGSTR2OfflineUtilityToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub TestToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub GSTR4ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub

    Private Sub GRAPHDEMOToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Delegates entirely to RG_DMWGraphReport.
        RG_DMWGraphReport()

    End Sub

    Private Sub GRAPHDEMO2ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Each click opens a new, non-modal ChartForm.
        Dim fobj As New ChartForm
        fobj.Show()

    End Sub

    Private Sub DASBOARDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub HSNSUMMARYToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub HSNBILLWISEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub GenerateExcelForOfflineUtilityToolStripMenuItem_Click(sender As Object, e As EventArgs)


    End Sub

    Private Sub btnPrintPreView_Click(sender As Object, e As EventArgs) Handles btnPrintPreView.Click
        Dim printGrid As DataGridView

        On Error Resume Next

        printGrid = GetActiveOutputGrid()

        ' The guard runs before anything touches CurrentRow, so an empty or missing grid ends with
        ' a message instead of an error.
        If printGrid Is Nothing OrElse printGrid.Rows.Count = 0 OrElse printGrid.ColumnCount = 0 Then
            MessageBox.Show(Me, "No data is available to print or preview.", "Print/Preview", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' CurrentRow is Nothing when there is no current cell, and then CurrentRow.Index on the
        ' next call could not be read.
        EnsureCurrentCell(printGrid)


        Dim selectedSheetName As String = lblGSTR.Text
        ' The current row index, the selected row count and the label text serve as the sheet
        ' name. The remaining arguments are passed as Nothing, zeros and an empty string.
        dorlelioPrintDailog_NET(Me, printGrid.CurrentRow.Index, printGrid.SelectedRows.Count, printGrid, Nothing, 0, 0, "", selectedSheetName)

    End Sub

    ''' <summary>
    ''' A focused grid wins first, dg1 before dg. Otherwise a visible dg with rows is preferred over
    ''' dg1. Example: both visible with rows and neither focused returns dg.
    ''' </summary>
    Private Function GetActiveOutputGrid() As DataGridView
        If dg1.Focused AndAlso dg1.Visible AndAlso dg1.Rows.Count > 0 Then
            Return dg1
        End If

        If dg.Focused AndAlso dg.Visible AndAlso dg.Rows.Count > 0 Then
            Return dg
        End If

        If dg.Visible AndAlso dg.Rows.Count > 0 Then
            Return dg
        End If

        If dg1.Visible AndAlso dg1.Rows.Count > 0 Then
            Return dg1
        End If

        Return Nothing
    End Function

    Private Sub EnsureCurrentCell(targetGrid As DataGridView)
        If targetGrid Is Nothing OrElse targetGrid.Rows.Count = 0 OrElse targetGrid.ColumnCount = 0 Then
            Exit Sub
        End If

        ' Defaults to the top-left cell, so later code that reads CurrentRow always has a row.
        If targetGrid.CurrentCell Is Nothing Then
            targetGrid.CurrentCell = targetGrid.Rows(0).Cells(0)
        End If
    End Sub

    ''' <summary>
    ''' dg1 always maps to a fixed name. Other grids use the label text unless it is blank or
    ''' whitespace, and otherwise fall back to "Sheet1".
    ''' </summary>
    Private Function GetExportSheetName(targetGrid As DataGridView) As String
        If targetGrid Is dg1 Then
            Return "Advance Tax Details"
        End If

        If Not String.IsNullOrWhiteSpace(lblSheetName.Text) Then
            Return lblSheetName.Text
        End If

        Return "Sheet1"
    End Function


    Private Sub dg_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dg.CellContentClick

    End Sub

    Private Sub dg_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles dg.KeyPress

    End Sub

    ''' <summary>
    ''' Enter toggles the current cell between red and white, and Space toggles it between magenta
    ''' and white. SuppressKeyPress stops the grid's own Enter move-down. A red cell given Space
    ''' turns magenta, not white, because each key only checks its own colour.
    ''' </summary>
    Private Sub dg_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dg.KeyDown
        On Error Resume Next
        If e.KeyCode = Keys.Return Then

            Dim r As DataGridViewCell = dg.CurrentCell
            e.SuppressKeyPress = True

            Dim mCol As Integer = dg.CurrentCell.ColumnIndex
            Dim mRow As Object = dg.CurrentRow.Index

            If dg.CurrentCell.Style.BackColor = Color.Red Then

                ' This addresses the current cell by its column and row index, so it resets that
                ' same cell to white.
                dg.Item(mCol, CInt(mRow)).Style.BackColor = Color.White

            Else

                dg.CurrentCell.Style.BackColor = Color.Red

            End If


        ElseIf e.KeyCode = Keys.Space Then

            e.SuppressKeyPress = True

            Dim mCol As Integer = dg.CurrentCell.ColumnIndex
            Dim mRow As Object = dg.CurrentRow.Index

            If dg.CurrentCell.Style.BackColor = Color.Magenta Then

                dg.Item(mCol, CInt(mRow)).Style.BackColor = Color.White

            Else

                dg.CurrentCell.Style.BackColor = Color.Magenta

            End If

        End If
    End Sub

    Private Sub dg_RowPrePaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowPrePaintEventArgs) Handles dg.RowPrePaint

        ' The Tag selects which column is searched for "TOTAL". Contains is case-sensitive, so
        ' "Total" would not be matched.
        If dg.Tag = "HSNSMRYOUT" Then

            If dg.Item(0, e.RowIndex).Value.ToString.Contains("TOTAL") Then

                dg.Rows(e.RowIndex).DefaultCellStyle.Font = New Font("arial", 9, FontStyle.Bold)
                dg.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.Yellow

            End If
        End If

        If dg.Tag = "HSNBCPYOUT" Then

            ' In this layout the total marker sits in column 5. Cells 0 to 4 are forced back to
            ' white, so only the columns from the marker onward show yellow.
            If dg.Item(5, e.RowIndex).Value.ToString.Contains("TOTAL") Then

                dg.Rows(e.RowIndex).DefaultCellStyle.Font = New Font("arial", 9, FontStyle.Bold)
                dg.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.Yellow
                dg.Rows(e.RowIndex).Cells(0).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(1).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(2).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(3).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(4).Style.BackColor = Color.White
            End If
        End If

        If dg.Tag = "HSNSMRYIN" Then

            If dg.Item(0, e.RowIndex).Value.ToString.Contains("TOTAL") Then

                dg.Rows(e.RowIndex).DefaultCellStyle.Font = New Font("arial", 9, FontStyle.Bold)
                dg.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.Yellow

            End If

        End If

        If dg.Tag = "HSNBCPYIN" Then

            ' Same idea with the marker in column 7, so cells 0 to 6 stay white.
            If dg.Item(7, e.RowIndex).Value.ToString.Contains("TOTAL") Then

                dg.Rows(e.RowIndex).DefaultCellStyle.Font = New Font("arial", 9, FontStyle.Bold)
                dg.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.Yellow
                dg.Rows(e.RowIndex).Cells(0).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(1).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(2).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(3).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(4).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(5).Style.BackColor = Color.White
                dg.Rows(e.RowIndex).Cells(6).Style.BackColor = Color.White

            End If


        End If
    End Sub

    ''' <summary>
    ''' This runs for each formatted cell, so the header rewrite repeats. After the first pass
    ''' nothing is left to replace. Example: a header "PMSRate@5" becomes "Rate.5".
    ''' </summary>
    Private Sub dg_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles dg.CellFormatting

        If dg.Tag = "HSNSMRYOUT" Then
            dg.Columns(e.ColumnIndex).HeaderText = dg.Columns(e.ColumnIndex).HeaderText.ToString.Replace("PMS", "").Replace("@", ".")
        End If
        If dg.Tag = "HSNBCPYOUT" Then
            dg.Columns(e.ColumnIndex).HeaderText = dg.Columns(e.ColumnIndex).HeaderText.ToString.Replace("PMS", "").Replace("@", ".")
        End If
        If dg.Tag = "HSNSMRYIN" Then
            dg.Columns(e.ColumnIndex).HeaderText = dg.Columns(e.ColumnIndex).HeaderText.ToString.Replace("PMS", "").Replace("@", ".")
        End If
        If dg.Tag = "HSNBCPYIN" Then
            dg.Columns(e.ColumnIndex).HeaderText = dg.Columns(e.ColumnIndex).HeaderText.ToString.Replace("PMS", "").Replace("@", ".")
        End If

    End Sub

End Class
