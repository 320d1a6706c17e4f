Imports System.Data.OleDb
Imports brimeRa.pmsMdlGSTReports

Partial Module mdlGSTR
    ' Data shared by the GSTR-1 / GSTR-2 preparation in frmGSTNew and the GSTR-3/4 previews.
    ' The data sets outlive the form, so btnCRReport can bind the last run's tables.
    Public dtParty As DataTable
    Public dtHeader As DataTable
    Public dsGSTR1 As New DataSet
    Public dsGSTR2 As New DataSet
    Public dsGSTR1Print As New DataSet

    ''' <summary>
    ''' GSTR-1 "All / Credit-Debit Note / Reverse Tax Input / Advance Tax Receipt". The menu items
    ''' carry no Tag, so the item text picks the TP value that frmGSTNew.pmsGSTR1 tests.
    ''' </summary>
    Public Sub GSTR1_All(frm As Object, ByVal text As String, ByVal tag As Object)
        On Error Resume Next
        Dim TP As String = GSTR1_TPFromMenu(text, tag)
        frm.lblProcess.Text = "Prepairing GSTR-1 [" & text & "] Data...."
        Application.DoEvents()
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""

        ' pmsGSTR1 asks for the dates itself; Esc there leaves cdt1 as it was, so the caption is
        ' set only when the grids were bound again.
        Dim dtBefore As Object = frm.dg.DataSource
        frm.pmsGSTR1("", TP, 1)
        frm.lblProcess.Text = ""
        If frm.dg.DataSource Is dtBefore AndAlso frm.dg1.DataSource Is Nothing Then Exit Sub

        frm.lblGSTR.Text = "GSTR-1 (" & text & ") " & "[" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        frm.lblSheetName.Text = text
        frm.btnCRReport.Enabled = True
        frm.btnSync.Enabled = True
        frm.btnCRReport.Tag = "GSTR1"
        frm.btnSync.Tag = "GSTR1"
    End Sub

    ''' <summary>
    ''' The Tag wins when the item has one; otherwise the menu text gives ALL, DEBITCREDIT, RTI or AT.
    ''' </summary>
    Friend Function GSTR1_TPFromMenu(ByVal text As String, ByVal tag As Object) As String
        If tag IsNot Nothing AndAlso tag.ToString <> "" Then Return tag.ToString
        Dim t As String = UCase(Replace(Replace(text & "", "&", ""), " ", ""))
        If t.Contains("CREDIT") OrElse t.Contains("DEBIT") Then Return "DEBITCREDIT"
        If t.Contains("REVERSE") Then Return "RTI"
        If t.Contains("ADVANCE") Then Return "AT"
        Return "ALL"
    End Function

    ''' <summary>
    ''' Window Reports Vr1.5: date dialog, then the section picker of MR_GST_Vr1_5.
    ''' </summary>
    Public Sub GSTR1_WindowReports_Vr1_5(frm As Object)
        On Error Resume Next
        GSTR1_WindowReport(frm, False)
    End Sub

    ''' <summary>
    ''' Window Reports Vr1.7: date dialog, then the section picker of MR_GST.
    ''' </summary>
    Public Sub GSTR1_WindowReports(frm As Object)
        On Error Resume Next
        GSTR1_WindowReport(frm, True)
    End Sub

    Private Sub GSTR1_WindowReport(frm As Object, ByVal Vr1_7 As Boolean)
        On Error Resume Next
        frm.lblProcess.Text = "Prepairing Report...."
        Application.DoEvents()
        frm.dg1.DataSource = Nothing
        frm.dg1.Rows.Clear()
        frm.dg1.Columns.Clear()
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.SplitContainer1.Panel2Collapsed = True

        Dim bln As Boolean = False
        Sk_CallDateDialog(bln) : If bln = True Then Exit Sub '' Form Close by Esc Key
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        Dim dt1 As Date = cdt1
        Dim dt2 As Date = cdt2

        Dim rptname As String = ""
        If Vr1_7 Then
            rptname = MR_GST(frm.dg, frm.lblGSTR, dt1, dt2)
        Else
            rptname = MR_GST_Vr1_5(frm.dg, frm.lblGSTR, dt1, dt2)
        End If
        frm.dg.Focus()
        frm.lblProcess.Text = ""
        frm.lblSheetName.Text = rptname
    End Sub

    ''' <summary>
    ''' Data Validation For Update: date dialog, then the validation picker; the findings go to the grid.
    ''' </summary>
    Public Sub GSTR1_DataValidationForUpdate(frm As Object)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "PREPARING GST DATA VALIDATION REPORT ...."
        Application.DoEvents()
        frm.SplitContainer1.Panel2Collapsed = True

        Dim bln As Boolean = False
        Sk_CallDateDialog(bln) : If bln = True Then Exit Sub '' Form Close by Esc Key
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        Dim dt1 As Date = cdt1
        Dim dt2 As Date = cdt2

        ' gstinout False: the user ticks the checks; gridorexcel False: the findings go to the grid.
        MRV_GstValidationReport_Main(frm.dg, frm.lblGSTR, False, dt1, dt2, Nothing, Nothing, False, False, frm.pBar, "", "GST_VALIDATION", 2, frm)
        frm.dg.Focus()
        frm.lblProcess.Text = ""
        frm.lblSheetName.Text = "GST_VALIDATION"
    End Sub

    ''' <summary>
    ''' Additional Report: date dialog, then the exception checks of RG_GstException_Main.
    ''' </summary>
    Public Sub GSTR1_AdditionalReports(frm As Object)
        On Error Resume Next
        frm.lblProcess.Text = "Prepairing Report...."
        Application.DoEvents()
        frm.dg1.DataSource = Nothing
        frm.dg1.Rows.Clear()
        frm.dg1.Columns.Clear()
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.SplitContainer1.Panel2Collapsed = True

        Dim rptname As String = ""
        Dim blnCallDate As Boolean : Sk_CallDateDialog(blnCallDate)
        If blnCallDate = True Then Exit Sub
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        rptname = RG_GstException_Main(frm.dg, frm.lblGSTR, cdt1, cdt2)
        frm.dg.Focus()
        frm.lblProcess.Text = ""
        frm.lblSheetName.Text = rptname
    End Sub

    ''' <summary>
    ''' HSN Bill Wise: date dialog first (MR_HSNWISE reads P_Dt1/P_Dt2), then MR_HSNSUMMARY_30318.
    ''' </summary>
    Public Sub GSTR1_HSNBILLWISE(frm As Object)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "PREPARING/EXPORTING HSN BILL WISE REPORT ...."
        Application.DoEvents()
        frm.SplitContainer1.Panel2Collapsed = True

        Dim bytFlgDialog As Boolean = False
        Call Sk_CallDateDialog(bytFlgDialog)
        If bytFlgDialog = True Then Exit Sub
        P_Dt1 = Format$(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format$(cdt2, "yyyy\/MM\/dd")
        Dim Dt1 As Date = cdt1
        Dim Dt2 As Date = cdt2

        Call MR_HSNSUMMARY_30318(frm.dg, frm.lblGSTR, Dt1, Dt2)
        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Generate Excel for e-Way Bill: date dialog, then MR_GenerateExcelForeWayBill.
    ''' </summary>
    Public Sub GSTR1_GenerateExcelForEWayBill(frm As Object)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting e-Way Bill Sheet In Excel Format...."
        Application.DoEvents()

        Dim bln As Boolean = False
        Sk_CallDateDialog(bln) : If bln = True Then Exit Sub '' Form Close by Esc Key
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        Dim dt1 As Date = cdt1
        Dim dt2 As Date = cdt2

        MR_GenerateExcelForeWayBill(frm.dg, frm.lblGSTR, dt1, dt2)
        frm.lblProcess.Text = ""
    End Sub
End Module
