' Produces GST return output: Crystal Reports previews for GSTR-3B and GSTR-3, launchers for the
' GSTR-3B and GSTR-4 Excel exports, and a chart window. The date range comes either from the
' shared date dialog, which leaves it in cdt1 and cdt2, or from supplied options. The range is
' then written into P_Dt1 and P_Dt2 before the data is bound to a report file in the application
' folder or handed to an Excel generator. GSTR3_GSTR3T replaces the module-level tables dtMain,
' GSTR3_dt_Sale, GSTR3_dt_Purchase and dsGstr3 with new objects on each run. Every entry point
' except the chart launcher runs under On Error Resume Next, so a failing statement is skipped and
' execution continues.
Imports System.Data.OleDb
Imports System.Data.DataRow
Imports brimeRa.mdlCommon
Imports brimeRa.JK_ModCommonForAll
Imports brimeRa.pmsMdlGSTReports
Imports CrystalDecisions.CrystalReports.Engine
Partial Module mdlGSTR
    ''' <summary>
    ''' Scratch table for GSTR3_GSTR3T: it is filled first with sale rows and then with purchase
    ''' rows, and is replaced by a new table each time.
    ''' </summary>
    Public dtMain As DataTable
    ''' <summary>
    ''' Loaded from taxplan at the start of GSTR3_GSTR3T, together with dtTaxStructure from
    ''' taxplanstructure, before the sale and purchase tables are built.
    ''' </summary>
    Public dtTaxPlan As DataTable
    Public dtTaxStructure As DataTable
    ''' <summary>
    ''' Reloaded from the company table by GSTR3_GSTR3T and bound as the first table of the GSTR-3
    ''' report.
    ''' </summary>
    Public dtCompany As DataTable

    ''' <summary>
    ''' Binds three tables to GSTR-3B.rpt by position: a single company row built here, dt1 renamed
    ''' to header_part, and a copy of dt2 sorted by _TYPE. Because dt1 is renamed and added directly
    ''' to a DataSet, it must not already belong to another DataSet.
    ''' </summary>
    Sub RG_Gstr3BPreview(ByVal dt1 As DataTable, ByVal dt2 As DataTable)
        ' If a statement fails, it is skipped. For example, an empty company table makes each
        ' Rows(0) read fail, and the report then shows blank company fields instead of stopping.
        On Error Resume Next
        Dim Cn As New OleDbConnection
        Cn.ConnectionString = pmsConnectionString
        Cn.Open()
        Dim dtc As DataTable
        dtc = New DataTable
        dtc = pmsFillTable("select * from company", Cn)
        Dim dt3 As DataTable
        dt3 = New DataTable
        ' The columns are added without a type, so they are string columns. The "double" columns
        ' therefore hold text, such as the month number of cdt2.
        dt3.Columns.Add(New DataColumn("string1"))
        dt3.Columns.Add(New DataColumn("string2"))
        dt3.Columns.Add(New DataColumn("string3"))
        dt3.Columns.Add(New DataColumn("string4"))
        dt3.Columns.Add(New DataColumn("string5"))
        dt3.Columns.Add(New DataColumn("string6"))
        dt3.Columns.Add(New DataColumn("string7"))
        dt3.Columns.Add(New DataColumn("string8"))
        dt3.Columns.Add(New DataColumn("double1"))
        dt3.Columns.Add(New DataColumn("double2"))
        dt3.Columns.Add(New DataColumn("double3"))
        dt3.Columns.Add(New DataColumn("double4"))
        dt3.Columns.Add(New DataColumn("double5"))
        Dim dr3 As DataRow
        dr3 = dt3.NewRow
        ' Only the first row of the company table is used.
        dr3.Item("string1") = dtc.Rows(0).Item("name").ToString
        dr3.Item("string2") = dtc.Rows(0).Item("address1").ToString
        dr3.Item("string3") = dtc.Rows(0).Item("address2").ToString
        dr3.Item("string4") = dtc.Rows(0).Item("state").ToString
        dr3.Item("string5") = dtc.Rows(0).Item("statecode").ToString
        dr3.Item("string6") = dtc.Rows(0).Item("phone1").ToString
        dr3.Item("string7") = dtc.Rows(0).Item("bstno").ToString
        dr3.Item("string8") = dtc.Rows(0).Item("pancardno").ToString
        ' The month and year come from the shared cdt2, not from a parameter, so the caller must
        ' have set the period's end date before calling.
        dr3.Item("double1") = cdt2.Month
        dr3.Item("double2") = cdt2.Year
        dt3.Rows.Add(dr3)
        dt3.TableName = "company"
        dt1.TableName = "header_part"
        Dim dsx As DataSet
        dsx = New DataSet
        dsx.Tables.Add(dt3)
        dsx.Tables.Add(dt1)
        Dim dt4 As DataTable
        dt4 = New DataTable
        ' Sorting through a DataView and then calling ToTable gives the report a sorted copy and
        ' leaves dt2's own row order unchanged.
        Dim dv As New DataView(dt2)
        dv.Sort = "_TYPE"
        dt4 = dv.ToTable
        dt4.TableName = "detail_part"
        dsx.Tables.Add(dt4)
        Dim crp As New ReportDocument
        crp.FileName = Application.StartupPath & "\GSTR-3B.rpt"
        ' The bindings use table indexes, so the order of tables in the .rpt must be company,
        ' header, then detail.
        crp.Database.Tables(0).SetDataSource(dsx.Tables("company"))
        crp.Database.Tables(1).SetDataSource(dsx.Tables("header_part"))
        crp.Database.Tables(2).SetDataSource(dsx.Tables("detail_part"))
        crp.Refresh()
        With pmsReportViewer
            .CrystalReportViewer1.ReportSource = crp
            .CrystalReportViewer1.Zoom(75)
            ' ShowDialog blocks until the viewer is closed, so the report is closed and disposed
            ' only after the user has finished with it.
            .ShowDialog()
        End With
        crp.Close()
        crp.Dispose()
        Cn.Close()
    End Sub

    Public GSTR3_dt_Sale As DataTable
    Public GSTR3_dt_Purchase As DataTable
    Public dsGstr3 As DataSet




    Sub GSTR3_GSTR3T(ByVal frm As Object)

        On Error Resume Next
        Dim Cn As New OleDbConnection
        Cn.ConnectionString = pmsConnectionString
        Cn.Open()
        Dim mycancel As Boolean = False
        ' The dialog sets mycancel to True when the user cancels. Otherwise the chosen range is
        ' read back from cdt1 and cdt2.
        Sk_CallDateDialog(mycancel)
        If mycancel = True Then Cn.Close() : Exit Sub
        ' The escaped slashes make "/" literal whatever the current culture. This routine uses
        ' month/day/year, whereas the Excel routines use year/month/day.
        P_Dt1 = Format(cdt1, "MM\/dd\/yyyy")
        P_Dt2 = Format(cdt2, "MM\/dd\/yyyy")
        dtTaxPlan = pmsFillTable("Select * from taxplan", Cn)
        dtTaxStructure = pmsFillTable("select * from taxplanstructure", Cn)
        'Gstr1 

        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        ' The GSTR-1 column layout is created first and then filled for "ALL" over the chosen
        ' period.
        asCreateColumnForDetailsGSTR1(dtMain)
        asPrepairDataTableWithqueryGSTR1(dtMain, "ALL", cdt1, cdt2, Cn, 0)
        GSTR3_dt_Sale.Clear()
        GSTR3_dt_Sale.Columns.Clear()
        GSTR3_dt_Sale.Dispose()
        GSTR3_dt_Sale = New DataTable
        ' Copy overwrites the Clone result, so GSTR3_dt_Sale ends up with dtMain's schema and
        ' rows, independent of dtMain, which is replaced next.
        GSTR3_dt_Sale = dtMain.Clone
        GSTR3_dt_Sale = dtMain.Copy
        GSTR3_dt_Sale.TableName = "GSTR3_SALE"

        ' dsGstr3 is rebuilt and holds only the sale table. The GSTR-3 main report later reads
        ' from it.
        dsGstr3.Clear()
        dsGstr3.Tables.Clear()
        dsGstr3.Dispose()
        dsGstr3 = New DataSet
        dsGstr3.Tables.Add(GSTR3_dt_Sale)

        'purchase_report_dt
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        dtMain = New DataTable
        dtMain.TableName = "PurchaseTable"
        asCreateColumnForDetailsGSTR2(dtMain)
        asPrepairDataTableWithqueryGSTR2(dtMain, "ALL", cdt1, cdt2, Cn, False)
        GSTR3_dt_Purchase.Clear()
        GSTR3_dt_Purchase.Columns.Clear()
        GSTR3_dt_Purchase.Dispose()
        GSTR3_dt_Purchase = New DataTable
        GSTR3_dt_Purchase = dtMain.Clone
        GSTR3_dt_Purchase = dtMain.Copy
        GSTR3_dt_Purchase.TableName = "GSTR3_Purchase"

        Dim dsx4_Sale As New DataSet
        Dim dtx4_Sale As New DataTable
        Dim docRep4 As DataView
        ' docRep4 is the source table's DefaultView, so each RowFilter changes that shared view.
        ' ToTable takes a snapshot of the filtered rows, so each later filter change leaves the
        ' tables already extracted untouched.
        docRep4 = GSTR3_dt_Sale.DefaultView
        ' Section 4.1 takes taxed sale rows with OPERATOR=1 whose StateTaxAmount is zero. Section
        ' 4.2 below applies the same test but with IntegratedTaxAmount zero.
        docRep4.RowFilter = "Documenttype='SALE' AND TAXPERCENT>0 AND OPERATOR=1 AND StateTaxAmount=0"
        dtx4_Sale = docRep4.ToTable
        dtx4_Sale.TableName = "GSTR3_4_1"
        dsx4_Sale.Tables.Add(dtx4_Sale)

        Dim dtx4_Sale_Inter As New DataTable
        docRep4.RowFilter = ""
        docRep4 = GSTR3_dt_Sale.DefaultView
        docRep4.RowFilter = "Documenttype='SALE' AND TAXPERCENT>0 AND OPERATOR=1 AND IntegratedTaxAmount=0"
        dtx4_Sale_Inter = docRep4.ToTable
        dtx4_Sale_Inter.TableName = "GSTR3_4_2"
        dsx4_Sale.Tables.Add(dtx4_Sale_Inter)

        Dim dsx5a_Purchase As New DataSet
        Dim dtx5a_Purchase As New DataTable
        ' Clearing the filter before switching to the purchase table leaves
        ' GSTR3_dt_Sale.DefaultView unfiltered.
        docRep4.RowFilter = ""
        docRep4 = GSTR3_dt_Purchase.DefaultView
        ' These are the three document types treated here as reverse-charge purchases. The 5 II
        ' section below repeats this list with IntegratedTaxAmount=0.
        docRep4.RowFilter = "Documenttype IN ('PURREVERCE','VHRREVERCE','MJRNLREVERCE') AND TAXPERCENT>0 AND OPERATOR=1 AND StateTaxAmount=0"
        dtx5a_Purchase = docRep4.ToTable
        dtx5a_Purchase.TableName = "GSTR3_5_I"
        dsx5a_Purchase.Tables.Add(dtx5a_Purchase)

        Dim dsx5a_Purchase_Inter As New DataSet
        Dim dtx5a_Purchase_Inter As New DataTable
        docRep4.RowFilter = ""
        docRep4 = GSTR3_dt_Purchase.DefaultView
        docRep4.RowFilter = "Documenttype IN ('PURREVERCE','VHRREVERCE','MJRNLREVERCE') AND TAXPERCENT>0 AND OPERATOR=1 AND IntegratedTaxAmount=0"
        dtx5a_Purchase_Inter = docRep4.ToTable
        dtx5a_Purchase_Inter.TableName = "GSTR3_5_II"
        dsx5a_Purchase_Inter.Tables.Add(dtx5a_Purchase_Inter)

        Dim dsx8A As New DataSet
        Dim dtx8A As New DataTable
        docRep4.RowFilter = ""
        docRep4 = GSTR3_dt_Sale.DefaultView
        ' Unlike 4.1 and 4.2, this filter has no tax-amount condition, so a row that appears in
        ' either of those sections also appears here.
        docRep4.RowFilter = "Documenttype='SALE' AND TAXPERCENT>0 AND OPERATOR=1"
        dtx8A = docRep4.ToTable
        dtx8A.TableName = "dtGSTR3_8A"
        dsx8A.Tables.Add(dtx8A)


        Dim dsx8B As New DataSet
        Dim dtx8B As New DataTable
        docRep4.RowFilter = ""
        docRep4 = GSTR3_dt_Purchase.DefaultView
        docRep4.RowFilter = "Documenttype IN ('PURREVERCE','VHRREVERCE','MJRNLREVERCE') AND TAXPERCENT>0 AND OPERATOR=1"
        dtx8B = docRep4.ToTable
        dtx8B.TableName = "dtGSTR3_8B"
        dsx8B.Tables.Add(dtx8B)

        Dim dsx8C As New DataSet
        Dim dtx8C As New DataTable
        docRep4.RowFilter = ""
        docRep4 = GSTR3_dt_Purchase.DefaultView
        ' This is the last filter set, and it stays on GSTR3_dt_Purchase.DefaultView after the
        ' method ends.
        docRep4.RowFilter = "Documenttype IN ('PUR') AND TAXPERCENT>0 AND OPERATOR=1"
        dtx8C = docRep4.ToTable
        dtx8C.TableName = "dtGSTR3_8C"
        dsx8C.Tables.Add(dtx8C)

        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' The table used is whatever pmsFillTable returns. It is added to dsx4_Sale so that it can
        ' be looked up under the name "Company".
        dtCompany = pmsFillTable("Select * from company", Cn)
        dtCompany.TableName = "Company"
        dsx4_Sale.Tables.Add(dtCompany)

        Dim crp3 As New ReportDocument
        crp3.FileName = Application.StartupPath & "\GSTR-3.rpt"
        crp3.Database.Tables(0).SetDataSource(dsx4_Sale.Tables("Company"))
        ' The main report's second table receives every sale row. The filtered sections go only to
        ' the subreports.
        crp3.Database.Tables(1).SetDataSource(dsGstr3.Tables("GSTR3_SALE"))

        Dim SubRep41 As ReportDocument
        SubRep41 = New ReportDocument()
        ' Subreports are opened by name, so each name must exist in GSTR-3.rpt. If one is missing,
        ' the failing lines are skipped and that subreport stays unbound.
        SubRep41 = crp3.OpenSubreport("SREPORT1")
        SubRep41.Database.Tables(0).SetDataSource(dsx4_Sale.Tables("GSTR3_4_1"))

        Dim SubRep42 As ReportDocument
        SubRep42 = New ReportDocument()
        SubRep42 = crp3.OpenSubreport("REPORT2")
        SubRep42.Database.Tables(0).SetDataSource(dsx4_Sale.Tables("GSTR3_4_2"))


        Dim SubRep43 As ReportDocument
        SubRep43 = New ReportDocument()
        SubRep43 = crp3.OpenSubreport("REPORT3")
        SubRep43.Database.Tables(0).SetDataSource(dsx5a_Purchase.Tables("GSTR3_5_I"))

        Dim SubRep44 As ReportDocument
        SubRep44 = New ReportDocument()
        SubRep44 = crp3.OpenSubreport("SREPORT5II")
        SubRep44.Database.Tables(0).SetDataSource(dsx5a_Purchase_Inter.Tables("GSTR3_5_II"))


        Dim SubRep45 As ReportDocument
        SubRep45 = New ReportDocument()
        SubRep45 = crp3.OpenSubreport("REPORT7")
        SubRep45.Database.Tables(0).SetDataSource(dsx8A.Tables("dtGSTR3_8A"))

        Dim SubRep46 As ReportDocument
        SubRep46 = New ReportDocument()
        SubRep46 = crp3.OpenSubreport("8B")
        SubRep46.Database.Tables(0).SetDataSource(dsx8B.Tables("dtGSTR3_8B"))


        Dim SubRep47 As ReportDocument
        SubRep47 = New ReportDocument()
        SubRep47 = crp3.OpenSubreport("8C")
        SubRep47.Database.Tables(0).SetDataSource(dsx8C.Tables("dtGSTR3_8C"))

        crp3.Refresh()
        crp3.VerifyDatabase()
        ' cdt2 is converted to text to set the report title.
        crp3.SummaryInfo.ReportTitle = cdt2

        With pmsReportViewer
            .CrystalReportViewer1.ReportSource = crp3
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
        End With
        crp3.Close()
        crp3.Dispose()
        Cn.Close()
    End Sub


    Public Sub GSTR4_GRAPHDEMO2(ByVal frm As Object)

        Dim frm2 As New ChartForm
        frm2.Show()

    End Sub

    ''' <summary>
    ''' Disables the form's buttons, chooses the old or new GSTR-3B style, gets dates for the new
    ''' style, and calls the generator only when the project type is "PMS". frm is late-bound and
    ''' must expose btnCRReport, btnSync, lblProcess, dg and lblGSTR.
    ''' </summary>
    Sub GSTR3_GSTR3BExcelUtility(ByVal frm As Object)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-3B  Sheet In Excel Format...."
        Application.DoEvents()
        Dim Cn As New OleDbConnection
        pmsOpenConnection(Cn)
        Dim bFlag As Boolean = False
        Dim N_Int As Integer = 0
        Dim O_Int As Integer = 0
        Dim Cr_Int As Integer = 0
        Dim Oldnew As Integer = 0
        Dim SaleTac As String = "Sale_TaxAc"
        Dim Oth_TAc As String = "Tout_TaxAc"
        Dim Cre_TAc As String = "Credit_TaxAc"
        Dim pass As String = Cn.ConnectionString.ToString
        Dim Create_If_NotExist As Boolean = True
        ' pass and Create_If_NotExist are set again before each of the three checks, so every
        ' check starts from the same inputs.
        bFlag = MR_PMSCheckTable(SaleTac, pass, Create_If_NotExist)
        If bFlag = False Then N_Int = 1 Else N_Int = 0
        pass = Cn.ConnectionString.ToString
        Create_If_NotExist = True
        bFlag = MR_PMSCheckTable(Oth_TAc, pass, Create_If_NotExist)
        If bFlag = False Then O_Int = 1 Else O_Int = 0
        pass = Cn.ConnectionString.ToString
        Create_If_NotExist = True
        bFlag = MR_PMSCheckTable(Cre_TAc, pass, Create_If_NotExist)
        If bFlag = False Then Cr_Int = 1 Else Cr_Int = 0
        ' Style 1 is chosen without asking only when all three checks return False. In every other
        ' case the popup decides.
        If N_Int = 1 And O_Int = 1 And Cr_Int = 1 Then
            Oldnew = 1
        End If

        If Oldnew <> 1 Then

            Oldnew = AS_LoadPopUp_081011(AS_enmPopUpOption.OptionNew, "GST REPORT", "GST REPORT STYLE", "&Old GSTR-3B", "&New GSTR-3B", True, True, 1, True, 0)
        End If
        Dim FormName As String = ""
        FormName = MR_PMSPROJECTTYPE(Cn)
        ' Only style 2 prompts for dates. Any other result takes the Else branch, where the
        ' generator receives Nothing for both dates.
        If Oldnew = 2 Then


            Dim bcancel As Boolean
            bcancel = False
            Sk_CallDateDialog(bcancel)
            If bcancel = True Then
                Cn.Close()
                frm.lblProcess.Text = ""
                Exit Sub
            End If
            P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
            P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

            Dim dtx1 As Object = cdt1
            Dim dtx2 As Object = cdt2

            If FormName = "PMS" Then
                ' The dates are passed as Object, so the same parameters can carry Nothing in the
                ' Else branch.
                MR_GenerateExcelForGSTR3B(frm, frm.dg, frm.lblGSTR, Oldnew, dtx1, dtx2, FormName, Nothing)
            End If
        Else


            If FormName = "PMS" Then
                MR_GenerateExcelForGSTR3B(frm, frm.dg, frm.lblGSTR, Oldnew, Nothing, Nothing, FormName, Nothing)
            End If

        End If

        Cn.Close()
        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Non-interactive version of the Excel export: the period comes from autoOptions, and no
    ''' dialogs are shown except the date-order warning.
    ''' </summary>
    Sub GSTR3_GSTR3BExcelUtility_Auto(ByVal frm As Object, ByVal autoOptions As GSTR3BAutoGenerateOptions)
        On Error Resume Next

        If autoOptions Is Nothing Then Exit Sub
        ' A range whose From date is later than its To date is rejected before any button or label
        ' is changed and before a connection is opened.
        If autoOptions.FromDate > autoOptions.ToDate Then
            MessageBox.Show("From Date cannot be greater than To Date.", "GST-3B", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-3B  Sheet In Excel Format...."
        Application.DoEvents()

        Dim Cn As New OleDbConnection
        pmsOpenConnection(Cn)
        Dim dt1 As Date = autoOptions.FromDate
        Dim dt2 As Date = autoOptions.ToDate
        ' Setting the shared cdt1 and cdt2 gives any code that reads them the same range as this
        ' run.
        cdt1 = dt1
        cdt2 = dt2
        P_Dt1 = Format(dt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(dt2, "yyyy\/MM\/dd")
        Dim FormName As String = MR_PMSPROJECTTYPE(Cn)
        If FormName = "PMS" Then
            ' Automatic runs always use the new style and pass autoOptions through. The user is
            ' never asked for dates or style.
            MR_GenerateExcelForGSTR3B(frm, frm.dg, frm.lblGSTR, GSTR3BAutoGenerateOptions.ReportStyleNewGstr3B, dt1, dt2, FormName, autoOptions)
        End If

        ' The connection is closed only if it exists and is still open.
        If Cn IsNot Nothing AndAlso Cn.State = ConnectionState.Open Then Cn.Close()
        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Exports GSTR-4 without opening a connection here. On cancel it returns straight after the
    ''' dialog. Otherwise it passes the chosen range to the generator and clears the status label.
    ''' </summary>
    Sub GSTR4_GSTR4OfflineUtility(ByVal frm As Object)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-4  Sheet In Excel Format...."
        Application.DoEvents()
        Dim dtx1 As Date = Nothing
        Dim dtx2 As Date = Nothing
        Dim bcancel As Boolean = False
        Sk_CallDateDialog(bcancel)
        If bcancel = True Then Exit Sub
        ' P_Dt1 and P_Dt2 use the same year/month/day format as the GSTR-3B Excel paths.
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        dtx1 = cdt1
        dtx2 = cdt2
        MR_GenerateExcelForGSTR4(frm.dg, frm.lblGSTR, dtx1, dtx2)
        frm.lblProcess.Text = ""
    End Sub

End Module
