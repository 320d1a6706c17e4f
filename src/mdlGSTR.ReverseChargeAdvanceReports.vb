' Six entry points each start a different report on a form passed in late-bound, and all six run
' the same sequence. Each disables the form's report and sync buttons and shows a status message.
' It reads the connection string from a briefly opened connection and stops if all three
' tax-account tables are missing. It then asks for a date range, stores it as text in the shared
' P_Dt1 and P_Dt2, and hands the form's grid and label to the matching report routine.
Imports brimeRa.mdlCommon
Imports brimeRa.JK_ModCommonForAll
Imports brimeRa.pmsMdlGSTReports
Imports brimeRa.pmsModFunctions
Imports System.Data.OleDb
Imports System.Math
Imports brimeRa.pmsModGSTRJson
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Module mdlGSTR


    ''' <summary>
    ''' arfrm is typed As Object, so every member access is resolved at run time. The form must
    ''' expose btnCRReport, btnSync, lblProcess, dg and lblGSTR, or a missing-member exception is
    ''' raised when that line runs.
    ''' </summary>
    Public Sub GstR_ReverseChargeReport(ByVal arfrm As Object)
        ' Both buttons are disabled and their Tags cleared before any check. The early exits below
        ' return without re-enabling them or clearing lblProcess.
        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""
        arfrm.lblProcess.Text = "PREPARING/EXPORTING REVERSE CHARGE REPORT ....."
        ' DoEvents lets the status text repaint before the table checks and the date dialog. It
        ' also dispatches any other pending window messages at this point.
        Application.DoEvents()
        Dim xDt1, xDt2 As Date
        Dim cnT As New OleDbConnection
        ' The connection is opened only so its ConnectionString can be read. It is closed at once
        ' because MR_PMSCheckTable receives the string, not the connection.
        pmsOpenConnection(cnT)
        cnT.Close()

        Dim isSaleTxTblExists As Boolean = False
        Dim isTOutTxTblExists As Boolean = False
        Dim isCreditTblExists As Boolean = False
        Dim v1, v2, v3 As Integer
        v1 = 0 : v2 = 0 : v3 = 0
        Dim vTblErr As Integer = 0
        ' Each missing table sets its own flag: v1 for Sale_TaxAc, v2 for Tout_TaxAc, v3 for
        ' Credit_TaxAc.
        isSaleTxTblExists = MR_PMSCheckTable("Sale_TaxAc", cnT.ConnectionString.ToString, True)
        If isSaleTxTblExists = False Then v1 = 1
        isTOutTxTblExists = MR_PMSCheckTable("Tout_TaxAc", cnT.ConnectionString.ToString, True)
        If isTOutTxTblExists = False Then v2 = 1
        isCreditTblExists = MR_PMSCheckTable("Credit_TaxAc", cnT.ConnectionString.ToString, True)
        If isCreditTblExists = False Then v3 = 1
        ' The report is blocked only when all three tables are absent. If Sale_TaxAc exists but
        ' the other two do not, v1=0, v2=1 and v3=1, so vTblErr stays 0 and the report still runs.
        If v1 = 1 And v2 = 1 And v3 = 1 Then vTblErr = 1
        ' Because of this exit, vTblErr is always 0 whenever it reaches the report call below.
        If vTblErr = 1 Then Exit Sub

        Dim cncall As Boolean
        cncall = False
        ' cncall is read back after the dialog, and True ends the sub before anything is formatted
        ' or reported. cdt1 and cdt2 are read only after this point.
        Sk_CallDateDialog(cncall)
        If cncall = True Then Exit Sub

        ' The slashes are escaped, so P_Dt1 and P_Dt2 hold slashes whatever the culture's date
        ' separator is. The zero-padded year-month-day order keeps the strings sorting in date order.
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        ' The Date values are kept alongside the text forms, so the report routine receives real
        ' dates while other code can use the shared strings.
        xDt1 = cdt1
        xDt2 = cdt2

        ' The form, its grid and its GSTR label are passed on, so the report routine fills the
        ' same form that launched it.
        MR_ReverseChargeReport_Main(arfrm, arfrm.dg, arfrm.lblGSTR, xDt1, xDt2, vTblErr)

        ' The status text is cleared only on this path, after the report routine has returned.
        arfrm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Same sequence as the reverse charge entry point; only the status message and the routine
    ''' called at the end differ.
    ''' </summary>
    Public Sub GstR_AdvanceReceiptReportAdjusted(ByVal arfrm As Object)
        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""
        arfrm.lblProcess.Text = "PREPARING/EXPORTING ADVANCED RECEIPT REPORT(ADJUSTED) ..."
        Application.DoEvents()
        Dim xDt1, xDt2 As Date
        Dim cnT As New OleDbConnection
        pmsOpenConnection(cnT)
        cnT.Close()

        Dim isSaleTxTblExists As Boolean = False
        Dim isTOutTxTblExists As Boolean = False
        Dim isCreditTblExists As Boolean = False
        Dim v1, v2, v3 As Integer
        v1 = 0 : v2 = 0 : v3 = 0
        Dim vTblErr As Integer = 0
        isSaleTxTblExists = MR_PMSCheckTable("Sale_TaxAc", cnT.ConnectionString.ToString, True)
        If isSaleTxTblExists = False Then v1 = 1
        isTOutTxTblExists = MR_PMSCheckTable("Tout_TaxAc", cnT.ConnectionString.ToString, True)
        If isTOutTxTblExists = False Then v2 = 1
        isCreditTblExists = MR_PMSCheckTable("Credit_TaxAc", cnT.ConnectionString.ToString, True)
        If isCreditTblExists = False Then v3 = 1
        If v1 = 1 And v2 = 1 And v3 = 1 Then vTblErr = 1
        ' As in every entry point here, the sub stops only when none of the three tax-account
        ' tables exists.
        If vTblErr = 1 Then Exit Sub

        Dim cncall As Boolean
        cncall = False
        Sk_CallDateDialog(cncall)
        If cncall = True Then Exit Sub

        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        xDt1 = cdt1
        xDt2 = cdt2

        ' vTblErr is 0 here, since the value 1 already caused an exit.
        MR_AdvancepaymentAdjusted_Main(arfrm, arfrm.dg, arfrm.lblGSTR, xDt1, xDt2, vTblErr)

        arfrm.lblProcess.Text = ""

    End Sub

    ''' <summary>
    ''' Same table check, date prompt and shared date strings as the other entry points; it differs
    ''' in its message and in calling MR_AdvancepaymentUnAdjusted_Main.
    ''' </summary>
    Public Sub GstR_AdvanceReceiptReportUnAdjusted(ByVal arfrm As Object)
        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""
        arfrm.lblProcess.Text = "PREPARING/EXPORTING ADVANCED RECEIPT REPORT(UN ADJUSTED) ..."
        Application.DoEvents()
        Dim xDt1, xDt2 As Date
        Dim cnT As New OleDbConnection
        pmsOpenConnection(cnT)
        cnT.Close()

        Dim isSaleTxTblExists As Boolean = False
        Dim isTOutTxTblExists As Boolean = False
        Dim isCreditTblExists As Boolean = False
        Dim v1, v2, v3 As Integer
        v1 = 0 : v2 = 0 : v3 = 0
        Dim vTblErr As Integer = 0
        isSaleTxTblExists = MR_PMSCheckTable("Sale_TaxAc", cnT.ConnectionString.ToString, True)
        If isSaleTxTblExists = False Then v1 = 1
        isTOutTxTblExists = MR_PMSCheckTable("Tout_TaxAc", cnT.ConnectionString.ToString, True)
        If isTOutTxTblExists = False Then v2 = 1
        isCreditTblExists = MR_PMSCheckTable("Credit_TaxAc", cnT.ConnectionString.ToString, True)
        If isCreditTblExists = False Then v3 = 1
        If v1 = 1 And v2 = 1 And v3 = 1 Then vTblErr = 1
        If vTblErr = 1 Then Exit Sub

        Dim cncall As Boolean
        cncall = False
        Sk_CallDateDialog(cncall)
        If cncall = True Then Exit Sub

        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        xDt1 = cdt1
        xDt2 = cdt2

        ' The grid and label passed here come from the same late-bound form as the status label.
        MR_AdvancepaymentUnAdjusted_Main(arfrm, arfrm.dg, arfrm.lblGSTR, xDt1, xDt2, vTblErr)

        arfrm.lblProcess.Text = ""

    End Sub

    ''' <summary>
    ''' Same flow as the other advance receipt entry points, ending in ar_AdvancepaymentAll_Main
    ''' instead.
    ''' </summary>
    Public Sub GstR_AdvanceReceiptReportAll(ByVal arfrm As Object)
        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""
        arfrm.lblProcess.Text = "PREPARING/EXPORTING ADVANCED RECEIPT REPORT(All) ..."
        Application.DoEvents()
        Dim xDt1, xDt2 As Date
        Dim cnT As New OleDbConnection
        pmsOpenConnection(cnT)
        cnT.Close()

        Dim isSaleTxTblExists As Boolean = False
        Dim isTOutTxTblExists As Boolean = False
        Dim isCreditTblExists As Boolean = False
        Dim v1, v2, v3 As Integer
        v1 = 0 : v2 = 0 : v3 = 0
        Dim vTblErr As Integer = 0
        isSaleTxTblExists = MR_PMSCheckTable("Sale_TaxAc", cnT.ConnectionString.ToString, True)
        If isSaleTxTblExists = False Then v1 = 1
        isTOutTxTblExists = MR_PMSCheckTable("Tout_TaxAc", cnT.ConnectionString.ToString, True)
        If isTOutTxTblExists = False Then v2 = 1
        isCreditTblExists = MR_PMSCheckTable("Credit_TaxAc", cnT.ConnectionString.ToString, True)
        If isCreditTblExists = False Then v3 = 1
        If v1 = 1 And v2 = 1 And v3 = 1 Then vTblErr = 1
        If vTblErr = 1 Then Exit Sub

        Dim cncall As Boolean
        cncall = False
        Sk_CallDateDialog(cncall)
        If cncall = True Then Exit Sub

        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        xDt1 = cdt1
        xDt2 = cdt2

        ' P_Dt1 and P_Dt2 have just been overwritten, so any code reading them during this call
        ' sees this run's range.
        ar_AdvancepaymentAll_Main(arfrm, arfrm.dg, arfrm.lblGSTR, xDt1, xDt2, vTblErr)

        arfrm.lblProcess.Text = ""
    End Sub


    ''' <summary>
    ''' Same sequence again: buttons disabled, status message shown, then the table check and date
    ''' prompt before the report call.
    ''' </summary>
    Public Sub GstR_AdvPaymentReportAdjusted(ByVal arfrm As Object)
        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""
        arfrm.lblProcess.Text = "PREPARING/EXPORTING ADVANCED PAYMENT REPORT(ADJUSTED) ..."
        Application.DoEvents()
        Dim xDt1, xDt2 As Date
        Dim cnT As New OleDbConnection
        pmsOpenConnection(cnT)
        cnT.Close()

        Dim isSaleTxTblExists As Boolean = False
        Dim isTOutTxTblExists As Boolean = False
        Dim isCreditTblExists As Boolean = False
        Dim v1, v2, v3 As Integer
        v1 = 0 : v2 = 0 : v3 = 0
        Dim vTblErr As Integer = 0
        isSaleTxTblExists = MR_PMSCheckTable("Sale_TaxAc", cnT.ConnectionString.ToString, True)
        If isSaleTxTblExists = False Then v1 = 1
        isTOutTxTblExists = MR_PMSCheckTable("Tout_TaxAc", cnT.ConnectionString.ToString, True)
        If isTOutTxTblExists = False Then v2 = 1
        isCreditTblExists = MR_PMSCheckTable("Credit_TaxAc", cnT.ConnectionString.ToString, True)
        If isCreditTblExists = False Then v3 = 1
        If v1 = 1 And v2 = 1 And v3 = 1 Then vTblErr = 1
        If vTblErr = 1 Then Exit Sub

        Dim cncall As Boolean
        cncall = False
        Sk_CallDateDialog(cncall)
        If cncall = True Then Exit Sub

        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        xDt1 = cdt1
        xDt2 = cdt2

        ' The dates passed here are the ones chosen in the dialog just shown, not values left over
        ' from an earlier run.
        ar_AdvpaymentAdjusted_Main(arfrm, arfrm.dg, arfrm.lblGSTR, xDt1, xDt2, vTblErr)

        arfrm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Identical steps to the adjusted payment entry point; only the message and the final routine
    ''' differ.
    ''' </summary>
    Public Sub GstR_AdvPaymentReportUnAdjusted(ByVal arfrm As Object)
        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""
        arfrm.lblProcess.Text = "PREPARING/EXPORTING ADVANCED PAYMENT REPORT(UN-ADJUSTED) ..."
        Application.DoEvents()
        Dim xDt1, xDt2 As Date
        Dim cnT As New OleDbConnection
        pmsOpenConnection(cnT)
        cnT.Close()

        Dim isSaleTxTblExists As Boolean = False
        Dim isTOutTxTblExists As Boolean = False
        Dim isCreditTblExists As Boolean = False
        Dim v1, v2, v3 As Integer
        v1 = 0 : v2 = 0 : v3 = 0
        Dim vTblErr As Integer = 0
        isSaleTxTblExists = MR_PMSCheckTable("Sale_TaxAc", cnT.ConnectionString.ToString, True)
        If isSaleTxTblExists = False Then v1 = 1
        isTOutTxTblExists = MR_PMSCheckTable("Tout_TaxAc", cnT.ConnectionString.ToString, True)
        If isTOutTxTblExists = False Then v2 = 1
        isCreditTblExists = MR_PMSCheckTable("Credit_TaxAc", cnT.ConnectionString.ToString, True)
        If isCreditTblExists = False Then v3 = 1
        If v1 = 1 And v2 = 1 And v3 = 1 Then vTblErr = 1
        If vTblErr = 1 Then Exit Sub

        Dim cncall As Boolean
        cncall = False
        Sk_CallDateDialog(cncall)
        If cncall = True Then Exit Sub

        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        xDt1 = cdt1
        xDt2 = cdt2

        ' vTblErr can only be 0 at this point, for the same reason as in the other entry points.
        ar_AdvpaymentUnAdjusted_Main(arfrm, arfrm.dg, arfrm.lblGSTR, xDt1, xDt2, vTblErr)

        ' A cancelled dialog or missing tables skip this line, so the status message stays visible
        ' in those cases.
        arfrm.lblProcess.Text = ""
    End Sub

End Module
