' Main MDI window: on Load it resolves the database path, creates the database file if it is
' missing, builds the shared connection string and fills the status bar, then starts the
' connection indicator and the home dashboard. Almost every menu handler opens a new maximized
' child through NewGstChild and hands it to one routine in mdlGSTR. Errors raised there are caught
' by an On Error label and shown in a message box. A few items open their own forms instead: the
' hidden GSTR reporting items, GST parameters and About. Load must run before any handler, because
' it sets pmsConnectionString, which the GST parameter handler passes on.
Imports System.IO

Partial Public Class pmsFrmMDI

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' InitializeComponent creates the designer controls, so it has to run before any other code
    ''' touches a menu item or status label.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if disposing the designer
        ' components throws.
        Try
            ' components stays Nothing unless the designer added non-control components, so it is
            ' checked before use.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the database named by My.Settings.DatabasePath (a relative path is taken from the
    ''' application base folder, which is the program folder, and a test run's own folder),
    ''' creating it when missing, fills the status labels and builds the home dashboard, which
    ''' reads the user label and the connection.
    ''' </summary>
    Private Sub pmsFrmMDI_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' MdiForm is set first, so it already refers to this window while the database and
        ' dashboard steps below run.
        MdiForm = Me
        Dim dbPath As String = My.Settings.DatabasePath
        ' A relative setting is joined to the application base folder. For example, "data\pms.mdb"
        ' under base folder "C:\App\" becomes "C:\App\data\pms.mdb". A rooted path is used
        ' unchanged.
        If Not Path.IsPathRooted(dbPath) Then dbPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dbPath)
        ' The database is created only when the file is absent, and an existing file is opened as
        ' it is. The creator gets the path directly because the connection string is not built
        ' until the next line.
        If Not File.Exists(dbPath) Then mdlCommon.pmsCreateDatabase(dbPath)
        ' The connection string always uses the resolved absolute path, never the raw setting, so
        ' later connections do not depend on the current directory.
        mdlCommon.pmsConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath

        tssUser.Text = "User: " & Environment.UserName
        ' The status strip shows only the file name, and the tooltip on the next line carries the
        ' full resolved path.
        tspDatabase.Text = Path.GetFileName(dbPath)
        tspDatabase.ToolTipText = dbPath
        ' pmsRegNo is the product registration; it stays empty, so the program runs as the demo.
        tssRegNo.Text = If(pmsRegNo = "", "Unregistered (Demo)", "Registration No: " & pmsRegNo)

        ' The tspInterNet status item is passed here so that routine can update it.
        dorlelioMDIInterNetConnection(tspInterNet)
        ' The dashboard reads the user label and the connection, so this call has to come after
        ' both have been set above.
        InitGstrAutomaticHomeButton()
        ' Mono raises no MdiChildActivate when the last child closes; the MDI client's
        ' ControlRemoved comes in both runtimes.
        AddHandler Controls.OfType(Of MdiClient)().First().ControlRemoved, AddressOf GstrAutoHomeMdiChildActivate
    End Sub

    ''' <summary>
    ''' Every job runs in a new maximized frmGSTNew inside this window.
    ''' </summary>
    Private Function NewGstChild() As frmGSTNew
        ' Each call builds a new form, and nothing looks for an open one, so choosing the same
        ' menu item twice gives two children.
        Dim frmGst As frmGSTNew
        frmGst = New frmGSTNew
        ' MdiParent is set before Show so the child opens inside this window rather than as a
        ' separate top-level form.
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        Return frmGst
    End Function

    '---GSTR-1-----------------------------------------------------------------------------------
    Private Sub InvoiceTypeWiseReportsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles InvoiceTypeWiseReportsToolStripMenuItem.Click
        ' NewGstChild is evaluated before the mdlGSTR routine runs. If the routine raises an
        ' error, the message box appears and the already-shown child stays open. Exit Sub keeps
        ' the normal path from reaching the message box.
        On Error GoTo DataFailed
        mdlGSTR.GSTR1_WindowReports(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub InvoiceTypeWiseReportsToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles InvoiceTypeWiseReportsToolStripMenuItem1.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR1_CrystalReport(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GenerateExcelForEWayBillToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GenerateExcelForEWayBillToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR1_GenerateExcelForEWayBill(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    '---GSTR-2-----------------------------------------------------------------------------------
    Private Sub GenerateGSTR2OfflineUtilityToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GenerateGSTR2OfflineUtilityToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR2_GenerateGSTR2OfflineUtility(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    ''' <summary>
    ''' The five data-preparation items differ only in their Tag (ALL, INVOICES, DEBITCREDIT, RTI,
    ''' AT), which is passed on with the Text.
    ''' </summary>
    Private Sub AllToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles AllToolStripMenuItem1.Click, InvoicesToolStripMenuItem1.Click, CreditDebitNoteToolStripMenuItem1.Click, ReverseTaxInputToolStripMenuItem1.Click, AdvanceTaxReceiptToolStripMenuItem1.Click
        On Error GoTo DataFailed
        ' sender is typed Object, so Text and Tag are resolved late at run time. A sender lacking
        ' them raises an error that goes to DataFailed.
        mdlGSTR.GSTR2_All(NewGstChild(), sender.Text, sender.Tag)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub InvoiceTypeWiseReportsToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles InvoiceTypeWiseReportsToolStripMenuItem2.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR2_WindowReports(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    '---GSTR-3-----------------------------------------------------------------------------------
    Private Sub GSTR3BReportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GSTR3BReportToolStripMenuItem.Click
        On Error GoTo DataFailed
        ' The menu always asks for the "All" variant of the 3B report; no other argument is passed
        ' from this window.
        mdlGSTR.GSTR3_GSTR3BReport(NewGstChild(), "All")
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GSTR3ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles GSTR3ToolStripMenuItem2.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR3_GSTR3T(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GSTR3BExcelUtilityToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GSTR3BExcelUtilityToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR3_GSTR3BExcelUtility(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GSTR3BExcelUtilityAutoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GSTR3BExcelUtilityAutoToolStripMenuItem.Click
        ' The dialog is shown modally before On Error is set, so errors it raises are not caught
        ' by this handler. Cancelling returns before any child is created.
        Dim dlg As New pmsFrmGSTR3BAutoGenerate
        If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        On Error GoTo DataFailed
        ' dlg.Options is read only after OK, so the routine receives the choices the user
        ' confirmed.
        mdlGSTR.GSTR3_GSTR3BExcelUtility_Auto(NewGstChild(), dlg.Options)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    '---GSTR-4 / GSTR-9---------------------------------------------------------------------------
    Private Sub GSTR4OfflineUtilityToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GSTR4OfflineUtilityToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR4_GSTR4OfflineUtility(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GSTR4ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles GSTR4ToolStripMenuItem1.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR4_GSTR4(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GRAPHDemoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GRAPHDemoToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR4_GRAPHDemo(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GRAPHDemo2ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GRAPHDemo2ToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR4_GRAPHDEMO2(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub DashboardToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DashboardToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR4_Dashboard(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GenerateExcelForOfflineUtilityToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles GenerateExcelForOfflineUtilityToolStripMenuItem1.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR9_GenerateExcelForOfflineUtility(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        ' Closing the MDI parent also closes every open child form.
        Me.Close()
    End Sub

    '---GST Report-------------------------------------------------------------------------------
    Private Sub HSNSummaryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HSNSummaryToolStripMenuItem.Click
        On Error GoTo DataFailed
        ' HSNSummaryToolStripMenuItem calls the OUT routine, and HSNSummaryToolStripMenuItem1
        ' below calls the IN routine. The bill-copy pair follows the same pattern.
        mdlGSTR.GSTR_HSNSUMMARYOUTREPORT(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub HSNBillCopyDateWiseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HSNBillCopyDateWiseToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR_HSNBILLCOPYOUTREPORT(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub HSNSummaryToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles HSNSummaryToolStripMenuItem1.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR_HSNSUMMARYINREPORT(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub HSNBillCopyDateWiseToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles HSNBillCopyDateWiseToolStripMenuItem1.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR_HSNBILLCOPYINREPORT(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub TaxStructureListToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TaxStructureListToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GSTR_TaxStructureListReport(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub HSNWiseTaxListWithTaxPlanToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HSNWiseTaxListWithTaxPlanToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_HsnWiseTaxListWithTaxPlan(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub ReverseChargeReportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReverseChargeReportToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_ReverseChargeReport(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub AdjustedToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AdjustedToolStripMenuItem.Click
        On Error GoTo DataFailed
        ' The advance-receipt items come in three variants (adjusted, unadjusted, all), and the
        ' advance-payment items repeat that split with their own routines.
        mdlGSTR.GstR_AdvanceReceiptReportAdjusted(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub UnAdjustedToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UnAdjustedToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_AdvanceReceiptReportUnAdjusted(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub ALLToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ALLToolStripMenuItem2.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_AdvanceReceiptReportAll(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub AdjustedToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles AdjustedToolStripMenuItem1.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_AdvPaymentReportAdjusted(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub UnAdjustedToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles UnAdjustedToolStripMenuItem1.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_AdvPaymentReportUnAdjusted(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub ALLToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles ALLToolStripMenuItem3.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_AdvPaymentReportAll(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub INTERINTRASTATEINOUTReportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles INTERINTRASTATEINOUTReportToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_InterstateInOut(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GSTInputOutputReportToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GSTInputOutputReportToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_InputOutputReport(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GSTLedgerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GSTLedgerToolStripMenuItem.Click
        On Error GoTo DataFailed
        mdlGSTR.GstR_ElectronicCashLedger(NewGstChild())
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    '---GST Reporting (hidden menu)---------------------------------------------------------------
    ''' <summary>
    ''' The item names GSTR1/2/3 select the same GST type in asFrmGST's cmbGSTType.
    ''' </summary>
    Private Sub GSTR1ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GSTR1ToolStripMenuItem.Click, GSTR2ToolStripMenuItem.Click, GSTR3ToolStripMenuItem.Click
        ' asFrmGST is created directly rather than through NewGstChild, so it opens at its own
        ' size, not maximized.
        Dim frm As New asFrmGST
        frm.MdiParent = Me
        frm.Show()
        ' Mid takes the fifth character of the item name: "GSTR2ToolStripMenuItem" gives "2", so
        ' the text becomes "GSTR-2". Renaming an item breaks this mapping. Text is set after Show,
        ' so it overrides anything the form's Load put in cmbGSTType.
        frm.cmbGSTType.Text = "GSTR-" & Mid(CType(sender, ToolStripMenuItem).Name, 5, 1)
    End Sub

    '---Settings / Help--------------------------------------------------------------------------
    Private Sub GSTParametersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GSTParametersToolStripMenuItem.Click
        Dim GSTSetting As New pmsFrmGSTParameter
        GSTSetting.MdiParent = Me
        ' MRV_CreditSetting4regunregparty receives the form and the connection string before Show,
        ' so its settings are in place when the form first appears.
        MRV_CreditSetting4regunregparty(GSTSetting, pmsConnectionString)
        GSTSetting.Show()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        ' The box reads the current status-label texts at click time, so the registration line
        ' matches what Load wrote into tssRegNo.
        MessageBox.Show(Me, "PMS GST Service" & vbCrLf &
            "GSTR-1/2/3B/4/9 returns, e-Invoice, e-Way Bill and GST reports." & vbCrLf & vbCrLf &
            ToolStripStatusLabel.Text & vbCrLf & tssRegNo.Text,
            "About PMS GST Service", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub MenuStrip_MouseHover(sender As Object, e As EventArgs) Handles MenuStrip.MouseHover
        ' MouseHover fires only after the pointer rests on the strip, so the Snow tint comes
        ' slightly later than entry; MouseLeave restores White.
        MenuStrip.BackColor = Color.Snow
    End Sub

    Private Sub MenuStrip_MouseLeave(sender As Object, e As EventArgs) Handles MenuStrip.MouseLeave
        MenuStrip.BackColor = Color.White
    End Sub

End Class
