' Builds the data behind the GST return screens: a one-row header of firm details and sale
' turnover figures, GSTR-1 section data picked from a menu, an Excel export of the grid under a
' context menu, and a GSTR-2 print preview in Crystal Reports. The Tag values of btnCRReport and
' btnSync carry the state between handlers: the GSTR-1 menu handler sets them to "GSTR1", the
' B2B-style handlers clear them, and btnCRReport_Click picks its printing path from that tag. The
' GSTR-2 preview filters the shared dtMain and dtAdvancePayment tables through their DefaultView,
' so each filter is set, copied out and cleared in turn. Most routines run under On Error Resume
' Next, so a failing step is passed over and the action goes on.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports System.IO
Imports CrystalDecisions.Shared
Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the one-row "Header" table: firm details from dtCompany, sale totals from the
    ''' database file of the highest-numbered company in companylist, and sale totals of the
    ''' quarter before the chosen period from the current database. With On Error Resume Next, a
    ''' failing statement is skipped, so that field keeps DBNull or the previous value.
    ''' </summary>
    Private Sub pmsLoadGrossGSTR2(ByVal asCon As OleDbConnection)
        On Error Resume Next
        Dim lsQuery As String = ""
        ' A new DataTable on each call means the header never keeps rows or columns from an
        ' earlier run.
        dtHeader = New DataTable
        dtHeader.Rows.Clear()
        dtHeader.Columns.Clear()
        dtHeader.TableName = "Header"
        dtHeader.Columns.Add(New DataColumn("FirmName", GetType(System.String)))
        dtHeader.Columns.Add(New DataColumn("GSTIN", GetType(System.String)))
        dtHeader.Columns.Add(New DataColumn("RegisteredPerson", GetType(System.String)))
        dtHeader.Columns.Add(New DataColumn("ReturnPeriodFrom", GetType(System.DateTime)))
        dtHeader.Columns.Add(New DataColumn("ReturnPeriodTo", GetType(System.DateTime)))
        ' Values are written below by column position, not by name, so adding or reordering
        ' columns changes which figure lands in which field; positions 8 and 12 are not written in
        ' this method and stay DBNull.
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross-CreditGross", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross-SaleDiscount", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross-(Disc+Tax)", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross-CreditGross", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross-SaleDiscount", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross-(Disc+Tax)", GetType(System.Double)))

        Dim lnValue As Double = 0
        Dim lnc As Integer = 0
        Dim lrNewHExcell As DataRow = dtHeader.NewRow()
        ' The row is added before it is filled, so the table holds it even if a later assignment
        ' fails and is skipped.
        dtHeader.Rows.Add(lrNewHExcell)
        Dim ldtServerLast As New DataTable
        ' Only the first row of dtCompany is read, so it must already hold at least one row.
        lrNewHExcell(0) = dtCompany.Rows(0)("name")
        lrNewHExcell(1) = dtCompany.Rows(0)("bstno")
        lrNewHExcell(2) = dtCompany.Rows(0)("authorisedPerson")
        lrNewHExcell(3) = DBNull.Value
        lrNewHExcell(4) = DBNull.Value

        Dim lsPMSNew As String = ""

        ' Sorting by companyno descending puts the highest-numbered company in row 0, the only row
        ' used.
        lsQuery = "Select * from companylist order by companyno desc"
        ldtServerLast = pmsFillTable(lsQuery, asCon)
        Dim lsLDName As String = ""
        Dim ldtLast As New DataTable
        If ldtServerLast.Rows.Count > 0 Then
            lsLDName = ldtServerLast.Rows(0)("datafile")
            lsPMSNew = pmsConnectionString
            ' DataSource is the path of the current database file; its parent folder is taken as
            ' the folder for the other company's file. For example, a DataSource of
            ' C:\Data\Co2.mdb with datafile Co5 gives C:\Data\Co5.mdb.
            Dim lsURL As String = asCon.DataSource
            Dim dr As New DirectoryInfo(lsURL)
            Dim lsDBLast As String = ""
            lsDBLast = dr.Parent.FullName & Path.DirectorySeparatorChar
            lsDBLast = lsDBLast & lsLDName & ".mdb"
            If File.Exists(lsDBLast) Then
                lsPMSNew = pmsConnectionString
                ' The other company's connection string is made by swapping the current file path
                ' inside pmsConnectionString, so this works only when that string contains the
                ' DataSource text exactly.
                lsPMSNew = lsPMSNew.Replace(lsURL, lsDBLast)
                Dim cnSLast As New OleDbConnection
                cnSLast.ConnectionString = lsPMSNew
                cnSLast.Open()
                lsQuery = "select sum(gross) as tot from sale"
                ldtLast = pmsFillTable(lsQuery, cnSLast)
                pmsCloseConnection(cnSLast)
                If ldtLast.Rows.Count > 0 Then
                    ' If the sale table has no rows, the Access SUM returns Null, this assignment
                    ' fails and is skipped, and position 5 stays DBNull.
                    lnValue = ldtLast.Rows(0)("tot")
                    lrNewHExcell(5) = lnValue
                End If
                lnValue = 0

                ' Each side of the UNION is tagged 1 for sale and 2 for credit, so the loop adds
                ' sales and subtracts credits; with sales of 1000 and credits of 150 the field
                ' gets 850.
                lsQuery = "select 1 as tp, sum(gross) as tot from sale union select 2 as tp, sum(gross) as tot from credit"
                ldtLast = pmsFillTable(lsQuery, cnSLast)
                pmsCloseConnection(cnSLast)
                For lnc = 0 To ldtLast.Rows.Count - 1
                    If ldtLast.Rows(lnc)("tp") = 1 Then
                        lnValue = lnValue + ldtLast.Rows(lnc)("tot")
                    Else
                        lnValue = lnValue - ldtLast.Rows(lnc)("tot")
                    End If
                Next
                lrNewHExcell(6) = lnValue
                lnValue = 0
                ' Gross less product-wise discount over the whole sale table, with no date limit,
                ' written to position 7.
                lsQuery = "select sum(gross)-sum(prodwisediscount) as tot from sale"
                ldtLast = pmsFillTable(lsQuery, cnSLast)
                pmsCloseConnection(cnSLast)
                If ldtLast.Rows.Count > 0 Then
                    lnValue = ldtLast.Rows(0)("tot")
                End If
                lrNewHExcell(7) = lnValue
                lnValue = 0
            End If
        End If

        Dim ldtCurr As New DataTable
        ' The previous-quarter figures cover the quarter before the one the chosen period (cdt1)
        ' starts in, from ldZQtrFrom to its last day ldZCurQtr1.
        Dim ldZCurQtr1 As Date = DateSerial(cdt1.Year, ((cdt1.Month - 1) \ 3) * 3 + 1, 1).AddDays(-1)
        ' A chosen period starting in month 8 gives a quarter start of month 7, so ldZCurQtr1 is
        ' the last day of month 6 and ldZQtrFrom is day 1 of month 4.
        Dim ldZQtrFrom As Date = ldZCurQtr1.AddDays(1).AddMonths(-3)
        ' Access date literals are written as #MM/dd/yyyy#; the escaped slash keeps a literal
        ' slash in the output instead of the culture's date separator.
        lsQuery = "select sum(gross) as tot from sale where invdate>=#" & Format(ldZQtrFrom, "MM\/dd\/yyyy") & "# and invdate<=#" & Format(ldZCurQtr1, "MM\/dd\/yyyy") & "#"
        ldtCurr = pmsFillTable(lsQuery, asCon)
        pmsCloseConnection(asCon)
        If ldtCurr.Rows.Count > 0 Then
            lnValue = ldtCurr.Rows(0)("tot")
        End If
        ' The previous-quarter gross sale total goes to position 9; if the SUM is Null the
        ' assignment at the line above is skipped and the 0 in lnValue is written.
        lrNewHExcell(9) = lnValue
        lnValue = 0

        lsQuery = "select 1 as tp, sum(gross) as tot from sale  " & _
                  "where invdate>=#" & Format(ldZQtrFrom, "MM\/dd\/yyyy") & "# and invdate<=#" & Format(ldZCurQtr1, "MM\/dd\/yyyy") & "# union " & _
                  "select 2 as tp, sum(gross) as tot from credit  " & _
                  "where creditdate>=#" & Format(ldZQtrFrom, "MM\/dd\/yyyy") & "# and creditdate<=#" & Format(ldZCurQtr1, "MM\/dd\/yyyy") & "#"

        ldtCurr = pmsFillTable(lsQuery, asCon)
        pmsCloseConnection(asCon)
        For lnc = 0 To ldtCurr.Rows.Count - 1
            If ldtCurr.Rows(lnc)("tp") = 1 Then
                ' Val of ToString turns a Null sum into 0, so a quarter with sales but no credits
                ' still yields the sales total.
                lnValue = lnValue + Val(ldtCurr.Rows(lnc)("tot").ToString)
            Else
                lnValue = lnValue - Val(ldtCurr.Rows(lnc)("tot").ToString)
            End If
        Next
        lrNewHExcell(10) = lnValue
        lnValue = 0

        lsQuery = "select sum(gross)-sum(prodwisediscount) as tot from sale " & _
           " where invdate>=#" & Format(ldZQtrFrom, "MM\/dd\/yyyy") & "# and invdate<=#" & Format(ldZCurQtr1, "MM\/dd\/yyyy") & "#"
        ldtCurr = pmsFillTable(lsQuery, asCon)
        pmsCloseConnection(asCon)

        If ldtCurr.Rows.Count > 0 Then
            lnValue = Val(ldtCurr.Rows(0)("tot").ToString)
        End If
        ' Quarter gross less product-wise discount goes to position 11, also with Null read as 0.
        lrNewHExcell(11) = lnValue

    End Sub

    Private Sub btnReject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReject.Click
        On Error Resume Next
        Me.Close()
    End Sub
    Private Sub mnuGSTR1ALL_Click(ByVal sender As Object, ByVal e As EventArgs)
        On Error Resume Next
        ' sender is read late-bound, so it must expose Text and Tag members; the label is shown
        ' right away and DoEvents repaints it before the work starts.
        lblProcess.Text = "Prepairing GSTR-1 [" & sender.TEXT & "] Data...."
        Application.DoEvents()

        btnCRReport.Enabled = True
        btnSync.Enabled = True

        Select Case sender Is Nothing
            Case True
            Case False
                Select Case sender.tag
                    Case "GSTR1A1" : lblSheetName.Text = sender.TEXT

                    Case "GSTR1A2" :

                    Case "GSTR1A3" :

                    Case "GSTR1A4" :

                    Case "GSTR1A5" :

                    Case "GSTR1A7" :

                End Select
        End Select

        ' The sender's Tag picks the GSTR-1 section that pmsGSTR1 builds.
        pmsGSTR1("", sender.tag, 1)
        lblGSTR.Text = "GSTR-1 (" & sender.TEXT & ") " & "[" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        lblProcess.Text = ""
        lblSheetName.Text = sender.TEXT
        ' The "GSTR1" tag is what routes a later btnCRReport click to the GSTR-1 printing path.
        If sender Is Nothing Then
            btnCRReport.Enabled = False
            btnSync.Enabled = False
            btnCRReport.Tag = ""
            btnSync.Tag = ""
        Else
            btnCRReport.Enabled = True
            btnSync.Enabled = True
            btnCRReport.Tag = "GSTR1"
            btnSync.Tag = "GSTR1"
        End If
    End Sub
    Private Sub mnuGSTR2All_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    Private Sub ExportToExcelToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ExportToExcelToolStripMenuItem.Click
        On Error Resume Next
        Dim lcMenuItem As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
        Dim lcContextMenu As ContextMenuStrip = DirectCast(lcMenuItem.Owner, ContextMenuStrip)
        ' SourceControl is the control that opened the context menu; when it is not a grid, the
        ' currently active output grid is used instead.
        Dim lcGrid As DataGridView = TryCast(lcContextMenu.SourceControl, DataGridView)
        If lcGrid Is Nothing Then lcGrid = GetActiveOutputGrid()
        ' An empty grid, or one with no columns, stops the export with a message rather than
        ' writing an empty file.
        If lcGrid Is Nothing OrElse lcGrid.Rows.Count = 0 OrElse lcGrid.ColumnCount = 0 Then
            MessageBox.Show(Me, "No data is available to export.", "Export To Excel", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If Directory.Exists(Application.StartupPath & "\" & "OPERATION\GSTUPDATE") = False Then
            Directory.CreateDirectory(Application.StartupPath & "\" & "OPERATION\GSTUPDATE")
        End If

        ' Every export writes to this same fixed path under the application folder.
        Dim lsFilepath As String = Application.StartupPath & "\" & "OPERATION\GSTUPDATE\Multi_section_sheet.xls"

        pBar.Visible = True
        ' The sheet name comes from the grid and the title from the GSTR label, with pBar passed
        ' in to show progress.
        asCopyToExcel(lcGrid, GetExportSheetName(lcGrid), lblGSTR.Text, lsFilepath, pBar)
        pBar.Visible = False
    End Sub
    Private Sub InvoiceTypeWiseReportsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    Private Sub B2BToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        On Error Resume Next
        ' Clearing the tags makes btnCRReport_Click take neither printing path for this section.
        btnCRReport.Enabled = False
        btnSync.Enabled = False
        btnCRReport.Tag = ""
        btnSync.Tag = ""
    End Sub
    Private Sub B2CLToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        On Error Resume Next
        btnCRReport.Enabled = False
        btnSync.Enabled = False
        btnCRReport.Tag = ""
        btnSync.Tag = ""
    End Sub
    Private Sub B2BSToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        On Error Resume Next

        btnCRReport.Enabled = False
        btnSync.Enabled = False
        btnCRReport.Tag = ""
        btnSync.Tag = ""

    End Sub
    Private Sub btnCRReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCRReport.Click
        ' The two tag tests are separate checks; a tag of "GSTR1" or "GSTR2" picks the matching
        ' preview, and any other value does nothing.
        If btnCRReport.Tag = "GSTR1" Then

            lblProcess.Text = "Preparing GSTR-1 Printing..."
            Application.DoEvents()
            asPrepareGSTR1CRReport()

            lblProcess.Text = ""

        End If

        If btnCRReport.Tag = "GSTR2" Then

            lblProcess.Text = "Preparing GSTR-2 Printing..."
            Application.DoEvents()

            RG_GSTR2PREVIEW()

            lblProcess.Text = ""

        End If
    End Sub
    Private Sub RG_GSTR2PREVIEW()
        On Error Resume Next

        Dim lcRpt As New ReportDocument
        Dim ldsExcelSource, ldsExcelSource1, ldsExcelSource2 As New DataSet
        Dim ldTable, ldTable1, ldTable2 As New DataTable
        Dim lsQuery As String = ""
        Dim lView As DataView
        ' RowFilter on the DefaultView also changes what anything bound to dtMain shows, so each
        ' filter is cleared after its rows are copied out with ToTable.
        lView = dtMain.DefaultView


        ' Registered purchases: PUR documents with a GSTIN and a tax rate above zero, limited to
        ' product category 0, 1 or none.
        lView.RowFilter = "Documenttype='PUR' and isnull(GSTIN,'')<>'' AND TAXPERCENT>0 AND OPERATOR=1 AND (PRODUCTCATEGORY IN (0,1) OR PRODUCTCATEGORY IS NULL)"
        ldTable = lView.ToTable()
        ldTable.TableName = "PurchaseTable"
        ldsExcelSource.Tables.Add(ldTable)
        lView.RowFilter = ""


        lView = dtMain.DefaultView
        ' Reverse-charge vouchers and journals from parties with a GSTIN.
        lView.RowFilter = "Documenttype IN ('VHRREVERCE','MJRNLREVERCE')  and isnull(GSTIN,'')<>'' AND OPERATOR=1"
        ldTable1 = lView.ToTable()
        ldTable1.TableName = "PurchaseTable"
        ldsExcelSource1.Tables.Add(ldTable1)
        lView.RowFilter = ""


        lView = dtMain.DefaultView
        ' Reverse-charge purchases, vouchers and journals from parties without a GSTIN.
        lView.RowFilter = "Documenttype IN ('PURREVERCE','VHRREVERCE','MJRNLREVERCE')  and isnull(GSTIN,'')='' AND OPERATOR=1"
        ldTable2 = lView.ToTable()
        ldTable2.TableName = "PurchaseTable"
        ldsExcelSource2.Tables.Add(ldTable2)

        Dim ldsExcelSource4 As New DataSet
        Dim ldTable4 As New DataTable
        lView.RowFilter = ""




        lView = dtMain.DefaultView
        ' Purchases from parties whose partytaxnature is 1, gathered in a table named
        ' Composite_Party for its own subreport.
        lView.RowFilter = "Documenttype='PUR' and isnull(GSTIN,'')<>'' AND OPERATOR=1 and partytaxnature=1"
        ldTable4 = lView.ToTable()
        ldTable4.TableName = "Composite_Party"
        ldsExcelSource4.Tables.Add(ldTable4)


        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)

        Dim ldtable5 As New DataTable
        ' Finds voucher numbers in the chosen period whose debit detail amount equals an
        ' adjustment of type 7 made against that voucher.
        lsQuery = "SELECT VOUCHER.MNO FROM (VOUCHER LEFT JOIN VOUCHERDETAIL ON VOUCHER.MNO=VOUCHERDETAIL.MNO)LEFT JOIN ADJUSTVALUE ON VOUCHER.MNO=ADJUSTVALUE.tono WHERE VOUCHERDETAIL.acctype='Dr' AND ADJUSTVALUE.amount=VOUCHERDETAIL.dramount AND ADJUSTVALUE.type=7 AND VOUCHER.mdate BETWEEN #" & Format(cdt1, "MM\/dd\/yyyy") & "# AND #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        ldtable5 = pmsFillTable(lsQuery, cn)

        ' Builds a quoted, comma-separated list such as '12','15' for use in an IN clause of a
        ' RowFilter.
        Dim mnostring As Object = ""
        For i As Integer = 0 To ldtable5.Rows.Count - 1
            If mnostring = "" Then
                mnostring = "'" & ldtable5.Rows(i).Item("MNO").ToString & "'"
            Else
                mnostring = mnostring & ",'" & ldtable5.Rows(i).Item("MNO").ToString & "'"
            End If
        Next


        Dim ldsExcelSource5 As New DataSet
        Dim ldTable_Advance_Adjust_With_Tax As New DataTable
        lView.RowFilter = ""
        lView = dtAdvancePayment.DefaultView
        ' An empty list would give "in ()", which the filter syntax rejects, so the MNO condition
        ' is left out.
        If mnostring = "" Then
            ' Advance payments without a GSTIN in the firm's own state, taken as those with no
            ' integrated tax.
            lView.RowFilter = "DocType = '" & "VHR" & "' AND OPERATOR=1 and isnull(GSTIN,'')='' and isAdvancePayment=1  AND TAXPERCENT>0 AND IntegratedTaxAmount=0 AND STATECODE='" & dtCompany.Rows(0)("statecode") & "'"
        Else
            lView.RowFilter = "DocType = '" & "VHR" & "' and MNO not in (" & mnostring & ") AND OPERATOR=1 and isnull(GSTIN,'')='' and isAdvancePayment=1  AND TAXPERCENT>0 AND IntegratedTaxAmount=0 AND STATECODE='" & dtCompany.Rows(0)("statecode") & "'"
        End If
        ldTable_Advance_Adjust_With_Tax = lView.ToTable()
        ldTable_Advance_Adjust_With_Tax.TableName = "dtAdvancePayment"
        ldsExcelSource5.Tables.Add(ldTable_Advance_Adjust_With_Tax)


        Dim ldsExcelSource6 As New DataSet
        Dim ldTable_Advance_Adjust_With_Tax1 As New DataTable
        lView.RowFilter = ""
        lView = dtAdvancePayment.DefaultView
        If mnostring = "" Then
            ' Advance payments to parties in other states, taken as those with no state tax.
            lView.RowFilter = "DocType = '" & "VHR" & "' AND OPERATOR=1 and isnull(GSTIN,'')='' and isAdvancePayment=1  AND TAXPERCENT>0 AND StateTaxAmount=0 AND STATECODE<>'" & dtCompany.Rows(0)("statecode") & "'"
        Else
            lView.RowFilter = "DocType = '" & "VHR" & "' and MNO in (" & mnostring & ") AND OPERATOR=1 and isnull(GSTIN,'')='' and isAdvancePayment=1  AND TAXPERCENT>0 AND StateTaxAmount=0 AND STATECODE<>'" & dtCompany.Rows(0)("statecode") & "'"
        End If
        ldTable_Advance_Adjust_With_Tax1 = lView.ToTable()
        ldTable_Advance_Adjust_With_Tax1.TableName = "dtAdvancePayment"
        ldsExcelSource6.Tables.Add(ldTable_Advance_Adjust_With_Tax1)


        Dim ldsExcelSource7 As New DataSet
        Dim ldTable_Advance_Adjust_With_Exempeted As New DataTable
        lView.RowFilter = ""
        lView = dtMain.DefaultView
        ' All taxed purchases, with or without a GSTIN.
        lView.RowFilter = "Documenttype='PUR' AND TAXPERCENT>0 AND OPERATOR=1"
        ldTable_Advance_Adjust_With_Exempeted = lView.ToTable()
        ldTable_Advance_Adjust_With_Exempeted.TableName = "PurchaseTable"
        ldsExcelSource7.Tables.Add(ldTable_Advance_Adjust_With_Exempeted)



        ' The report file is loaded from the application folder.
        lcRpt.FileName = Application.StartupPath & "\GSTR2.rpt"

        ' Data sources are bound by table index, so the order of tables in GSTR2.rpt must match:
        ' purchases first, then company.
        lcRpt.Database.Tables(0).SetDataSource(ldsExcelSource.Tables("PurchaseTable"))
        lcRpt.Database.Tables(1).SetDataSource(dsGSTR2.Tables("Company"))


        Dim lcSubRpt As New ReportDocument
        ' Subreports are opened by name, so these names must match the subreports in GSTR2.rpt.
        lcSubRpt = lcRpt.OpenSubreport("SREPORT1")
        lcSubRpt.Database.Tables(0).SetDataSource(ldsExcelSource1.Tables("PurchaseTable"))


        Dim lcSubRpt1 As New ReportDocument
        lcSubRpt1 = lcRpt.OpenSubreport("SREPORT2")
        lcSubRpt1.Database.Tables(0).SetDataSource(ldsExcelSource2.Tables("PurchaseTable"))

        Dim lcSubRpt2 As New ReportDocument
        lcSubRpt2 = lcRpt.OpenSubreport("SREPORT3")
        lcSubRpt2.Database.Tables(0).SetDataSource(ldsExcelSource5.Tables("dtAdvancePayment"))


        Dim lcSubRpt3 As New ReportDocument
        lcSubRpt3 = lcRpt.OpenSubreport("SREPORT4")
        lcSubRpt3.Database.Tables(0).SetDataSource(ldsExcelSource6.Tables("dtAdvancePayment"))

        Dim lcSubRpt4 As New ReportDocument
        lcSubRpt4 = lcRpt.OpenSubreport("SREPORT5")
        lcSubRpt4.Database.Tables(0).SetDataSource(ldsExcelSource7.Tables("PurchaseTable"))
        Dim lcSubRpt5 As New ReportDocument
        lcSubRpt5 = lcRpt.OpenSubreport("SREPORT6")
        lcSubRpt5.Database.Tables(0).SetDataSource(ldsExcelSource4.Tables("Composite_Party"))
        lcSubRpt5.Database.Tables(1).SetDataSource(dsGSTR2.Tables("Company"))

        lcRpt.Refresh()
        lcRpt.VerifyDatabase()
        ' The report title is set to cdt2, the end of the chosen period, converted to text.
        lcRpt.SummaryInfo.ReportTitle = cdt2
        With pmsReportViewer
            .CrystalReportViewer1.ReportSource = lcRpt
            .CrystalReportViewer1.Zoom(75)
            ' ShowDialog is modal, so this method returns only after the viewer is closed.
            .ShowDialog()
        End With


    End Sub

End Class
