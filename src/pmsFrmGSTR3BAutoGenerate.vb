' Builds a modal dialog entirely in code that collects a report date range, two credit-note
' inclusion flags, a date basis and a validation mode, then returns them as a
' GSTR3BAutoGenerateOptions object. The constructor lays out the controls and wires their
' handlers. The credit checkboxes keep "Select All" in step with the two party options through a
' shared reentrancy flag, and the confirm checkbox decides whether Generate is enabled.
' Generate_Click checks the date order, fills Options and closes with OK, so callers should read
' Options only after ShowDialog returns OK.
Imports System.Drawing.Drawing2D

Partial Public Class pmsFrmGSTR3BAutoGenerate

    ''' <summary>
    ''' Assigned only in Generate_Click once the date check passes, so it stays Nothing if the
    ''' dialog is cancelled before any successful Generate.
    ''' </summary>
    Private _Options As GSTR3BAutoGenerateOptions
    ''' <summary>
    ''' Raised while one credit handler is setting other checkboxes, so the CheckedChanged events
    ''' those assignments fire return early instead of feeding back into each other.
    ''' </summary>
    Private _UpdatingCreditSelection As Boolean

    Public ReadOnly Property Options As GSTR3BAutoGenerateOptions
        Get
            Return _Options
        End Get
    End Property

    Public Sub New()
        Text = "GST-3B Excel Utility Auto"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(246, 248, 252)
        ClientSize = New Size(760, 500)
        Font = New Font("Segoe UI", 9.0!, FontStyle.Regular)

        Dim header As New Panel With {
            .Location = New Point(0, 0)
        }
        ' Width comes from ClientSize, so ClientSize must already be set above; with the left and
        ' right anchors the strip keeps spanning the form.
        header.Size = New Size(ClientSize.Width, 72)
        header.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        header.BackColor = Color.FromArgb(255, 213, 0)
        Dim headerTitle As New Label With {
            .Text = "GST-3B Excel Utility Auto",
            .Font = New Font("Segoe UI", 15.0!, FontStyle.Bold),
            .AutoSize = False,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Dock = DockStyle.Fill
        }
        header.Controls.Add(headerTitle)
        Controls.Add(header)

        Dim body As New Panel With {
            .Location = New Point(18, 88)
        }
        ' Insets the body 18 px on each side (760 - 36 = 724 wide) and makes it 400 tall; starting
        ' at y = 88 this leaves a 12 px bottom margin.
        body.Size = New Size(ClientSize.Width - 36, ClientSize.Height - 100)
        body.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        body.AutoScroll = True
        Controls.Add(body)

        ' Groups sit at fixed tops inside body with 8 px gaps: date 0–62, credit 70–150, date
        ' basis 158–216, validation 224–282. The confirm checkbox at 296 and the buttons at 344
        ' follow below them. Captions are left empty because AddGroupTitle draws its own.
        Dim dateGroup As GroupBox = CreateGroupBox("", 0, 62)
        ' The title is added to body before the group itself, so the group box added later falls
        ' behind it in z-order and the icon and label overlap its top border.
        AddGroupTitle(body, dateGroup, "Report Date", "calendar")
        Dim lblFromDate As New Label With {
            .Text = "From Date",
            .Location = New Point(18, 29),
            .AutoSize = True,
            .Font = New Font(Font, FontStyle.Bold)
        }

        ' Both pickers start at today and show day/month/year; only the date part is read later.
        dtpFromDate = New DateTimePicker With {
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "dd/MM/yyyy",
            .Value = Date.Today
        }
        ' The picker goes inside a bordered host panel rather than straight into the group, so the
        ' panel can show the focus tint.
        Dim fromDateHost As Panel = CreateDatePickerHost(120, 20, dtpFromDate)

        Dim lblToDate As New Label With {
            .Text = "To Date",
            .Location = New Point(304, 29),
            .AutoSize = True,
            .Font = New Font(Font, FontStyle.Bold)
        }

        dtpToDate = New DateTimePicker With {
            .Format = DateTimePickerFormat.Custom,
            .CustomFormat = "dd/MM/yyyy",
            .Value = Date.Today
        }
        Dim toDateHost As Panel = CreateDatePickerHost(380, 20, dtpToDate)
        dateGroup.Controls.AddRange(New Control() {lblFromDate, fromDateHost, lblToDate, toDateHost})
        body.Controls.Add(dateGroup)

        Dim creditGroup As GroupBox = CreateGroupBox("", 70, 80)
        AddGroupTitle(body, creditGroup, "Credit Note Selection", "credit")
        ' All three start checked, which matches the rule that Select All equals Registered AND
        ' Unregistered.
        chkCreditSelectAll = New CheckBox With {
            .Text = "Select All",
            .Location = New Point(18, 22),
            .Width = 120,
            .Checked = True,
            .Font = New Font(Font, FontStyle.Bold)
        }
        chkRegisteredCredit = New CheckBox With {
            .Text = "Registered Party Report (Include Credit)",
            .Location = New Point(18, 47),
            .Width = 260,
            .Checked = True,
            .Font = New Font(Font, FontStyle.Bold)
        }
        chkUnregisteredCredit = New CheckBox With {
            .Text = "UnRegistered Party Report (Include Credit)",
            .Location = New Point(330, 47),
            .Width = 330,
            .Checked = True,
            .Font = New Font(Font, FontStyle.Bold)
        }

        ' Handlers are attached after the initial Checked values are set, so building the form
        ' fires none of them.
        AddHandler chkCreditSelectAll.CheckedChanged, AddressOf CreditSelectAll_CheckedChanged
        AddHandler chkRegisteredCredit.CheckedChanged, AddressOf CreditOption_CheckedChanged
        AddHandler chkUnregisteredCredit.CheckedChanged, AddressOf CreditOption_CheckedChanged
        creditGroup.Controls.AddRange(New Control() {chkCreditSelectAll, chkRegisteredCredit, chkUnregisteredCredit})
        body.Controls.Add(creditGroup)

        Dim dateBasisGroup As GroupBox = CreateGroupBox("", 158, 58)
        AddGroupTitle(body, dateBasisGroup, "Date Basis", "datebasis")
        ' Radio buttons in the same group box are mutually exclusive. Rec Date is the default,
        ' which gives UseInvoiceDate = False.
        rdoByRecDate = New RadioButton With {
            .Text = "By Rec Date",
            .Location = New Point(18, 25),
            .Width = 160,
            .Checked = True,
            .Font = New Font(Font, FontStyle.Bold)
        }
        rdoByInvDate = New RadioButton With {
            .Text = "By Invdate",
            .Location = New Point(250, 25),
            .Width = 160,
            .Font = New Font(Font, FontStyle.Bold)
        }
        dateBasisGroup.Controls.AddRange(New Control() {rdoByRecDate, rdoByInvDate})
        body.Controls.Add(dateBasisGroup)

        Dim validationGroup As GroupBox = CreateGroupBox("", 224, 58)
        AddGroupTitle(body, validationGroup, "Validation", "shield")
        rdoValidate = New RadioButton With {
            .Text = "Validate and stop if errors found",
            .Location = New Point(18, 25),
            .Width = 230,
            .Font = New Font(Font, FontStyle.Bold)
        }
        ' Default is Continue anyway. The two radios make ValidateBeforeGenerate and
        ' ContinueAnyway opposite values.
        rdoContinueAnyway = New RadioButton With {
            .Text = "Continue anyway",
            .Location = New Point(284, 25),
            .Width = 150,
            .Checked = True,
            .Font = New Font(Font, FontStyle.Bold)
        }
        validationGroup.Controls.AddRange(New Control() {rdoValidate, rdoContinueAnyway})
        body.Controls.Add(validationGroup)

        ' Starts unchecked, so Generate stays disabled until the user ticks it.
        chkConfirm = New CheckBox With {
            .Text = "Yes, everything OK. Generate GST-3B Excel report.",
            .Location = New Point(6, 296),
            .Width = 420,
            .ForeColor = Color.FromArgb(0, 110, 35),
            .Font = New Font(Font, FontStyle.Bold)
        }

        AddHandler chkConfirm.CheckedChanged, AddressOf Confirm_CheckedChanged
        body.Controls.Add(chkConfirm)
        btnGenerate = New Button With {
            .Text = "Generate",
            .Location = New Point(478, 344),
            .Size = New Size(116, 35),
            .Enabled = False,
            .BackColor = Color.FromArgb(46, 125, 50),
            .ForeColor = Color.Black,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font(Font, FontStyle.Bold),
            .Image = CreateIcon("generate"),
            .ImageAlign = ContentAlignment.MiddleLeft,
            .TextImageRelation = TextImageRelation.ImageBeforeText
        }
        btnGenerate.FlatAppearance.BorderSize = 0
        AddHandler btnGenerate.Click, AddressOf Generate_Click
        btnCancel = New Button With {
            .Text = "Cancel",
            .Location = New Point(602, 344),
            .Size = New Size(100, 35),
            .BackColor = Color.White,
            .ForeColor = Color.Black,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font(Font, FontStyle.Bold),
            .Image = CreateIcon("cancel"),
            .ImageAlign = ContentAlignment.MiddleLeft,
            .TextImageRelation = TextImageRelation.ImageBeforeText
        }
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(176, 190, 197)
        ' This closes the modal dialog as Cancel without running Generate_Click, leaving Options
        ' as it was.
        btnCancel.DialogResult = DialogResult.Cancel
        body.Controls.AddRange(New Control() {btnGenerate, btnCancel})

        ' Enter is routed to Generate and Escape to Cancel.
        AcceptButton = btnGenerate
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Every group is left-aligned in body at a fixed width of 704 and uses a bold copy of the form
    ''' font.
    ''' </summary>
    Private Function CreateGroupBox(text As String, top As Integer, height As Integer) As GroupBox
        Return New GroupBox With {
            .Text = text,
            .Location = New Point(0, top),
            .Size = New Size(704, height),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right,
            .BackColor = Color.White,
            .Font = New Font(Font, FontStyle.Bold)
        }
    End Function

    ''' <summary>
    ''' The icon and label are placed in the parent, not the group, offset from the group's corner
    ''' so they straddle its top border. For the credit group at top 70 they land at (10, 69) and
    ''' (30, 67). Their white backgrounds hide the border line behind them.
    ''' </summary>
    Private Sub AddGroupTitle(parent As Control, grp As GroupBox, title As String, iconType As String)
        Dim icon As New PictureBox With {
            .Image = CreateIcon(iconType),
            .Location = New Point(grp.Left + 10, grp.Top - 1),
            .Size = New Size(18, 18),
            .SizeMode = PictureBoxSizeMode.CenterImage,
            .BackColor = Color.White
        }
        Dim label As New Label With {
            .Text = title,
            .Location = New Point(grp.Left + 30, grp.Top - 3),
            .AutoSize = True,
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(0, 92, 175),
            .Font = New Font("Segoe UI", 9.75!, FontStyle.Bold)
        }
        parent.Controls.Add(icon)
        parent.Controls.Add(label)
        icon.BringToFront()
        label.BringToFront()
    End Sub

    ''' <summary>
    ''' The 154×30 host holds the 144×22 picker at (4, 4), leaving a small margin. Focus events
    ''' darken the host tint and lost focus restores it.
    ''' </summary>
    Private Function CreateDatePickerHost(left As Integer, top As Integer, picker As DateTimePicker) As Panel
        Dim host As New Panel With {
            .Location = New Point(left, top),
            .Size = New Size(154, 30),
            .BackColor = Color.FromArgb(232, 248, 255),
            .Padding = New Padding(3),
            .BorderStyle = BorderStyle.FixedSingle
        }
        picker.Location = New Point(4, 4)
        picker.Size = New Size(144, 22)
        picker.Font = New Font(Font, FontStyle.Bold)
        picker.CalendarMonthBackground = Color.White
        picker.CalendarTitleBackColor = Color.FromArgb(0, 92, 175)
        picker.CalendarTitleForeColor = Color.White
        AddHandler picker.GotFocus, Sub() host.BackColor = Color.FromArgb(207, 239, 255)
        AddHandler picker.LostFocus, Sub() host.BackColor = Color.FromArgb(232, 248, 255)
        host.Controls.Add(picker)
        Return host
    End Function

    ''' <summary>
    ''' Draws an 18×18 icon by name. ToLower makes the match case-insensitive, and an unrecognised
    ''' name returns a blank transparent bitmap. The bitmap is handed to the caller and not disposed
    ''' here.
    ''' </summary>
    Private Function CreateIcon(iconType As String) As Bitmap
        Dim bmp As New Bitmap(18, 18)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            ' Each case draws with its own disposable pens and brushes inside Using blocks so GDI
            ' objects are released per icon.
            Select Case iconType.ToLower()
                Case "calendar"
                    Using pen As New Pen(Color.FromArgb(0, 92, 175), 1.4F)
                        g.DrawRectangle(pen, 2, 4, 14, 12)
                        g.DrawLine(pen, 2, 8, 16, 8)
                    End Using
                    Using dot As New SolidBrush(Color.FromArgb(46, 125, 50))
                        g.FillRectangle(dot, 4, 2, 3, 4)
                        g.FillRectangle(dot, 11, 2, 3, 4)
                    End Using
                Case "credit"
                    Using pen As New Pen(Color.FromArgb(37, 99, 235), 1.4F)
                        g.DrawRectangle(pen, 2, 5, 14, 9)
                        g.DrawLine(pen, 3, 8, 15, 8)
                    End Using
                Case "datebasis"
                    Using pen As New Pen(Color.FromArgb(37, 99, 235), 1.4F)
                        g.DrawLine(pen, 3, 5, 15, 5)
                        g.DrawLine(pen, 3, 9, 15, 9)
                        g.DrawLine(pen, 3, 13, 15, 13)
                    End Using
                    Using dot As New SolidBrush(Color.FromArgb(37, 99, 235))
                        g.FillEllipse(dot, 1, 3, 3, 3)
                        g.FillEllipse(dot, 1, 7, 3, 3)
                        g.FillEllipse(dot, 1, 11, 3, 3)
                    End Using
                Case "shield"
                    Using pen As New Pen(Color.FromArgb(245, 124, 0), 1.4F)
                        g.DrawPolygon(pen, New Point() {New Point(9, 2), New Point(15, 5), New Point(14, 11), New Point(9, 16), New Point(4, 11), New Point(3, 5)})
                    End Using
                    Using tick As New Pen(Color.FromArgb(46, 125, 50), 1.6F)
                        g.DrawLine(tick, 6, 9, 8, 11)
                        g.DrawLine(tick, 8, 11, 12, 7)
                    End Using
                Case "generate"
                    Using back As New SolidBrush(Color.FromArgb(200, 230, 201))
                        g.FillEllipse(back, 1, 1, 16, 16)
                    End Using
                    Using tick As New Pen(Color.White, 2.0F)
                        g.DrawLine(tick, 5, 9, 8, 12)
                        g.DrawLine(tick, 8, 12, 13, 6)
                    End Using
                Case "cancel"
                    Using pen As New Pen(Color.FromArgb(96, 112, 128), 2.0F)
                        g.DrawLine(pen, 5, 5, 13, 13)
                        g.DrawLine(pen, 13, 5, 5, 13)
                    End Using
            End Select
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Pushes Select All's state to both party options. The flag stops those two assignments from
    ''' re-entering CreditOption_CheckedChanged and recomputing Select All while the update is only
    ''' half done.
    ''' </summary>
    Private Sub CreditSelectAll_CheckedChanged(sender As Object, e As EventArgs)
        If _UpdatingCreditSelection Then Return
        _UpdatingCreditSelection = True
        chkRegisteredCredit.Checked = chkCreditSelectAll.Checked
        chkUnregisteredCredit.Checked = chkCreditSelectAll.Checked
        _UpdatingCreditSelection = False
    End Sub

    ''' <summary>
    ''' Select All becomes checked only when both options are checked. Unchecking Unregistered sets
    ''' Select All to False, and the flag keeps that change from running
    ''' CreditSelectAll_CheckedChanged, which would otherwise uncheck Registered too.
    ''' </summary>
    Private Sub CreditOption_CheckedChanged(sender As Object, e As EventArgs)
        If _UpdatingCreditSelection Then Return
        _UpdatingCreditSelection = True
        chkCreditSelectAll.Checked = chkRegisteredCredit.Checked AndAlso chkUnregisteredCredit.Checked
        _UpdatingCreditSelection = False
    End Sub

    ''' <summary>
    ''' Keeps Generate enabled exactly while the confirmation is ticked.
    ''' </summary>
    Private Sub Confirm_CheckedChanged(sender As Object, e As EventArgs)
        btnGenerate.Enabled = chkConfirm.Checked
    End Sub

    Private Sub Generate_Click(sender As Object, e As EventArgs)
        ' Compares date parts only, so equal dates pass. On failure the dialog stays open with
        ' Options unchanged.
        If dtpFromDate.Value.Date > dtpToDate.Value.Date Then
            MessageBox.Show(Me, "From Date cannot be greater than To Date.", "GST-3B", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' ReportStyle is always the fixed ReportStyleNewGstr3B constant and OpenExcelAfterGenerate
        ' is always False. The remaining fields copy the checkbox and radio states as they are at
        ' the moment of the click.
        _Options = New GSTR3BAutoGenerateOptions With {
            .FromDate = dtpFromDate.Value.Date,
            .ToDate = dtpToDate.Value.Date,
            .ReportStyle = GSTR3BAutoGenerateOptions.ReportStyleNewGstr3B,
            .RegisteredPartyIncludeCredit = chkRegisteredCredit.Checked,
            .UnregisteredPartyIncludeCredit = chkUnregisteredCredit.Checked,
            .UseInvoiceDate = rdoByInvDate.Checked,
            .ValidateBeforeGenerate = rdoValidate.Checked,
            .ContinueAnyway = rdoContinueAnyway.Checked,
            .OpenExcelAfterGenerate = False
        }
        ' Setting DialogResult makes ShowDialog return OK, which tells the caller Options is
        ' filled.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
