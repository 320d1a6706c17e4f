' These five public procedures each start a different GST report and share one sequence. Each one
' prepares the caller's form and runs MR_PMSCheckTable on the Sale_TaxAc, Tout_TaxAc and
' Credit_TaxAc tables. It then asks for a date range and passes the form's dg grid, its lblGSTR
' label and the chosen dates to a single report routine. The form arrives as Object, so every
' member access on it is late-bound and only resolved at run time. The date range is read from
' JK_ModCommonForAll.cdt1 and cdt2 after Sk_CallDateDialog returns. It is then copied into the
' module-level strings P_Dt1 and P_Dt2 and into local dates.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.IO.Stream
Imports System.Convert
Imports System.BitConverter
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.Odbc

Partial Module mdlGSTR

    ''' <summary>
    ''' Entry point for the advance payment report. The form passed in must expose btnCRReport,
    ''' btnSync, lblProcess, dg and lblGSTR; a missing member raises an error only when that line
    ''' runs.
    ''' </summary>
    Public Sub GstR_AdvPaymentReportAll(arfrm As Object)

        ' Both action buttons are disabled and their Tags cleared before any work starts. Nothing
        ' in this method enables them again.
        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""

        arfrm.lblProcess.Text = "PREPARING/EXPORTING ADVANCED PAYMENT REPORT(All) ..."

        ' DoEvents lets the form repaint the progress text before the table checks and the dialog,
        ' which hold up the UI thread.
        Application.DoEvents()
        Dim cdt1 As Date = New Date
        Dim cdt2 As Date = New Date

        Dim myConn As OleDbConnection = New OleDbConnection
        ' The connection is opened only to supply its ConnectionString to the table checks. It is
        ' disposed straight after them, before the dialog appears.
        pmsOpenConnection(myConn)

        Dim gchk As Boolean = False

        Dim ichk1 As Integer = 0
        Dim ichk2 As Integer = 0
        Dim ichk3 As Integer = 0
        Dim ichk4 As Integer = 0

        'Sales Voucher ...

        gchk = MR_PMSCheckTable("Sale_TaxAc", myConn.ConnectionString.ToString, True)
        ' A False result from a check sets that table's flag to 1.
        If gchk = False Then ichk1 = 1

        'Sales Return(Credit Note) ...

        gchk = MR_PMSCheckTable("Tout_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk2 = 1

        'Payment Voucher ...

        gchk = MR_PMSCheckTable("Credit_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk3 = 1
        myConn.Dispose()

        ' The method gives up only when all three checks return False; one passing table is enough
        ' to continue. Because it exits whenever ichk4 becomes 1, the ichk4 handed to the report
        ' routine is always 0.
        If ichk1 = 1 And ichk2 = 1 And ichk3 = 1 Then ichk4 = 1
        ' This early return, like the one after the dialog, leaves lblProcess showing the progress
        ' text and both buttons disabled.
        If ichk4 = 1 Then Exit Sub

        Dim blnSkipDialog As Boolean
        blnSkipDialog = False

        Sk_CallDateDialog(blnSkipDialog)

        ' A True flag after the dialog ends the method before any dates are read or any report is
        ' built.
        If blnSkipDialog = True Then Exit Sub

        ' The slashes are escaped, so month 3, day 5 gives "yyyy/03/05" whatever the culture's
        ' date separator is.
        P_Dt1 = Format(JK_ModCommonForAll.cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(JK_ModCommonForAll.cdt2, "yyyy\/MM\/dd")

        ' The report routine receives these local copies. P_Dt1 and P_Dt2 are not declared here,
        ' so they keep the range as text in shared state after this method returns.
        cdt1 = JK_ModCommonForAll.cdt1
        cdt2 = JK_ModCommonForAll.cdt2

        ' The last argument is the combined table flag, which is 0 on this path.
        Call ar_AdvpaymentAll_Main(arfrm, arfrm.dg, arfrm.lblGSTR, cdt1, cdt2, ichk4)

        ' The progress label is cleared only on this normal path, after the report routine
        ' returns.
        arfrm.lblProcess.Text = ""

    End Sub

    ''' <summary>
    ''' Follows the same steps as the advance payment entry point, but ends in
    ''' MR_InterStateInOut_Main for the inter/intra state register.
    ''' </summary>
    Public Sub GstR_InterstateInOut(arfrm As Object)

        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""

        arfrm.lblProcess.Text = "PREPARING/EXPORTING Inter/Intra State In/Out Register ..."

        Application.DoEvents()

        Dim cdt1 As Date = New Date
        Dim cdt2 As Date = New Date

        Dim myConn As OleDbConnection = New OleDbConnection
        ' As above, only the connection's ConnectionString is used before it is disposed.
        pmsOpenConnection(myConn)

        Dim gchk As Boolean = False

        Dim ichk1 As Integer = 0
        Dim ichk2 As Integer = 0
        Dim ichk3 As Integer = 0
        Dim ichk4 As Integer = 0

        'Sales Voucher ...

        gchk = MR_PMSCheckTable("Sale_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk1 = 1

        'Sales Return(Credit Note) ...

        gchk = MR_PMSCheckTable("Tout_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk2 = 1

        'Payment Voucher ...

        gchk = MR_PMSCheckTable("Credit_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk3 = 1
        myConn.Dispose()

        ' All three tables must fail their checks to stop here, so the ichk4 passed on below is 0.
        If ichk1 = 1 And ichk2 = 1 And ichk3 = 1 Then ichk4 = 1
        If ichk4 = 1 Then Exit Sub

        Dim blnSkipDialog As Boolean
        blnSkipDialog = False

        Sk_CallDateDialog(blnSkipDialog)

        If blnSkipDialog = True Then Exit Sub

        P_Dt1 = Format(JK_ModCommonForAll.cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(JK_ModCommonForAll.cdt2, "yyyy\/MM\/dd")

        cdt1 = JK_ModCommonForAll.cdt1
        cdt2 = JK_ModCommonForAll.cdt2

        ' The range reaches MR_InterStateInOut_Main both as these Date values and through
        ' P_Dt1/P_Dt2.
        Call MR_InterStateInOut_Main(arfrm, arfrm.dg, arfrm.lblGSTR, cdt1, cdt2, ichk4)

        arfrm.lblProcess.Text = ""

    End Sub

    ''' <summary>
    ''' Entry point for the GST input/output report. The checks, dialog and date handling are the
    ''' same as in the procedures above.
    ''' </summary>
    Public Sub GstR_InputOutputReport(arfrm As Object)

        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""

        arfrm.lblProcess.Text = "PREPARING/EXPORTING GST Input/Output Report ..."

        Application.DoEvents()

        Dim cdt1 As Date = New Date
        Dim cdt2 As Date = New Date

        Dim myConn As OleDbConnection = New OleDbConnection
        pmsOpenConnection(myConn)

        Dim gchk As Boolean = False

        Dim ichk1 As Integer = 0
        Dim ichk2 As Integer = 0
        Dim ichk3 As Integer = 0
        Dim ichk4 As Integer = 0

        'Sales Voucher ...

        gchk = MR_PMSCheckTable("Sale_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk1 = 1

        'Sales Return(Credit Note) ...

        gchk = MR_PMSCheckTable("Tout_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk2 = 1

        'Payment Voucher ...

        gchk = MR_PMSCheckTable("Credit_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk3 = 1
        myConn.Dispose()

        If ichk1 = 1 And ichk2 = 1 And ichk3 = 1 Then ichk4 = 1
        ' Exiting here or after the dialog leaves the buttons disabled and the progress text in
        ' place.
        If ichk4 = 1 Then Exit Sub

        Dim blnSkipDialog As Boolean
        blnSkipDialog = False

        Sk_CallDateDialog(blnSkipDialog)

        If blnSkipDialog = True Then Exit Sub

        P_Dt1 = Format(JK_ModCommonForAll.cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(JK_ModCommonForAll.cdt2, "yyyy\/MM\/dd")

        cdt1 = JK_ModCommonForAll.cdt1
        cdt2 = JK_ModCommonForAll.cdt2



        ' RG_GstInputOutput is called with the same argument order as the other report routines:
        ' form, grid, label, start date, end date, flag.
        Call RG_GstInputOutput(arfrm, arfrm.dg, arfrm.lblGSTR, cdt1, cdt2, ichk4)

        arfrm.lblProcess.Text = ""

    End Sub

    ''' <summary>
    ''' Entry point for the electronic cash ledger report, using the same table checks and date
    ''' dialog.
    ''' </summary>
    Public Sub GstR_ElectronicCashLedger(arfrm As Object)

        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""

        arfrm.lblProcess.Text = "PREPARING/EXPORTING GST Electronic Cash Ledger Report ..."

        Application.DoEvents()

        Dim cdt1 As Date = New Date
        Dim cdt2 As Date = New Date

        Dim myConn As OleDbConnection = New OleDbConnection
        pmsOpenConnection(myConn)

        Dim gchk As Boolean = False

        Dim ichk1 As Integer = 0
        Dim ichk2 As Integer = 0
        Dim ichk3 As Integer = 0
        Dim ichk4 As Integer = 0

        'Sales Voucher ...

        gchk = MR_PMSCheckTable("Sale_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk1 = 1

        'Sales Return(Credit Note) ...

        gchk = MR_PMSCheckTable("Tout_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk2 = 1

        'Payment Voucher ...

        gchk = MR_PMSCheckTable("Credit_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk3 = 1
        myConn.Dispose()

        If ichk1 = 1 And ichk2 = 1 And ichk3 = 1 Then ichk4 = 1
        ' Stops only when none of the three tables passes its check.
        If ichk4 = 1 Then Exit Sub

        Dim blnSkipDialog As Boolean
        blnSkipDialog = False

        Sk_CallDateDialog(blnSkipDialog)

        If blnSkipDialog = True Then Exit Sub

        P_Dt1 = Format(JK_ModCommonForAll.cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(JK_ModCommonForAll.cdt2, "yyyy\/MM\/dd")

        cdt1 = JK_ModCommonForAll.cdt1
        cdt2 = JK_ModCommonForAll.cdt2

        ' Calling without the Call keyword behaves the same as the Call statements used elsewhere
        ' in this module.
        RG_Electronic_Cash_Ledger(arfrm, arfrm.dg, arfrm.lblGSTR, cdt1, cdt2, ichk4)

        arfrm.lblProcess.Text = ""

    End Sub

    ''' <summary>
    ''' Entry point for the electronic credit ledger report of a registered person, using the same
    ''' checks and dialog as the others.
    ''' </summary>
    Public Sub GstR_ElectronicCreditLedgerOfRegisteredPerson(arfrm As Object)

        arfrm.btnCRReport.Enabled = False
        arfrm.btnSync.Enabled = False
        arfrm.btnCRReport.Tag = ""
        arfrm.btnSync.Tag = ""

        arfrm.lblProcess.Text = "PREPARING/EXPORTING GST Electronic Credit Ledger Of Registered Person Report ..."

        Application.DoEvents()

        Dim cdt1 As Date = New Date
        Dim cdt2 As Date = New Date

        Dim myConn As OleDbConnection = New OleDbConnection
        pmsOpenConnection(myConn)

        Dim gchk As Boolean = False

        Dim ichk1 As Integer = 0
        Dim ichk2 As Integer = 0
        Dim ichk3 As Integer = 0
        Dim ichk4 As Integer = 0

        'Sales Voucher ...

        gchk = MR_PMSCheckTable("Sale_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk1 = 1

        'Sales Return(Credit Note) ...

        gchk = MR_PMSCheckTable("Tout_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk2 = 1

        'Payment Voucher ...

        gchk = MR_PMSCheckTable("Credit_TaxAc", myConn.ConnectionString.ToString, True)
        If gchk = False Then ichk3 = 1
        myConn.Dispose()

        If ichk1 = 1 And ichk2 = 1 And ichk3 = 1 Then ichk4 = 1
        ' As in each procedure here, this return happens before the dialog, so the user is not
        ' asked for dates.
        If ichk4 = 1 Then Exit Sub

        Dim blnSkipDialog As Boolean
        blnSkipDialog = False

        Sk_CallDateDialog(blnSkipDialog)

        If blnSkipDialog = True Then Exit Sub

        P_Dt1 = Format(JK_ModCommonForAll.cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(JK_ModCommonForAll.cdt2, "yyyy\/MM\/dd")

        cdt1 = JK_ModCommonForAll.cdt1
        cdt2 = JK_ModCommonForAll.cdt2

        ' RG_Electronic_Credit_Ledger gets the range the dialog left in JK_ModCommonForAll, and
        ' ichk4 is 0 here.
        RG_Electronic_Credit_Ledger(arfrm, arfrm.dg, arfrm.lblGSTR, cdt1, cdt2, ichk4)

        ' The status label is reset only once the ledger routine has returned normally.
        arfrm.lblProcess.Text = ""

    End Sub
End Module
