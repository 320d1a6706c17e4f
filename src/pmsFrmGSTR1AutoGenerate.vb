''' <summary>
''' Options dialog of the GSTR-1 Excel For Offline Utility 2.2 (Auto) job, the GSTR-1 counterpart
''' of pmsFrmGSTR3BAutoGenerate. Options is set only by Generate, with DialogResult.OK.
''' </summary>
Public Class pmsFrmGSTR1AutoGenerate
    Inherits Form

    Private ReadOnly dtpFromDate As DateTimePicker
    Private ReadOnly dtpToDate As DateTimePicker
    Private ReadOnly chkRegisteredCredit As CheckBox
    Private ReadOnly chkUnregisteredCredit As CheckBox
    Private ReadOnly cmbSupplyOption As ComboBox
    Private ReadOnly rdoValidate As RadioButton
    Private ReadOnly rdoContinueAnyway As RadioButton
    Private ReadOnly chkGenerateJson As CheckBox
    Private ReadOnly chkConfirm As CheckBox
    Private ReadOnly btnGenerate As Button
    Private ReadOnly btnCancel As Button

    ''' <summary>
    ''' Stays Nothing until Generate_Click passes the date check, so a cancelled or closed dialog
    ''' leaves it Nothing and callers should read it only after ShowDialog returns OK.
    ''' </summary>
    Private _Options As GSTR1AutoGenerateOptions

    Public ReadOnly Property Options As GSTR1AutoGenerateOptions
        Get
            Return _Options
        End Get
    End Property

    ''' <summary>
    ''' Builds every control in code; each input starts from a fresh GSTR1AutoGenerateOptions, so
    ''' the dialog opens with the same values that type holds by default.
    ''' </summary>
    Public Sub New()
        ' The controls start from the defaults of a new options object.
        Dim defaults As New GSTR1AutoGenerateOptions
        Text = "GSTR-1 Excel For Offline Utility 2.2 (Auto)"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        BackColor = Color.FromArgb(246, 248, 252)
        ClientSize = New Size(640, 400)
        Font = New Font("Segoe UI", 9.0!, FontStyle.Regular)

        ' Bounds reads ClientSize, so the header spans the full 640 px only because ClientSize is
        ' set above it.
        Dim header As New Label With {
            .Text = "GSTR-1 Excel Utility Auto",
            .Font = New Font("Segoe UI", 15.0!, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter,
            .BackColor = Color.FromArgb(255, 213, 0),
            .Bounds = New Rectangle(0, 0, ClientSize.Width, 56)
        }

        Dim dateGroup As New GroupBox With {.Text = "Report Date", .Bounds = New Rectangle(16, 66, 608, 56)}
        ' Both pickers show day/month/year; only their date part is used later.
        dtpFromDate = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Value = defaults.FromDate, .Bounds = New Rectangle(90, 22, 130, 22)}
        dtpToDate = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Value = defaults.ToDate, .Bounds = New Rectangle(360, 22, 130, 22)}
        dateGroup.Controls.AddRange(New Control() {
            New Label With {.Text = "From Date", .Location = New Point(14, 25), .AutoSize = True}, dtpFromDate,
            New Label With {.Text = "To Date", .Location = New Point(296, 25), .AutoSize = True}, dtpToDate})

        Dim creditGroup As New GroupBox With {.Text = "Credit Note Selection", .Bounds = New Rectangle(16, 128, 608, 52)}
        chkRegisteredCredit = New CheckBox With {.Text = "Registered Party Report (Include Credit)", .Checked = defaults.RegisteredPartyIncludeCredit, .Bounds = New Rectangle(14, 20, 270, 24)}
        chkUnregisteredCredit = New CheckBox With {.Text = "UnRegistered Party Report (Include Credit)", .Checked = defaults.UnregisteredPartyIncludeCredit, .Bounds = New Rectangle(296, 20, 290, 24)}
        creditGroup.Controls.AddRange(New Control() {chkRegisteredCredit, chkUnregisteredCredit})

        ' The entries are in SupplyOptionIndex order (GSTR1AutoGenerateOptions.SupplyOption*).
        Dim supplyGroup As New GroupBox With {.Text = "Exempted / Nil Rated / Non-GST Supplies", .Bounds = New Rectangle(16, 186, 608, 52)}
        cmbSupplyOption = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Bounds = New Rectangle(14, 20, 576, 24)}
        cmbSupplyOption.Items.AddRange(New Object() {"Include None",
            "Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN", "Include Exempted & Nilrated Only In HSN",
            "Include Only Exempted In B2B & B2CL & B2CS And HSN", "Include Exempted Only In HSN",
            "Include Only Nilrated In B2B & B2CL & B2CS And HSN", "Include NilratedOnly In HSN",
            "Include Only Non-Gst In B2B & B2CL & B2CS And HSN", "Include Non-Gst Only In HSN",
            "HSN Summary From B2B Only"})
        ' The default index must lie in 0 to 9, one per entry above, or setting SelectedIndex
        ' throws; DropDownList keeps the user to those entries.
        cmbSupplyOption.SelectedIndex = defaults.SupplyOptionIndex
        supplyGroup.Controls.Add(cmbSupplyOption)

        Dim validationGroup As New GroupBox With {.Text = "Validation", .Bounds = New Rectangle(16, 244, 608, 52)}
        ' Both radio buttons sit in validationGroup, so the user can choose only one of them;
        ' Generate_Click copies each state into its own option.
        rdoValidate = New RadioButton With {.Text = "Validate and stop if errors found", .Checked = defaults.ValidateBeforeGenerate, .Bounds = New Rectangle(14, 20, 250, 24)}
        rdoContinueAnyway = New RadioButton With {.Text = "Continue anyway", .Checked = defaults.ContinueAnyway, .Bounds = New Rectangle(296, 20, 200, 24)}
        validationGroup.Controls.AddRange(New Control() {rdoValidate, rdoContinueAnyway})

        chkGenerateJson = New CheckBox With {.Text = "Generate JSON for the GST portal", .Checked = defaults.GenerateJson, .Bounds = New Rectangle(22, 302, 300, 24)}
        chkConfirm = New CheckBox With {
            .Text = "Yes, everything OK. Generate GSTR-1 Excel report.",
            .ForeColor = Color.FromArgb(0, 110, 35),
            .Font = New Font(Font, FontStyle.Bold),
            .Bounds = New Rectangle(22, 328, 400, 24)
        }
        ' The lambda reads btnGenerate, which is assigned two lines later; it runs only when the
        ' box is toggled after the constructor ends, so the field is set by then. Generate stays
        ' disabled until the user confirms.
        AddHandler chkConfirm.CheckedChanged, Sub() btnGenerate.Enabled = chkConfirm.Checked

        ' Generate carries no DialogResult of its own; Generate_Click sets OK only after the dates
        ' pass, so a failed check leaves the dialog open.
        btnGenerate = New Button With {.Text = "Generate", .Enabled = False, .Bounds = New Rectangle(410, 358, 100, 30), .BackColor = Color.FromArgb(46, 125, 50), .Font = New Font(Font, FontStyle.Bold)}
        AddHandler btnGenerate.Click, AddressOf Generate_Click
        ' Cancel closes the dialog through its DialogResult without calling Generate_Click, so
        ' Options keeps its earlier value.
        btnCancel = New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Bounds = New Rectangle(520, 358, 100, 30), .BackColor = Color.White}

        Controls.AddRange(New Control() {header, dateGroup, creditGroup, supplyGroup, validationGroup, chkGenerateJson, chkConfirm, btnGenerate, btnCancel})
        ' Enter and Escape map to Generate and Cancel; Generate starts disabled until the
        ' confirmation box is checked.
        AcceptButton = btnGenerate
        CancelButton = btnCancel
    End Sub

    Private Sub Generate_Click(sender As Object, e As EventArgs)
        ' Only the date parts are compared, so time of day is ignored and equal dates pass; for
        ' example, a From Date and To Date of the same day make a one-day range.
        If dtpFromDate.Value.Date > dtpToDate.Value.Date Then
            MessageBox.Show(Me, "From Date cannot be greater than To Date.", "GSTR-1", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' A new object is built on each successful click; .Date drops any time of day from both
        ' bounds.
        _Options = New GSTR1AutoGenerateOptions With {
            .FromDate = dtpFromDate.Value.Date,
            .ToDate = dtpToDate.Value.Date,
            .GenerateJson = chkGenerateJson.Checked,
            .ValidateBeforeGenerate = rdoValidate.Checked,
            .ContinueAnyway = rdoContinueAnyway.Checked,
            .RegisteredPartyIncludeCredit = chkRegisteredCredit.Checked,
            .UnregisteredPartyIncludeCredit = chkUnregisteredCredit.Checked,
            .SupplyOptionIndex = cmbSupplyOption.SelectedIndex
        }
        ' Setting DialogResult on a modal form ends ShowDialog with OK, which is the only path
        ' that returns OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
