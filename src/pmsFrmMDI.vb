' Opens GST report jobs and builds a home dashboard for the main window that hosts them as child
' windows. Each menu handler creates a frmGSTNew, makes it a maximized child of this form, shows
' it and passes it to an mdlGSTR routine that does the work. Any failing statement in a handler
' jumps to its DataFailed label, which shows the error text. The dashboard is built once and holds
' four titled panels. Its session panel shows a clock refreshed by a one-second timer and a
' clickable report-path label, which two shared timers animate on hover and blink for attention.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.IO

Imports VB = Microsoft.VisualBasic

Partial Public Class pmsFrmMDI

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on its click handler can bind to it; its click
    ''' forwards to the home-button handler instead of opening a job window.
    ''' </summary>
    Friend WithEvents TSMI_GenerateExcelForOfflineUtilityVr22Auto As ToolStripMenuItem

    ''' <summary>
    ''' Its Click is wired in InitGstrAutomaticHomeButton to the same handler that the automatic
    ''' Vr22 menu item forwards to.
    ''' </summary>
    Private gstrAutoHomeButton As Button
    ''' <summary>
    ''' Holds the four dashboard panels. Once it is non-Nothing, InitGstrAutomaticHomeButton returns
    ''' at once, which keeps the dashboard, its handlers and its timer from being created twice.
    ''' </summary>
    Private gstrDashboardPanel As Panel
    Private gstrLeftPanel As Panel
    Private gstrHeaderPanel As Panel
    Private gstrQuickPanel As Panel
    Private gstrLatestPanel As Panel
    ''' <summary>
    ''' Filled by the dashboard timer tick, which BuildSessionPanel also calls once directly so the
    ''' label is not blank for the first second.
    ''' </summary>
    Private gstrDateTimeLabel As Label
    Private gstrDashboardTimer As Timer
    ''' <summary>
    ''' The one label the hover fade works on; a later mouse enter or leave on any label replaces
    ''' it.
    ''' </summary>
    Private reportPathHoverLabel As Label
    Private reportPathHoverTimer As Timer
    ''' <summary>
    ''' Current fade level from 0 to 100. It is not reset when the target changes, so a leave during
    ''' a fade-in runs back down from wherever the level stands.
    ''' </summary>
    Private reportPathHoverLevel As Integer
    Private reportPathHoverTarget As Integer
    ''' <summary>
    ''' The blink timer, its label and the on/off phase that each tick flips.
    ''' </summary>
    Private reportPathAttentionTimer As Timer
    Private reportPathAttentionLabel As Label
    Private reportPathAttentionIsOn As Boolean

    Private Sub ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ElectronicCreditLedgerForRegisteredPersonToolStripMenuItem.Click
        ' A failing statement, in the form or in the report routine, ends the click with its
        ' message; the job window stays open as far as it was filled.
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' The window is parented and shown maximized before the routine receives it, so whatever
        ' the routine adds appears inside this form.
        mdlGSTR.GstR_ElectronicCreditLedgerOfRegisteredPerson(frmGst)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub InvoiceTypeWiseReportsToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles InvoiceTypeWiseReportsToolStripMenuItem3.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' Same open-and-hand-over pattern; only the mdlGSTR routine differs.
        mdlGSTR.GSTR1_WindowReports_Vr1_5(frmGst)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    ''' <summary>
    ''' One handler serves two menu items, so both run the same data-validation routine.
    ''' </summary>
    Private Sub GstDataValidation_Click(sender As Object, e As EventArgs) Handles GstDataValidation.Click, DataValidationForUpdateToolStripMenuItem.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'Data Validation for update------------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        mdlGSTR.GSTR1_DataValidationForUpdate(frmGst)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub ADDITIONALREPORTToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ADDITIONALREPORTToolStripMenuItem.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'Additional Reports for GSTR------------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        mdlGSTR.GSTR1_AdditionalReports(frmGst)
        'Additional Reports For GSTR------------------------------------------------------------------------
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub ALLToolStripMenuItem4_Click(sender As Object, e As EventArgs) Handles ALLToolStripMenuItem4.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'All GSTR One------------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' sender is typed Object, so Text and Tag are resolved late bound at run time. The clicked
        ' item's own caption and Tag tell the shared routine what to build, which lets the
        ' credit/debit note, reverse tax and advance tax items make this same call. A sender
        ' without these members fails into DataFailed.
        mdlGSTR.GSTR1_All(frmGst, sender.Text, sender.Tag)
        'All GSTR One------------------------------------------------------------------------
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub CREDITDEBITNOTEToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles CREDITDEBITNOTEToolStripMenuItem2.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'All GSTR One------------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' Same call as the ALL item; only this menu item's Text and Tag differ.
        mdlGSTR.GSTR1_All(frmGst, sender.Text, sender.Tag)
        'All GSTR One------------------------------------------------------------------------
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub REVERSETAXINPUTToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles REVERSETAXINPUTToolStripMenuItem2.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'All GSTR One------------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' Same call again, driven by this item's Text and Tag.
        mdlGSTR.GSTR1_All(frmGst, sender.Text, sender.Tag)
        'All GSTR One------------------------------------------------------------------------
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub ADVANCETAXRECEIPTToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ADVANCETAXRECEIPTToolStripMenuItem2.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'All GSTR One------------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' Same call again, driven by this item's Text and Tag.
        mdlGSTR.GSTR1_All(frmGst, sender.Text, sender.Tag)
        'All GSTR One------------------------------------------------------------------------
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub HSNBILLWISEToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles HSNBILLWISEToolStripMenuItem1.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'HSN Bill Wise for GSTR 1
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' Hands the window to the HSN bill-wise routine.
        mdlGSTR.GSTR1_HSNBILLWISE(frmGst)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub FORMBToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FORMBToolStripMenuItem.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' Hands the window to the Form B routine.
        mdlGSTR.MRV_EInvoicingSystemFormB(frmGst)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub EWBPREPARATIONTOOLToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EWBPREPARATIONTOOLToolStripMenuItem.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' The three e-way bill items share this routine and differ only in the integer they pass:
        ' 1 here, 2 and 3 from the next two items.
        mdlGSTR.MRV_EWAYBILLSYSTEM(frmGst, 1)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub CEWBPREPARATIONTOOLToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CEWBPREPARATIONTOOLToolStripMenuItem.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew

        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' Passes 2 to the shared e-way bill routine.
        mdlGSTR.MRV_EWAYBILLSYSTEM(frmGst, 2)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub MASTERPREPAToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MASTERPREPAToolStripMenuItem.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' Passes 3 to the shared e-way bill routine.
        mdlGSTR.MRV_EWAYBILLSYSTEM(frmGst, 3)
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItem.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'Generate Excel for Offline Utility-----------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' The two Vr19 items call the same routine; this one passes False, and the Fast item
        ' passes True.
        mdlGSTR.GSTR1_GenerateExcelForOfflineUtility(frmGst, False)
        'Generate Excel for Offline Utility-----------------------------------------------------------------------
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItemFast_Click(sender As Object, e As EventArgs) Handles GenerateExcelForOfflineUtilityVr19LatestToolStripMenuItemFast.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        ' On Error is already active, so an error inside fnPrepairRecPos also ends in DataFailed.
        ' A False result stops the click before any window opens.
        If fnPrepairRecPos() = False Then
            MsgBox("Please Run Tax Preparation with Create data From beginning.")
            Exit Sub
        End If
        'Generate Excel for Offline Utility-----------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' Reached only after fnPrepairRecPos returned True; passes True to the shared Vr19
        ' routine.
        mdlGSTR.GSTR1_GenerateExcelForOfflineUtility(frmGst, True)
        'Generate Excel for Offline Utility-----------------------------------------------------------------------
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub Tsmi_GenerateExcelForOfflineUtilityVr20_Click(sender As Object, e As EventArgs) Handles Tsmi_GenerateExcelForOfflineUtilityVr20.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'Generate Excel for Offline Utility-----------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        ' The Vr20, Vr21 and Vr22 items each call their own mdlGSTR routine with the window alone.
        mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV20(frmGst)
        'Generate Excel for Offline Utility-----------------------------------------------------------------------

        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub


    Private Sub TSMI_GenerateExcelForOfflineUtilityVr21_Click(sender As Object, e As EventArgs) Handles TSMI_GenerateExcelForOfflineUtilityVr21.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'Generate Excel for Offline Utility-----------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV21(frmGst)
        'Generate Excel for Offline Utility-----------------------------------------------------------------------
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub TSMI_GenerateExcelForOfflineUtilityVr22Auto_Click(sender As Object, e As EventArgs) Handles TSMI_GenerateExcelForOfflineUtilityVr22Auto.Click
        ' Passes the menu item as sender with empty arguments, so the menu item and the dashboard
        ' button run the same handler.
        GstrAutoHomeButton_Click(TSMI_GenerateExcelForOfflineUtilityVr22Auto, EventArgs.Empty)
    End Sub

    Private Sub TSMI_GenerateExcelForOfflineUtilityVr22_Click(sender As Object, e As EventArgs) Handles TSMI_GenerateExcelForOfflineUtilityVr22.Click
        On Error GoTo DataFailed
        Dim frmGst As frmGSTNew
        'Generate Excel for Offline Utility-----------------------------------------------------------------------
        frmGst = New frmGSTNew
        frmGst.MdiParent = Me
        frmGst.WindowState = FormWindowState.Maximized
        frmGst.Show()
        mdlGSTR.GSTR1_GenerateExcelForOfflineUtilityV22(frmGst)
        'Generate Excel for Offline Utility-----------------------------------------------------------------------
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub


    Private Sub InitGstrAutomaticHomeButton()
        ' The panel doubles as an already-initialised flag. Without this return, a second call
        ' would attach duplicate Click, Resize and MdiChildActivate handlers and start a second
        ' timer.
        If gstrDashboardPanel IsNot Nothing Then Exit Sub
        ' Clears the form background and gives it the same peach colour as the dashboard panel, so
        ' the two blend.
        BackgroundImage = Nothing
        BackColor = Color.FromArgb(255, 225, 193)

        gstrDashboardPanel = New Panel()
        gstrDashboardPanel.BackColor = Color.FromArgb(255, 225, 193)
        ' Starts hidden; UpdateGstrAutomaticHomeButtonVisibility decides at the end whether it
        ' shows.
        gstrDashboardPanel.Visible = False

        gstrLeftPanel = CreateDashboardPanel("Session")
        ' An empty title makes CreateDashboardPanel skip the title strip, so the header panel has
        ' none.
        gstrHeaderPanel = CreateDashboardPanel("")
        gstrQuickPanel = CreateDashboardPanel("Quick Access", CreateQuickAccessHeaderIcon())
        gstrLatestPanel = CreateDashboardPanel("Latest Report Build Updates")

        gstrDashboardPanel.Controls.Add(gstrLeftPanel)
        gstrDashboardPanel.Controls.Add(gstrHeaderPanel)
        gstrDashboardPanel.Controls.Add(gstrQuickPanel)
        gstrDashboardPanel.Controls.Add(gstrLatestPanel)

        ' The Build methods fill the panels created above, so they must run after those panels
        ' exist.
        BuildSessionPanel()
        BuildHeaderPanel()
        BuildQuickAccessPanel()
        BuildLatestBuildPanel()
        Controls.Add(gstrDashboardPanel)
        ' Handlers are attached after the Build calls, so gstrAutoHomeButton must be set by then.
        AddHandler gstrAutoHomeButton.Click, AddressOf GstrAutoHomeButton_Click
        AddHandler Me.Resize, AddressOf GstrAutoHomeHost_Resize
        AddHandler MdiChildActivate, AddressOf GstrAutoHomeMdiChildActivate

        ' Ticks every 1000 ms for the life of the form.
        gstrDashboardTimer = New Timer()
        gstrDashboardTimer.Interval = 1000
        AddHandler gstrDashboardTimer.Tick, AddressOf GstrDashboardTimer_Tick
        gstrDashboardTimer.Start()

        PositionGstrAutomaticHomeButton()
        UpdateGstrAutomaticHomeButtonVisibility()
        ' Added last among the form's controls, the panel is raised to the top of the z-order so
        ' it is not covered.
        gstrDashboardPanel.BringToFront()
    End Sub

    ''' <summary>
    ''' Builds a bordered cream panel, docking a 27 px bold title strip at its top unless the title
    ''' is empty or only spaces.
    ''' </summary>
    Private Function CreateDashboardPanel(title As String, Optional titleImage As Image = Nothing) As Panel
        Dim panel As New Panel()
        panel.BackColor = Color.FromArgb(255, 250, 216)
        panel.BorderStyle = BorderStyle.FixedSingle

        If title.Trim() <> "" Then
            Dim titleLabel As Label = New Label()
            titleLabel.Text = title
            titleLabel.AutoSize = False
            titleLabel.Height = 27
            titleLabel.Dock = DockStyle.Top
            titleLabel.BackColor = Color.FromArgb(255, 236, 204)
            titleLabel.ForeColor = Color.Black
            titleLabel.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
            titleLabel.TextAlign = ContentAlignment.MiddleLeft
            ' With an icon, the text is padded to 34 px so it clears the 18 px icon drawn at x 10
            ' (ending at 28) with a 6 px gap.
            titleLabel.Padding = If(titleImage Is Nothing, New Padding(10, 0, 0, 0), New Padding(34, 0, 0, 0))

            If titleImage IsNot Nothing Then
                Dim iconBox As New PictureBox()
                iconBox.Image = ResizeDashboardImage(titleImage, 18, 18)
                ' Placed at y 4, the 18 px icon sits roughly centred in the 27 px strip (4 above,
                ' 5 below).
                iconBox.Location = New Point(10, 4)
                iconBox.Size = New Size(18, 18)
                iconBox.SizeMode = PictureBoxSizeMode.StretchImage
                iconBox.BackColor = Color.Transparent
                titleLabel.Controls.Add(iconBox)
            End If

            panel.Controls.Add(titleLabel)
        End If

        Return panel
    End Function

    Private Sub BuildSessionPanel()
        ' Clearing first lets the method rebuild the panel without stacking duplicate controls.
        gstrLeftPanel.Controls.Clear()
        gstrLeftPanel.BackColor = Color.FromArgb(255, 225, 193)

        ' Three 282 px blocks are stacked with 10 px gaps: clock at 0 (height 40), login at 50
        ' (ends 325), contact at 335 (ends 595).
        Dim currentDateTimePanel As New Panel()
        currentDateTimePanel.Location = New Point(0, 0)
        currentDateTimePanel.Size = New Size(282, 40)
        currentDateTimePanel.BackColor = Color.FromArgb(255, 239, 213)
        currentDateTimePanel.BorderStyle = BorderStyle.FixedSingle

        Dim sessionClockIcon As New PictureBox()
        sessionClockIcon.Image = My.Resources.icon_clock
        sessionClockIcon.Location = New Point(9, 7)
        sessionClockIcon.Size = New Size(26, 26)
        sessionClockIcon.SizeMode = PictureBoxSizeMode.StretchImage

        gstrDateTimeLabel = New Label()
        gstrDateTimeLabel.AutoSize = False
        gstrDateTimeLabel.Location = New Point(44, 8)
        gstrDateTimeLabel.Size = New Size(230, 22)
        gstrDateTimeLabel.BackColor = Color.Transparent
        gstrDateTimeLabel.ForeColor = Color.FromArgb(190, 30, 30)
        gstrDateTimeLabel.Font = New Font("Arial", 10.0F, FontStyle.Bold)
        gstrDateTimeLabel.TextAlign = ContentAlignment.MiddleLeft
        currentDateTimePanel.Controls.Add(sessionClockIcon)
        currentDateTimePanel.Controls.Add(gstrDateTimeLabel)

        Dim currentLoginPanel As New Panel()
        currentLoginPanel.Location = New Point(0, 50)
        currentLoginPanel.Size = New Size(282, 275)
        currentLoginPanel.BackColor = Color.FromArgb(255, 239, 213)
        currentLoginPanel.BorderStyle = BorderStyle.None
        ApplyRoundedInfoPanelStyle(currentLoginPanel)

        Dim loginGearIcon As New PictureBox()
        loginGearIcon.Image = CreateLoginGearIcon()
        loginGearIcon.Location = New Point(7, 8)
        loginGearIcon.Size = New Size(24, 24)
        loginGearIcon.SizeMode = PictureBoxSizeMode.StretchImage
        loginGearIcon.BackColor = Color.Transparent

        Dim loginHeadingLabel As New Label()
        loginHeadingLabel.Text = "Login Information"
        loginHeadingLabel.AutoSize = False
        loginHeadingLabel.Location = New Point(34, 8)
        loginHeadingLabel.Size = New Size(210, 23)
        loginHeadingLabel.BackColor = Color.Transparent
        loginHeadingLabel.ForeColor = Color.Black
        loginHeadingLabel.Font = New Font("Arial", 10.5F, FontStyle.Regular)
        loginHeadingLabel.TextAlign = ContentAlignment.MiddleLeft

        ' An empty status text falls back to "User:". The Replace calls below strip that prefix
        ' and any quotes, so an empty status shows an empty name; for example, User: "ADMIN" shows
        ' ADMIN.
        Dim loginNameText As String = If(tssUser.Text.Trim() = "", "User:", tssUser.Text.Trim())
        Dim dataFilePath As String = GetConnectionDataSource()
        ' The report path is always a fixed folder under the application's startup folder.
        Dim reportPath As String = Path.Combine(Application.StartupPath, "OPERATION\GSTUPDATE")
        currentLoginPanel.Controls.Add(loginGearIcon)
        currentLoginPanel.Controls.Add(loginHeadingLabel)
        currentLoginPanel.Controls.Add(CreateRowLabel("Login Name", 52, True))
        currentLoginPanel.Controls.Add(CreateRowValue(loginNameText.Replace("User:", "").Replace("""", "").Trim(), 52, 20, False))
        currentLoginPanel.Controls.Add(CreateRowLabel("Login Path", 80, True))
        ' Paths are broken at backslashes into lines of about 22 characters so they fit the 152 px
        ' value column; the 54 px height leaves room for about three lines.
        currentLoginPanel.Controls.Add(CreateRowValue(FormatDashboardPath(Application.StartupPath, 22), 80, 54, True))
        currentLoginPanel.Controls.Add(CreateRowLabel("Data File", 142, True))
        currentLoginPanel.Controls.Add(CreateRowValue(FormatDashboardPath(dataFilePath, 22), 142, 54, True))
        currentLoginPanel.Controls.Add(CreateRowLabel("Report Path", 204, True))
        Dim reportPathValue As Label = CreateRowValue(FormatDashboardPath(reportPath, 22), 204, 62, True)
        ' Shrinks the label to its text, so the hover background and click area cover only the
        ' path, not the whole 152 by 62 box.
        FitReportPathValueLabel(reportPathValue)
        ' Tag keeps the raw path because Text now has line breaks and may have lost leading
        ' backslashes; the click handler opens the Tag.
        reportPathValue.Tag = reportPath
        AddHandler reportPathValue.Click, AddressOf ReportPathValue_Click
        AddHandler reportPathValue.MouseEnter, AddressOf ReportPathValue_MouseEnter
        AddHandler reportPathValue.MouseLeave, AddressOf ReportPathValue_MouseLeave
        currentLoginPanel.Controls.Add(reportPathValue)
        ' The blink timer also rewrites this label's font and colours every 1200 ms, independently
        ' of the hover handlers.
        StartReportPathAttentionBlink(reportPathValue)

        Dim contactInfoPanel As New Panel()
        contactInfoPanel.Location = New Point(0, 335)
        contactInfoPanel.Size = New Size(282, 260)
        contactInfoPanel.BackColor = Color.FromArgb(255, 239, 213)
        contactInfoPanel.BorderStyle = BorderStyle.None
        ApplyRoundedInfoPanelStyle(contactInfoPanel)

        Dim businessLogo As New PictureBox()
        businessLogo.Image = My.Resources.Website_logo
        businessLogo.Location = New Point(12, 8)
        businessLogo.Size = New Size(185, 42)
        businessLogo.SizeMode = PictureBoxSizeMode.Zoom
        businessLogo.BackColor = Color.Transparent
        contactInfoPanel.Controls.Add(businessLogo)

        ' Contact lines are fixed text at set tops. Headings are bold, and the email rows step 11
        ' px apart from 202 to 246.
        contactInfoPanel.Controls.Add(CreateBrilelioContactValue("Corporate Office:", 58, True))
        contactInfoPanel.Controls.Add(CreateBrilelioContactValue("101, First Floor, Sample Street No-1,", 72, False))
        contactInfoPanel.Controls.Add(CreateBrilelioContactValue("Sample City-000001", 84, False))

        contactInfoPanel.Controls.Add(CreateBrilelioContactValue("Admin & Development Center:", 108, True))
        contactInfoPanel.Controls.Add(CreateBrilelioContactValue("202, Example Tower, Near Sample Bank", 122, False))
        contactInfoPanel.Controls.Add(CreateBrilelioContactValue("Example Road, Sample Town - 000 002", 134, False))

        contactInfoPanel.Controls.Add(CreateBrilelioContactValue("Website:", 154, True))
        contactInfoPanel.Controls.Add(CreateBrilelioContactValue("www.vendor.example", 168, False))

        contactInfoPanel.Controls.Add(CreateBrilelioContactValue("Email:", 188, True))
        AddBrilelioEmailRow(contactInfoPanel, "For Support", "support@vendor.example", 202)
        AddBrilelioEmailRow(contactInfoPanel, "For Sales", "sales@vendor.example", 213)
        AddBrilelioEmailRow(contactInfoPanel, "For Administration", "hr@vendor.example", 224)
        AddBrilelioEmailRow(contactInfoPanel, "For Development", "dev@vendor.example", 235)
        AddBrilelioEmailRow(contactInfoPanel, "For Corporate", "corp@vendor.example", 246)

        gstrLeftPanel.Controls.Add(currentDateTimePanel)
        gstrLeftPanel.Controls.Add(currentLoginPanel)
        gstrLeftPanel.Controls.Add(contactInfoPanel)
        ' Fills the clock at once instead of waiting up to a second for the first timer tick.
        GstrDashboardTimer_Tick(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Left-column caption at x 10, 100 px wide. UseMnemonic False makes an ampersand show as
    ''' itself, not as an access-key marker.
    ''' </summary>
    Private Function CreateRowLabel(ByVal text As String, ByVal top As Int32, ByVal strong As Boolean) As Label
        Dim label As New Label()
        label.Text = text
        label.AutoSize = False
        label.Location = New Point(10, top)
        label.Size = New Size(100, 18)
        label.BackColor = Color.Transparent
        label.Font = New Font("Arial", 9.0F, FontStyle.Bold)
        label.ForeColor = Color.Black
        label.UseMnemonic = False
        Return label
    End Function

    ''' <summary>
    ''' Value column at x 120 and 152 px wide, so it ends at 272 inside the 282 px panels. With wrap
    ''' set, MaximumSize pins the label to the given height.
    ''' </summary>
    Private Function CreateRowValue(ByVal text As String, ByVal top As Int32, ByVal height As Int32, ByVal wrap As Boolean) As Label
        Dim valueLabel As New Label()
        valueLabel.Text = text
        valueLabel.AutoSize = False
        valueLabel.Location = New Point(120, top)
        valueLabel.Size = New Size(152, height)
        valueLabel.BackColor = Color.Transparent
        valueLabel.Font = New Font("Arial", 7.75F, FontStyle.Regular)
        valueLabel.ForeColor = Color.Black
        valueLabel.UseMnemonic = False
        If wrap Then valueLabel.MaximumSize = New Size(152, height)
        Return valueLabel
    End Function

    ''' <summary>
    ''' Measures every line in both the regular and the bold font and keeps the wider one. Hover and
    ''' blink switch the label to bold, so sizing for bold keeps the text from clipping then.
    ''' </summary>
    Private Sub FitReportPathValueLabel(ByVal pathLabel As Label)
        If pathLabel Is Nothing Then Exit Sub

        Dim maxWidth As Integer = 152
        Dim maxHeight As Integer = pathLabel.Height
        Dim lines() As String = pathLabel.Text.Replace(vbCrLf, vbLf).Split(ChrW(10))
        Dim maxLineWidth As Integer = 0
        ' Line height is taken from "Ag", whose ascender and descender give a full line, and
        ' raised to the bold height if that is taller.
        Dim regularHeight As Integer = TextRenderer.MeasureText("Ag", pathLabel.Font, New Size(maxWidth, maxHeight), TextFormatFlags.NoPadding).Height
        Dim lineHeight As Integer = regularHeight

        Using boldFont As New Font(pathLabel.Font, FontStyle.Bold)
            lineHeight = Math.Max(lineHeight, TextRenderer.MeasureText("Ag", boldFont, New Size(maxWidth, maxHeight), TextFormatFlags.NoPadding).Height)

            For Each line As String In lines
                ' An empty line is measured as a space so it still counts toward the widest line.
                Dim testLine As String = If(line = "", " ", line)
                Dim regularSize As Size = TextRenderer.MeasureText(testLine, pathLabel.Font, New Size(maxWidth, maxHeight), TextFormatFlags.NoPadding)
                Dim boldSize As Size = TextRenderer.MeasureText(testLine, boldFont, New Size(maxWidth, maxHeight), TextFormatFlags.NoPadding)
                maxLineWidth = Math.Max(maxLineWidth, Math.Max(regularSize.Width, boldSize.Width))
            Next
        End Using

        ' Width is the widest line plus 6 px, capped at 152; height is line height times line
        ' count plus 4, capped at the starting height. For example, three lines at 13 px give 43,
        ' which fits within 62.
        pathLabel.Size = New Size(Math.Min(maxWidth, maxLineWidth + 6), Math.Min(maxHeight, lineHeight * lines.Length + 4))
        pathLabel.MaximumSize = pathLabel.Size
    End Sub

    ''' <summary>
    ''' Opens the folder stored in Tag, creating it first so a path that does not exist yet still
    ''' opens.
    ''' </summary>
    Private Sub ReportPathValue_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim pathLabel As Label = TryCast(sender, Label)
        If pathLabel Is Nothing OrElse pathLabel.Tag Is Nothing Then Exit Sub

        Dim targetPath As String = pathLabel.Tag.ToString()
        Try
            If Not Directory.Exists(targetPath) Then
                Directory.CreateDirectory(targetPath)
            End If

            Dim startInfo As New ProcessStartInfo(targetPath)
            ' UseShellExecute lets the shell open a folder path in its default viewer instead of
            ' trying to run it as a program.
            startInfo.UseShellExecute = True
            Process.Start(startInfo)
        Catch ex As Exception
            ' Any failure, whether creating or opening the folder, is shown with the path and the
            ' exception text instead of propagating.
            MessageBox.Show("Report Path open nahi ho pa raha hai." & Environment.NewLine & targetPath & Environment.NewLine & ex.Message, "PMS GST Service", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a hand cursor and bold text and fades the background up to full.
    ''' </summary>
    Private Sub ReportPathValue_MouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Dim pathLabel As Label = TryCast(sender, Label)
        If pathLabel Is Nothing Then Exit Sub

        pathLabel.Cursor = Cursors.Hand
        pathLabel.ForeColor = Color.Black
        pathLabel.Font = New Font(pathLabel.Font, FontStyle.Bold)
        StartReportPathHoverFade(pathLabel, 100)
    End Sub

    ''' <summary>
    ''' Restores the default cursor and regular text and fades the background back to 0.
    ''' </summary>
    Private Sub ReportPathValue_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Dim pathLabel As Label = TryCast(sender, Label)
        If pathLabel Is Nothing Then Exit Sub

        pathLabel.Cursor = Cursors.Default
        pathLabel.ForeColor = Color.Black
        pathLabel.Font = New Font(pathLabel.Font, FontStyle.Regular)
        StartReportPathHoverFade(pathLabel, 0)
    End Sub

    ''' <summary>
    ''' Clamps the target to 0–100. The 20 ms timer is created and hooked once, then restarted on
    ''' each call, so repeated enters and leaves only change the label and target.
    ''' </summary>
    Private Sub StartReportPathHoverFade(ByVal pathLabel As Label, ByVal targetLevel As Integer)
        reportPathHoverLabel = pathLabel
        reportPathHoverTarget = Math.Max(0, Math.Min(100, targetLevel))

        If reportPathHoverTimer Is Nothing Then
            reportPathHoverTimer = New Timer()
            reportPathHoverTimer.Interval = 20
            AddHandler reportPathHoverTimer.Tick, AddressOf ReportPathHoverTimer_Tick
        End If

        reportPathHoverTimer.Start()
    End Sub

    ''' <summary>
    ''' Resets the phase to off, so the first tick after 1200 ms turns the highlight on. The timer
    ''' is created and hooked only once.
    ''' </summary>
    Private Sub StartReportPathAttentionBlink(ByVal pathLabel As Label)
        If pathLabel Is Nothing Then Exit Sub

        reportPathAttentionLabel = pathLabel
        reportPathAttentionIsOn = False

        If reportPathAttentionTimer Is Nothing Then
            reportPathAttentionTimer = New Timer()
            reportPathAttentionTimer.Interval = 1200
            AddHandler reportPathAttentionTimer.Tick, AddressOf ReportPathAttentionTimer_Tick
        End If

        reportPathAttentionTimer.Start()
    End Sub

    ''' <summary>
    ''' Moves the level 12 points per 20 ms tick toward the target, without overshooting it. From 0
    ''' to 100 it goes 12, 24 … 96, then 100: nine ticks, about 180 ms.
    ''' </summary>
    Private Sub ReportPathHoverTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If reportPathHoverLabel Is Nothing Then
            reportPathHoverTimer.Stop()
            Exit Sub
        End If

        Dim [step] As Integer = 12
        If reportPathHoverLevel < reportPathHoverTarget Then
            reportPathHoverLevel = Math.Min(reportPathHoverTarget, reportPathHoverLevel + [step])
        ElseIf reportPathHoverLevel > reportPathHoverTarget Then
            reportPathHoverLevel = Math.Max(reportPathHoverTarget, reportPathHoverLevel - [step])
        End If

        ' At level 0 the label goes back to transparent rather than the base colour, so it matches
        ' its surroundings exactly.
        If reportPathHoverLevel <= 0 Then
            reportPathHoverLabel.BackColor = Color.Transparent
        Else
            reportPathHoverLabel.BackColor = BlendReportPathHoverColor(reportPathHoverLevel)
        End If

        ' Stops once the target is reached; the next enter or leave restarts it.
        If reportPathHoverLevel = reportPathHoverTarget Then reportPathHoverTimer.Stop()
    End Sub

    Private Sub ReportPathAttentionTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If reportPathAttentionLabel Is Nothing Then
            reportPathAttentionTimer.Stop()
            Exit Sub
        End If

        ' Each branch builds a new Font from the current one, either bold-underline with green
        ' text on pale yellow, or regular black on transparent.
        reportPathAttentionIsOn = Not reportPathAttentionIsOn
        Dim previousFont As Font = reportPathAttentionLabel.Font
        If reportPathAttentionIsOn Then
            reportPathAttentionLabel.Font = New Font(reportPathAttentionLabel.Font, FontStyle.Bold Or FontStyle.Underline)
            reportPathAttentionLabel.ForeColor = Color.FromArgb(31, 94, 59)
            reportPathAttentionLabel.BackColor = Color.FromArgb(255, 246, 205)
        Else
            reportPathAttentionLabel.Font = New Font(reportPathAttentionLabel.Font, FontStyle.Regular)
            reportPathAttentionLabel.ForeColor = Color.Black
            reportPathAttentionLabel.BackColor = Color.Transparent
        End If
        ' Disposes the font being replaced so that ticks every 1.2 seconds do not leave old font
        ' objects alive.
        If previousFont IsNot Nothing AndAlso previousFont IsNot reportPathAttentionLabel.Font Then previousFont.Dispose()
    End Sub

    ''' <summary>
    ''' Blends each channel linearly from the base colour at 0 to the hover colour at 100. At 50,
    ''' green is 239 + CInt(3.5) = 243 and blue is 213 + CInt(-4) = 209; red stays 255.
    ''' </summary>
    Private Function BlendReportPathHoverColor(ByVal level As Integer) As Color
        Dim baseColor As Color = Color.FromArgb(255, 239, 213)
        Dim hoverColor As Color = Color.FromArgb(255, 246, 205)
        Dim blendLevel As Integer = Math.Max(0, Math.Min(100, level))
        Dim red As Integer = baseColor.R + CInt((CInt(hoverColor.R) - CInt(baseColor.R)) * blendLevel / 100.0)
        Dim green As Integer = baseColor.G + CInt((CInt(hoverColor.G) - CInt(baseColor.G)) * blendLevel / 100.0)
        Dim blue As Integer = baseColor.B + CInt((CInt(hoverColor.B) - CInt(baseColor.B)) * blendLevel / 100.0)
        Return Color.FromArgb(red, green, blue)
    End Function

    ''' <summary>
    ''' Greedily packs backslash-separated parts onto a line and starts a new line when adding the
    ''' next part would pass maxLineLength. A single part longer than the limit stays whole on its
    ''' own line.
    ''' </summary>
    Private Function FormatDashboardPath(ByVal text As String, ByVal maxLineLength As Int32) As String
        Try
            If text Is Nothing Then Return ""

            Dim cleanText As String = text.Trim()
            If cleanText = "" Then Return ""

            Dim result As String = ""
            Dim currentLine As String = ""
            ' Splits on the backslash character. With limit 22, C:\Program
            ' Files\App\OPERATION\GSTUPDATE packs to "C:\Program Files\App" (20 characters),
            ' because adding \OPERATION would make 30, then "OPERATION\GSTUPDATE".
            Dim parts() As String = cleanText.Split(ChrW(&H5C))

            For Each part As String In parts
                ' The separator is put back only inside a line. A line that starts after a break
                ' carries no leading backslash, and empty parts from leading backslashes, as in a
                ' network path, drop out of the text.
                Dim piece As String = If(currentLine = "", part, "\" & part)

                If currentLine.Length > 0 AndAlso currentLine.Length + piece.Length > maxLineLength Then
                    result &= If(result = "", "", Environment.NewLine) & currentLine
                    currentLine = part
                Else
                    currentLine &= piece
                End If
            Next

            If currentLine <> "" Then
                result &= If(result = "", "", Environment.NewLine) & currentLine
            End If

            Return result

        Catch
            ' On any exception the caller gets the input unchanged.
            Return text
        End Try
    End Function

    ''' <summary>
    ''' Builds a single-line label at x 16, 250 by 20 px. UseMnemonic is left at its default, so an
    ''' ampersand in the text is treated as an access-key marker.
    ''' </summary>
    Private Function CreateBrilelioValue(ByVal text As String, ByVal top As Int32) As Label
        Dim label As New Label()
        label.Text = text
        label.AutoSize = False
        label.Location = New Point(16, top)
        label.Size = New Size(250, 20)
        label.BackColor = Color.Transparent
        label.Font = New Font("Arial", 8.25F, FontStyle.Regular)
        label.ForeColor = Color.Black
        Return label
    End Function


End Class
