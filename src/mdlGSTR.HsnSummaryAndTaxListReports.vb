' Runs six report entry points that all follow one pattern. Each takes a form object, disables its
' report and sync buttons, shows a progress message, and checks three tax account tables before
' handing off to a report routine. The form is passed untyped, so its controls are reached by late
' binding, and a missing member fails only at run time. The four HSN sale and purchase reports
' first ask for a date range through a shared dialog. They read the chosen dates from the shared
' cdt1 and cdt2 values and also store them as strings in P_Dt1 and P_Dt2. The tax structure and
' HSN-wise lists skip the dialog and pass default dates.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Math
Imports Microsoft.VisualBasic.PowerPacks
Imports JK_ModCommonForAll
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Reflection
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports brimeRa.pmsMdlGSTReports

Partial Module mdlGSTR

    ''' <summary>
    ''' Sale-side HSN summary. Both action buttons are disabled and their Tag values cleared before
    ''' any check, so an early exit leaves them disabled.
    ''' </summary>
    Public Sub GSTR_HSNSUMMARYOUTREPORT(frm)
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "PREPARING/EXPORTING SALE HSN SUMMARY REPORT ...."

        ' Lets the message loop run so the new label text is painted before the table checks and
        ' the dialog block the thread.
        Application.DoEvents()
        Dim Dt1 As Date = Nothing
        Dim Dt2 As Date = Nothing
        ' The connection is used only for its connection string, which each table check receives,
        ' and it is disposed right after the three checks.
        Dim cn As New Data.OleDb.OleDbConnection
        Call pmsOpenConnection(cn)
        Dim bytWSFlg As Boolean
        Dim intTmp As Integer = 0
        Dim intTmp1 As Integer = 0
        Dim Intchk4 As Integer = 0
        Dim intChkFinal As Integer = 0
        Dim bytFlgDialog As Boolean
        bytWSFlg = False
        ' Each check that returns False sets its own flag to 1, and a True result leaves that flag
        ' at 0.
        bytWSFlg = MR_PMSCheckTable("Sale_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Tout_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp1 = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Credit_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            Intchk4 = 1
        End If
        cn.Dispose()
        ' The report is abandoned only when all three tables fail the check. If any one of
        ' Sale_TaxAc, Tout_TaxAc or Credit_TaxAc passes, intChkFinal stays 0; for example, flags
        ' 1, 1 and 0 give 0 and the run continues.
        If intTmp = 1 And intTmp1 = 1 And Intchk4 = 1 Then
            intChkFinal = 1
        End If

        ' Leaving here skips the label reset at the end, so the progress text stays on the form.
        If intChkFinal = 1 Then Exit Sub
        ' The flag is cleared before the dialog call, so a True value afterwards comes from that
        ' call, and True stops the report before any data is read.
        bytFlgDialog = False
        Call Sk_CallDateDialog(bytFlgDialog)
        If bytFlgDialog = True Then Exit Sub
        ' The slashes are escaped, so these strings are slash-separated whatever the culture's date
        ' separator is.
        P_Dt1 = Format$(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format$(cdt2, "yyyy\/MM\/dd")
        ' The report routine receives these local Date copies of the shared range, while the
        ' string forms stay in P_Dt1 and P_Dt2 for other code to read.
        Dt1 = cdt1
        Dt2 = cdt2

        ' intChkFinal is always 0 here, since a value of 1 has already left the routine.
        Call MR_HSNSUMMARYOUT_MAIN(frm, frm.dg, frm.lblGSTR, Dt1, Dt2, intChkFinal)
        ' Cleared only after the report routine returns, because that routine runs on the UI
        ' thread and the label shows progress for its whole run.
        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Sale HSN bill copy: the same table gate and date steps as the summary, differing only in its
    ''' message and the report routine it calls.
    ''' </summary>
    Public Sub GSTR_HSNBILLCOPYOUTREPORT(frm)
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "PREPARING/EXPORTING SALE HSN BILL COPY REPORT ...."

        Application.DoEvents()
        Dim Dt1 As Date = Nothing
        Dim Dt2 As Date = Nothing
        Dim cn As New Data.OleDb.OleDbConnection
        Call pmsOpenConnection(cn)
        Dim bytWSFlg As Boolean
        Dim intTmp As Integer = 0
        Dim intTmp1 As Integer = 0
        Dim Intchk4 As Integer = 0
        Dim intChkFinal As Integer = 0
        Dim bytFlgDialog As Boolean
        bytWSFlg = False
        bytWSFlg = MR_PMSCheckTable("Sale_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Tout_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp1 = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Credit_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            Intchk4 = 1
        End If
        ' Here the flags are combined before the connection is disposed, the reverse of the
        ' summary routine; the order has no effect, since the connection is not used again.
        If intTmp = 1 And intTmp1 = 1 And Intchk4 = 1 Then
            intChkFinal = 1
        End If
        cn.Dispose()

        If intChkFinal = 1 Then Exit Sub
        bytFlgDialog = False
        Call Sk_CallDateDialog(bytFlgDialog)
        If bytFlgDialog = True Then Exit Sub
        P_Dt1 = Format$(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format$(cdt2, "yyyy\/MM\/dd")
        Dt1 = cdt1
        Dt2 = cdt2

        Call MR_HSNBILLCOPYOUT_MAIN(frm, frm.dg, frm.lblGSTR, Dt1, Dt2, intChkFinal)
        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Purchase HSN summary: it still checks the same three tables, including the sale and credit
    ''' ones, and runs when any one of them passes.
    ''' </summary>
    Public Sub GSTR_HSNSUMMARYINREPORT(frm)
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "PREPARING/EXPORTING PURCHASE HSN SUMMARY REPORT ...."

        Application.DoEvents()
        Dim Dt1 As Date = Nothing
        Dim Dt2 As Date = Nothing
        Dim cn As New Data.OleDb.OleDbConnection
        Call pmsOpenConnection(cn)
        Dim bytWSFlg As Boolean
        Dim intTmp As Integer = 0
        Dim intTmp1 As Integer = 0
        Dim Intchk4 As Integer = 0
        Dim intChkFinal As Integer = 0
        Dim bytFlgDialog As Boolean
        bytWSFlg = False
        bytWSFlg = MR_PMSCheckTable("Sale_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Tout_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp1 = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Credit_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            Intchk4 = 1
        End If
        If intTmp = 1 And intTmp1 = 1 And Intchk4 = 1 Then
            intChkFinal = 1
        End If
        cn.Dispose()

        If intChkFinal = 1 Then Exit Sub
        bytFlgDialog = False
        Call Sk_CallDateDialog(bytFlgDialog)
        If bytFlgDialog = True Then Exit Sub
        P_Dt1 = Format$(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format$(cdt2, "yyyy\/MM\/dd")
        Dt1 = cdt1
        Dt2 = cdt2

        Call MR_HSNSUMMARYIN_MAIN(frm, frm.dg, frm.lblGSTR, Dt1, Dt2, intChkFinal)
        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Purchase HSN bill copy, identical in flow to the purchase summary apart from its message and
    ''' the routine it calls.
    ''' </summary>
    Public Sub GSTR_HSNBILLCOPYINREPORT(frm)
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "PREPARING/EXPORTING PURCHASE HSN BILL COPY REPORT ...."

        Application.DoEvents()
        Dim Dt1 As Date = Nothing
        Dim Dt2 As Date = Nothing
        Dim cn As New Data.OleDb.OleDbConnection
        Call pmsOpenConnection(cn)
        Dim bytWSFlg As Boolean
        Dim intTmp As Integer = 0
        Dim intTmp1 As Integer = 0
        Dim Intchk4 As Integer = 0
        Dim intChkFinal As Integer = 0
        Dim bytFlgDialog As Boolean
        bytWSFlg = False
        bytWSFlg = MR_PMSCheckTable("Sale_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Tout_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp1 = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Credit_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            Intchk4 = 1
        End If
        If intTmp = 1 And intTmp1 = 1 And Intchk4 = 1 Then
            intChkFinal = 1
        End If
        cn.Dispose()

        If intChkFinal = 1 Then Exit Sub
        bytFlgDialog = False
        Call Sk_CallDateDialog(bytFlgDialog)
        If bytFlgDialog = True Then Exit Sub
        P_Dt1 = Format$(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format$(cdt2, "yyyy\/MM\/dd")
        Dt1 = cdt1
        Dt2 = cdt2

        Call MR_HSNBILLCOPYIN_MAIN(frm, frm.dg, frm.lblGSTR, Dt1, Dt2, intChkFinal)
        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Tax structure list: no date range is asked for, so the shared cdt1, cdt2, P_Dt1 and P_Dt2
    ''' values are neither read nor changed here.
    ''' </summary>
    Public Sub GSTR_TaxStructureListReport(arfrm)
        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""
        arfrm.lblProcess.Text = "PREPARING/EXPORTING TAX STRUCTURE LIST REPORT ..."

        Application.DoEvents()
        Dim Dt1 As Date = Nothing
        Dim Dt2 As Date = Nothing
        Dim cn As New Data.OleDb.OleDbConnection
        Call pmsOpenConnection(cn)
        Dim bytWSFlg As Boolean
        Dim intTmp As Integer = 0
        Dim intTmp1 As Integer = 0
        Dim Intchk4 As Integer = 0
        Dim intChkFinal As Integer = 0
        Dim bytFlgDialog As Boolean
        bytWSFlg = False
        bytWSFlg = MR_PMSCheckTable("Sale_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Tout_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp1 = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Credit_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            Intchk4 = 1
        End If
        If intTmp = 1 And intTmp1 = 1 And Intchk4 = 1 Then
            intChkFinal = 1
        End If
        cn.Dispose()

        If intChkFinal = 1 Then Exit Sub
        bytFlgDialog = False
        ' Dt1 and Dt2 are still Nothing, which for a Date means DateTime.MinValue, and intChkFinal
        ' is 0.
        Call MR_TaxStructureList_Main(arfrm, arfrm.dg, arfrm.lblGSTR, Dt1, Dt2, intChkFinal)
        arfrm.lblProcess.Text = ""
    End Sub
    ''' <summary>
    ''' HSN-wise tax list with tax plan: same flow as the tax structure list, with the same
    ''' three-table gate and no date dialog.
    ''' </summary>
    Public Sub GstR_HsnWiseTaxListWithTaxPlan(arfrm)
        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""
        arfrm.lblProcess.Text = "PREPARING/EXPORTING HSN Wise Tax List With Tax Plan REPORT ..."
        Application.DoEvents()
        Dim Dt1 As Date = Nothing
        Dim Dt2 As Date = Nothing
        Dim cn As New Data.OleDb.OleDbConnection
        Call pmsOpenConnection(cn)
        Dim bytWSFlg As Boolean
        Dim intTmp As Integer = 0
        Dim intTmp1 As Integer = 0
        Dim Intchk4 As Integer = 0
        Dim intChkFinal As Integer = 0
        Dim bytFlgDialog As Boolean
        bytWSFlg = False
        bytWSFlg = MR_PMSCheckTable("Sale_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Tout_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            intTmp1 = 1
        End If
        bytWSFlg = MR_PMSCheckTable("Credit_TaxAc", cn.ConnectionString.ToString, True)
        If bytWSFlg = False Then
            Intchk4 = 1
        End If
        If intTmp = 1 And intTmp1 = 1 And Intchk4 = 1 Then
            intChkFinal = 1
        End If
        cn.Dispose()
        If intChkFinal = 1 Then Exit Sub
        bytFlgDialog = False
        ' Receives the same default dates and zero intChkFinal as the tax structure list.
        Call MR_HSNProdList_Main(arfrm, arfrm.dg, arfrm.lblGSTR, Dt1, Dt2, intChkFinal)
        ' As in the other routines, the label is cleared only on the path that reaches the report
        ' call.
        arfrm.lblProcess.Text = ""
    End Sub

End Module
