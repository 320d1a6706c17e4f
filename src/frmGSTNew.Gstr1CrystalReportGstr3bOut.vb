' Builds and shows Crystal Reports previews for GST returns. The GSTR-2 preview slices dtMain and
' dtAdvancePayment with DataView row filters. The two GSTR-1 previews bind tables already held in
' dsGSTR1 and dsGSTR1Print, and the GSTR-3B preview combines two passed tables with the company
' row. MR_GSTR3BOut is the loader: it reloads the company, tax plan, tax structure and party
' tables, rebuilds dtMain and, for "ALL" or "AT", dtAdvancePayment, then refills dsGSTR1 with
' them, so previews reading those tables need it (or similar code) to have run first. Every
' preview opens an .rpt file from the startup folder, binds sources by table index, shows it
' modally in pmsReportViewer, then detaches, closes and disposes it. On Error Resume Next is used
' throughout, so a failing statement is skipped and execution carries on.
Imports System.Data.OleDb
Imports brimeRa.pmsMdlGSTReports
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Splits purchase data into registered, reverse-charge with GSTIN, reverse-charge without
    ''' GSTIN, composite-party, intra-state advance, inter-state advance and all-taxed slices, and
    ''' binds each one to GSTR2.rpt or one of its subreports.
    ''' </summary>
    Private Sub RG_GSTR2PREVIEW_g310817()
        On Error Resume Next

        Dim rptDoc As New ReportDocument
        Dim dsRegistered As New DataSet
        Dim dsUnRegistered As New DataSet
        Dim dsImport As New DataSet
        Dim dtRegistered As New DataTable
        Dim dtUnRegistered As New DataTable
        Dim dtImport As New DataTable


        ' dv is dtMain's shared DefaultView. ToTable copies only the rows visible under the
        ' current RowFilter, so each slice must be copied before the filter is reassigned, and the
        ' filter is reset to "" so the view is left unfiltered.
        Dim dv As DataView = dtMain.DefaultView
        ' Registered purchases: PUR rows with a non-blank GSTIN, tax percent above zero,
        ' OPERATOR=1 and product category 0, 1 or null. isnull(GSTIN,'') makes a null GSTIN count
        ' as blank.
        dv.RowFilter = "Documenttype='PUR' and isnull(GSTIN,'')<>'' AND TAXPERCENT>0 AND OPERATOR=1 AND (PRODUCTCATEGORY IN (0,1) OR PRODUCTCATEGORY IS NULL)"
        dtRegistered = dv.ToTable
        ' All three purchase slices share the name "PurchaseTable", so each goes into its own
        ' DataSet; one DataSet cannot hold two tables with the same name.
        dtRegistered.TableName = "PurchaseTable"

        dsRegistered.Tables.Add(dtRegistered)
        dv.RowFilter = ""

        dv = dtMain.DefaultView
        ' Reverse-charge voucher and journal rows for parties that have a GSTIN. There is no
        ' tax-percent condition here.
        dv.RowFilter = "Documenttype IN ('VHRREVERCE','MJRNLREVERCE')  and isnull(GSTIN,'')<>'' AND OPERATOR=1"
        dtUnRegistered = dv.ToTable
        dtUnRegistered.TableName = "PurchaseTable"

        dsUnRegistered.Tables.Add(dtUnRegistered)
        dv.RowFilter = ""

        dv = dtMain.DefaultView
        ' Reverse-charge purchase, voucher and journal rows whose GSTIN is null or blank; the
        ' resulting table is bound to SREPORT2.
        dv.RowFilter = "Documenttype IN ('PURREVERCE','VHRREVERCE','MJRNLREVERCE')  and isnull(GSTIN,'')='' AND OPERATOR=1"

        dtImport = dv.ToTable
        dtImport.TableName = "PurchaseTable"

        dsImport.Tables.Add(dtImport)
        Dim dsComposite As New DataSet
        Dim dtCompositeparty As New DataTable
        dv.RowFilter = ""
        dv = dtMain.DefaultView ' for entering purchase with invoice type composite
        ' Purchases from parties with partytaxnature=1. No tax-percent test is applied, so
        ' zero-tax lines are included.
        dv.RowFilter = "Documenttype='PUR' and isnull(GSTIN,'')<>'' AND OPERATOR=1 and partytaxnature=1"
        dtCompositeparty = dv.ToTable
        dtCompositeparty.TableName = "Composite_Party"
        dsComposite.Tables.Add(dtCompositeparty)
        
        Dim dsVCH1 As New DataSet
        Dim dtAdvancePayment1 As New DataTable

        dv.RowFilter = ""
        dv = dtAdvancePayment.DefaultView
        ' Intra-state advance payments: unregistered, tax above zero, no integrated tax, and a
        ' state code equal to the first company row's statecode. For example, a company statecode
        ' of 27 produces STATECODE='27'.
        dv.RowFilter = "DocType IN ('VHR','MVHR') AND OPERATOR=1 and isnull(GSTIN,'')='' and isAdvancePayment=1  AND TAXPERCENT>0 AND " & _
                       "IntegratedTaxAmount=0 AND STATECODE='" & dtCompany.Rows(0)("statecode") & "'"

        dtAdvancePayment1 = dv.ToTable
        dtAdvancePayment1.TableName = "dtAdvancePayment"
        dsVCH1.Tables.Add(dtAdvancePayment1)
        
        Dim dsVCH As New DataSet
        Dim dtAdvancePayment2 As New DataTable

        dv.RowFilter = ""
        dv = dtAdvancePayment.DefaultView
        ' Inter-state counterpart: the state code must differ from the company's and state tax
        ' must be zero. Because the two state tests exclude each other, a row can appear in at
        ' most one advance slice.
        dv.RowFilter = "DocType IN ('VHR','MVHR') AND OPERATOR=1 and isnull(GSTIN,'')='' and isAdvancePayment=1  AND TAXPERCENT>0 AND " & _
                       "StateTaxAmount=0 AND STATECODE<>'" & dtCompany.Rows(0)("statecode") & "'"

        dtAdvancePayment2 = dv.ToTable
        dtAdvancePayment2.TableName = "dtAdvancePayment"
        dsVCH.Tables.Add(dtAdvancePayment2)

        Dim ds As New DataSet
        Dim dt As New DataTable

        dv.RowFilter = ""
        dv = dtMain.DefaultView
        ' Every taxed PUR row with OPERATOR=1, with no GSTIN or category test, so it includes all
        ' rows of the registered slice.
        dv.RowFilter = "Documenttype='PUR' AND TAXPERCENT>0 AND OPERATOR=1"
        dt = dv.ToTable
        dt.TableName = "PurchaseTable"
        ds.Tables.Add(dt)

        ' Table indexes 0 and 1 must follow the order of the tables defined inside GSTR2.rpt,
        ' because binding is by position rather than by name.
        rptDoc.FileName = Application.StartupPath & "\GSTR2.rpt"
        rptDoc.Database.Tables(0).SetDataSource(dsRegistered.Tables("PurchaseTable"))
        ' dsGSTR2's Company table is supplied by code outside this method.
        rptDoc.Database.Tables(1).SetDataSource(dsGSTR2.Tables("Company"))

        'SREPORT1 for UnRegistered data
        Dim SREPORT1 As New ReportDocument
        ' OpenSubreport looks the subreport up by name, so each name must match a subreport in the
        ' .rpt exactly.
        SREPORT1 = rptDoc.OpenSubreport("SREPORT1")
        SREPORT1.Database.Tables(0).SetDataSource(dsUnRegistered.Tables("PurchaseTable"))

        Dim SREPORT2 As New ReportDocument
        SREPORT2 = rptDoc.OpenSubreport("SREPORT2")
        SREPORT2.Database.Tables(0).SetDataSource(dsImport.Tables("PurchaseTable"))

        Dim SREPORT3 As New ReportDocument
        SREPORT3 = rptDoc.OpenSubreport("SREPORT3")
        SREPORT3.Database.Tables(0).SetDataSource(dsVCH1.Tables("dtAdvancePayment"))

        Dim SREPORT4 As New ReportDocument
        SREPORT4 = rptDoc.OpenSubreport("SREPORT4")
        SREPORT4.Database.Tables(0).SetDataSource(dsVCH.Tables("dtAdvancePayment"))

        Dim SREPORT5 As New ReportDocument
        SREPORT5 = rptDoc.OpenSubreport("SREPORT5")
        SREPORT5.Database.Tables(0).SetDataSource(ds.Tables("PurchaseTable"))

        Dim SREPORT6 As New ReportDocument
        SREPORT6 = rptDoc.OpenSubreport("SREPORT6")
        SREPORT6.Database.Tables(0).SetDataSource(dsComposite.Tables("Composite_Party"))
        SREPORT6.Database.Tables(1).SetDataSource(dsGSTR2.Tables("Company"))

        ' Refresh and VerifyDatabase run only after every data source, including the subreports,
        ' has been bound.
        rptDoc.Refresh()
        rptDoc.VerifyDatabase()
        ' The report title is set to cdt2, the end of the selected range.
        rptDoc.SummaryInfo.ReportTitle = cdt2
        ' ShowDialog blocks until the viewer closes. ReportSource is cleared before Close and
        ' Dispose so the shared viewer no longer points at the released document.
        With pmsReportViewer
            .CrystalReportViewer1.ReportSource = rptDoc
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
            .CrystalReportViewer1.ReportSource = Nothing
        End With
        rptDoc.Close()
        rptDoc.Dispose()
    End Sub

    ''' <summary>
    ''' Binds GSTR1.rpt: company and header from dsGSTR1, the main body from tblGSTR1_4A, and one
    ''' dsGSTR1Print table per subreport. SREPORT6 also receives the company table.
    ''' </summary>
    Private Sub asPrepareGSTR1CRReport()

        On Error Resume Next

        Dim rptDoc As New ReportDocument


        rptDoc.FileName = Application.StartupPath & "\GSTR1.rpt"

        rptDoc.Database.Tables(0).SetDataSource(dsGSTR1.Tables("Company"))

        rptDoc.Database.Tables(1).SetDataSource(dsGSTR1.Tables("Header"))

        'MainTable

        rptDoc.Database.Tables(2).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_4A"))

        'SReport1
        Dim SREPORT1 As New ReportDocument
        ' Subreport names do not follow table names. For example, SREPORT4 receives tblGSTR1_7A1
        ' and SREPORT12 receives tblGSTR1_11A_1, so the mapping must be kept as written.
        SREPORT1 = rptDoc.OpenSubreport("SREPORT1")
        SREPORT1.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_4B"))

        '4C
        Dim SREPORT4C As New ReportDocument
        SREPORT4C = rptDoc.OpenSubreport("4C")
        SREPORT4C.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_4C"))

        'SReport2
        Dim SREPORT2 As New ReportDocument
        SREPORT2 = rptDoc.OpenSubreport("SREPORT2")
        SREPORT2.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_5A"))

        'SReport3
        Dim SREPORT3 As New ReportDocument
        SREPORT3 = rptDoc.OpenSubreport("SREPORT3")
        SREPORT3.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_5B"))

        'SReport4
        Dim SREPORT4 As New ReportDocument
        SREPORT4 = rptDoc.OpenSubreport("SREPORT4")
        SREPORT4.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_7A1"))

        Dim SREPORT7A2 As New ReportDocument
        SREPORT7A2 = rptDoc.OpenSubreport("7A2")
        SREPORT7A2.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_7A2"))

        'SReport5
        Dim SREPORT5 As New ReportDocument
        SREPORT5 = rptDoc.OpenSubreport("SREPORT5")
        SREPORT5.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_7B1"))

        Dim SREPORT7B2 As New ReportDocument
        SREPORT7B2 = rptDoc.OpenSubreport("7B2")
        SREPORT7B2.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_7B2"))

        'SReport6
        Dim SREPORT6 As New ReportDocument
        SREPORT6 = rptDoc.OpenSubreport("SREPORT6")
        ' The nil-rated table goes to index 0 and the company table to index 1, matching
        ' SREPORT6's table order.
        SREPORT6.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("nilrated"))
        SREPORT6.Database.Tables(1).SetDataSource(dsGSTR1.Tables("Company"))

        'SReport13
        Dim SREPORT13 As New ReportDocument
        SREPORT13 = rptDoc.OpenSubreport("SREPORT13")
        SREPORT13.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("HSN"))

        'SReport14
        Dim SREPORT14 As New ReportDocument
        SREPORT14 = rptDoc.OpenSubreport("SREPORT14")
        SREPORT14.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("docs"))

        'SReport12
        Dim SREPORT12 As New ReportDocument
        SREPORT12 = rptDoc.OpenSubreport("SREPORT12")
        SREPORT12.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_11A_1"))

        'sreport15 for 11A
        Dim SREPORT15 As New ReportDocument
        SREPORT15 = rptDoc.OpenSubreport("SREPORT15")
        SREPORT15.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_11A_2"))


        rptDoc.Refresh()
        rptDoc.VerifyDatabase()

        With pmsReportViewer
            .CrystalReportViewer1.ReportSource = rptDoc
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
            .CrystalReportViewer1.ReportSource = Nothing
        End With
        rptDoc.Close()
        rptDoc.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the same GSTR1.rpt and bindings as asPrepareGSTR1CRReport up to 7B2. It differs in that
    ''' SREPORT6 receives tblGSTR1_8A with no company table, and the HSN, docs and 11A subreports
    ''' are not bound here.
    ''' </summary>
    Private Sub asPrepareGSTR1CRReport_G180817()
        On Error Resume Next

        Dim rptDoc As New ReportDocument

        rptDoc.FileName = Application.StartupPath & "\GSTR1.rpt"

        rptDoc.Database.Tables(0).SetDataSource(dsGSTR1.Tables("Company"))

        rptDoc.Database.Tables(1).SetDataSource(dsGSTR1.Tables("Header"))

        'MainTable

        rptDoc.Database.Tables(2).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_4A"))

        'SReport1
        Dim SREPORT1 As New ReportDocument
        SREPORT1 = rptDoc.OpenSubreport("SREPORT1")
        SREPORT1.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_4B"))

        '4C
        Dim SREPORT4C As New ReportDocument
        SREPORT4C = rptDoc.OpenSubreport("4C")
        SREPORT4C.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_4C"))

        'SReport2
        Dim SREPORT2 As New ReportDocument
        SREPORT2 = rptDoc.OpenSubreport("SREPORT2")
        SREPORT2.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_5A"))

        'SReport3
        Dim SREPORT3 As New ReportDocument
        SREPORT3 = rptDoc.OpenSubreport("SREPORT3")
        SREPORT3.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_5B"))

        'SReport4
        Dim SREPORT4 As New ReportDocument
        SREPORT4 = rptDoc.OpenSubreport("SREPORT4")
        SREPORT4.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_7A1"))

        Dim SREPORT7A2 As New ReportDocument
        SREPORT7A2 = rptDoc.OpenSubreport("7A2")
        SREPORT7A2.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_7A2"))

        'SReport5
        Dim SREPORT5 As New ReportDocument
        SREPORT5 = rptDoc.OpenSubreport("SREPORT5")
        SREPORT5.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_7B1"))

        Dim SREPORT7B2 As New ReportDocument
        SREPORT7B2 = rptDoc.OpenSubreport("7B2")
        SREPORT7B2.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_7B2"))

        'SReport6
        Dim SREPORT6 As New ReportDocument
        SREPORT6 = rptDoc.OpenSubreport("SREPORT6")
        SREPORT6.Database.Tables(0).SetDataSource(dsGSTR1Print.Tables("tblGSTR1_8A"))

        rptDoc.Refresh()
        rptDoc.VerifyDatabase()

        With pmsReportViewer
            .CrystalReportViewer1.ReportSource = rptDoc
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
            .CrystalReportViewer1.ReportSource = Nothing
        End With
        rptDoc.Close()
        rptDoc.Dispose()
    End Sub

    Private Sub GenerateExelForOfflineUtilityToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Resets the detail grid, buttons and lower pane, asks for a date range, then runs
    ''' MR_GSTREPORT over that range.
    ''' </summary>
    Private Sub InvoiceTypeToolStripMenuItem_Click(sender As Object, e As EventArgs)

        On Error Resume Next

        ' DoEvents lets the status label repaint before the long-running report work starts.
        lblProcess.Text = "Prepairing Report...."
        Application.DoEvents()
        dg1.DataSource = Nothing
        dg1.Rows.Clear()
        dg1.Columns.Clear()
        btnCRReport.Enabled = False
        btnSync.Enabled = False
        btnCRReport.Tag = ""
        btnSync.Tag = ""
        SplitContainer1.Panel2Collapsed = True

        Dim dt1 As Date = Nothing
        Dim dt2 As Date = Nothing
        Dim ByAccount As Boolean = False


        ' The handler stops here, before any report is built, when ByAccount is True after the
        ' dialog call.
        Sk_CallDateDialog(ByAccount)
        If ByAccount Then Exit Sub

        ' The backslash escapes the slash, so the text uses a literal "/" instead of the culture's
        ' date separator.
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        dt1 = cdt1
        dt2 = cdt2

        MR_GSTREPORT(dt1, dt2)


        dg.Focus()
        lblProcess.Text = ""

    End Sub

    Private Sub frmGSTNew_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Panel6_Paint(sender As Object, e As PaintEventArgs) Handles Panel6.Paint

    End Sub

    Private Sub GSTR2CrystalReportToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    Private Sub ToolStripButton1_ButtonClick(sender As Object, e As EventArgs)

    End Sub

    Private Sub GSTR3BToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' dt1 supplies the header part and dt2 the detail rows. A one-row company table with generic
    ''' column names is built because the report reads those names.
    ''' </summary>
    Public Sub RG_Gstr3BPreview(ByVal dt1 As DataTable, ByVal dt2 As DataTable)
        On Error Resume Next
        Dim cn As New OleDbConnection
        cn.ConnectionString = pmsConnectionString
        cn.Open()

        ' Only row 0 of the company table is read. If the table is empty, the row reads fail and
        ' are skipped, and a row with blank fields is still added.
        Dim dt As DataTable = pmsFillTable("select * from company", cn)

        Dim dtnew As New DataTable
        Dim drnew As DataRow
        Dim ds As New DataSet

        ' Each column is created with only a name, so all of them, including the double columns,
        ' hold strings.
        dtnew.Columns.Add(New DataColumn("string1"))
        dtnew.Columns.Add(New DataColumn("string2"))
        dtnew.Columns.Add(New DataColumn("string3"))
        dtnew.Columns.Add(New DataColumn("string4"))
        dtnew.Columns.Add(New DataColumn("string5"))
        dtnew.Columns.Add(New DataColumn("string6"))
        dtnew.Columns.Add(New DataColumn("string7"))
        dtnew.Columns.Add(New DataColumn("string8"))
        dtnew.Columns.Add(New DataColumn("double1"))
        dtnew.Columns.Add(New DataColumn("double2"))
        dtnew.Columns.Add(New DataColumn("double3"))
        dtnew.Columns.Add(New DataColumn("double4"))
        dtnew.Columns.Add(New DataColumn("double5"))

        drnew = dtnew.NewRow()
        drnew("string1") = dt.Rows(0)("name").ToString
        drnew("string2") = dt.Rows(0)("address1").ToString
        drnew("string3") = dt.Rows(0)("address2").ToString
        drnew("string4") = dt.Rows(0)("state").ToString
        drnew("string5") = dt.Rows(0)("statecode").ToString
        drnew("string6") = dt.Rows(0)("phone1").ToString
        drnew("string7") = dt.Rows(0)("bstno").ToString
        drnew("string8") = dt.Rows(0)("pancardno").ToString
        ' The month and year come from cdt2, the end of the range. A month of 8 is stored as the
        ' text "8". double3 to double5 are left empty.
        drnew("double1") = cdt2.Month
        drnew("double2") = cdt2.Year

        dtnew.Rows.Add(drnew)

        dtnew.TableName = "company"
        ' The caller's dt1 is renamed in place. Adding it requires that it not already belong to
        ' another DataSet.
        dt1.TableName = "header_part"
        ds.Tables.Add(dtnew)
        ds.Tables.Add(dt1)

        Dim dt3 As New DataTable
        ' ToTable copies the rows in sort order, so the report receives the detail rows ordered by
        ' _TYPE.
        Dim dv As DataView = New DataView(dt2)
        dv.Sort = "_TYPE"
        dt3 = dv.ToTable
        dt3.TableName = "detail_part"
        ds.Tables.Add(dt3)

        Dim rptDoc As New ReportDocument
        ' Indexes 0 to 2 must follow the table order inside GSTR-3B.rpt.
        rptDoc.FileName = Application.StartupPath & "\GSTR-3B.rpt"
        rptDoc.Database.Tables(0).SetDataSource(ds.Tables("company"))
        rptDoc.Database.Tables(1).SetDataSource(ds.Tables("header_part"))
        rptDoc.Database.Tables(2).SetDataSource(ds.Tables("detail_part"))
        rptDoc.Refresh()

        With pmsReportViewer
            .CrystalReportViewer1.ReportSource = rptDoc
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
            .CrystalReportViewer1.ReportSource = Nothing
        End With
        rptDoc.Close()
        rptDoc.Dispose()
        ' The connection stays open for the whole preview and is closed only after the viewer is
        ' dismissed.
        cn.Close()
    End Sub
    ''' <summary>
    ''' TP chooses the data: "AT" loads only advance payments, "ALL" loads both, and any other value
    ''' loads only the main rows and hides the advance pane. lesscrdr is passed through to the main
    ''' query. dsexcel is returned pointing at dsGSTR1.
    ''' </summary>
    Public Sub MR_GSTR3BOut(ByVal TP As String, Optional ByVal Tag As Integer = 1, Optional ByRef dsexcel As DataSet = Nothing, Optional ByVal lesscrdr As Integer = 0)
        On Error Resume Next

        Dim dt1 As Date = Nothing
        Dim dt2 As Date = Nothing
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        dt1 = cdt1
        dt2 = cdt2


        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        dtTaxPlan = New DataTable
        dsexcel = New DataSet
        dtTaxStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()

        dtCompany = pmsFillTable("Select * from company", cn)
        dtTaxPlan = pmsFillTable("Select * from taxplan", cn)
        dtTaxStructure = pmsFillTable("select * from taxplanstructure", cn)
        dtParty = pmsFillTable("select * from Party", cn)
        dtCompany = pmsFillTable("select * from Company", cn)


        ' dtMain is replaced by a fresh table named SaleTable. Its columns must be created before
        ' MR_PrepairQueryForGSTR3BOut fills it.
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        asCreateColumnForDetailsGSTR1(dtMain)

        If TP <> "AT" Then MR_PrepairQueryForGSTR3BOut(dtMain, TP, dt1, dt2, cn, lesscrdr)

        ' dtAdvancePayment is rebuilt only in this branch. Otherwise it keeps its earlier
        ' contents, which are still added to dsGSTR1 below.
        If TP = "ALL" Or TP = "AT" Then
            dtAdvancePayment.Clear()
            dtAdvancePayment.Columns.Clear()
            dtAdvancePayment.Dispose()

            dtAdvancePayment = New DataTable
            dtAdvancePayment.TableName = "AdvancePaymentTable"

            asCreateColumnForAdvanceDetailsGSTR1(dtAdvancePayment)
            asPrepairDataTableWithqueryAdvanceGSTR1(dtAdvancePayment, TP, dt1, dt2, cn)
            ' The grid is unbound and its rows and columns are cleared so that no columns from the
            ' previous source remain.
            dg1.DataSource = Nothing
            dg1.Rows.Clear()
            dg1.Columns.Clear()

            dg1.DataSource = dtAdvancePayment
            If SplitContainer1.Panel1Collapsed Then SplitContainer1.Panel1Collapsed = False

            ' With "AT" only the advance grid pane is shown; with "ALL" both panes are shown.
            If TP = "AT" Then
                SplitContainer1.Panel1Collapsed = True
            Else
                SplitContainer1.Panel2Collapsed = False
            End If

        Else
            dg1.DataSource = Nothing
            dg1.Rows.Clear()
            dg1.Columns.Clear()
            SplitContainer1.Panel2Collapsed = True
        End If

        dtTaxPlan.TableName = "TaxPlan"
        dtTaxStructure.TableName = "TaxStructure"
        dtParty.TableName = "Party"
        dtCompany.TableName = "Company"

        ' dsGSTR1 is emptied and then refilled with the freshly loaded tables.
        dsGSTR1.Tables.Clear()
        dsGSTR1.Tables.Add(dtMain)
        dsexcel.Tables.Clear()
        ' dsexcel now refers to the same DataSet object as dsGSTR1, so the caller also sees the
        ' tables added after this line.
        dsexcel = dsGSTR1
        dsGSTR1.Tables.Add(dtAdvancePayment)
        dsGSTR1.Tables.Add(dtTaxPlan)
        dsGSTR1.Tables.Add(dtTaxStructure)
        dsGSTR1.Tables.Add(dtParty)
        dsGSTR1.Tables.Add(dtCompany)
        ' A copy of dtHeader is added, which leaves dtHeader itself free of dsGSTR1 and able to
        ' join another DataSet.
        dsGSTR1.Tables.Add(dtHeader.Copy)

        cn.Close()


    End Sub

End Class
