Partial Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(pmsFrmGSTParameter))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Panel17 = New System.Windows.Forms.Panel()
        Me.CheckBox4 = New System.Windows.Forms.CheckBox()
        Me.Panel16 = New System.Windows.Forms.Panel()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.Panel15 = New System.Windows.Forms.Panel()
        Me.btnCompositionTaxRate = New System.Windows.Forms.Button()
        Me.txtCompositionTaxRate = New System.Windows.Forms.TextBox()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.btnB2CSLimit = New System.Windows.Forms.Button()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.txtB2CSLimit = New System.Windows.Forms.TextBox()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.btnSaveReverseCharge = New System.Windows.Forms.Button()
        Me.txtReverseChargeLimit = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.btnSaveTaxPlanAdvance = New System.Windows.Forms.Button()
        Me.ddlVHRInterState = New System.Windows.Forms.ComboBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.ddlMRTInterState = New System.Windows.Forms.ComboBox()
        Me.ddlVHRLocal = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.ddlMRTLocal = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Panel9 = New System.Windows.Forms.Panel()
        Me.cbEle = New System.Windows.Forms.CheckBox()
        Me.cmbOther = New System.Windows.Forms.ComboBox()
        Me.cmbFee = New System.Windows.Forms.ComboBox()
        Me.cmbPenalty = New System.Windows.Forms.ComboBox()
        Me.cmbInterst = New System.Windows.Forms.ComboBox()
        Me.cmbElcashLedger = New System.Windows.Forms.ComboBox()
        Me.lblGSTOther = New System.Windows.Forms.Label()
        Me.lblGSTFee = New System.Windows.Forms.Label()
        Me.btn7 = New System.Windows.Forms.Button()
        Me.lblGSTPenalty = New System.Windows.Forms.Label()
        Me.lblGSTInterest = New System.Windows.Forms.Label()
        Me.lblECLA = New System.Windows.Forms.Label()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.btn6 = New System.Windows.Forms.Button()
        Me.Panel13 = New System.Windows.Forms.Panel()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.btnCreateBillSeries = New System.Windows.Forms.Button()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtBillSeriesB = New System.Windows.Forms.TextBox()
        Me.txtBillSeriesI = New System.Windows.Forms.TextBox()
        Me.txtBillSeriesLocal = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.cbDashSlash = New System.Windows.Forms.CheckBox()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.btnUpdateSupplier = New System.Windows.Forms.Button()
        Me.btnUpdateParty = New System.Windows.Forms.Button()
        Me.cbSupplierState = New System.Windows.Forms.CheckBox()
        Me.cbPartyState = New System.Windows.Forms.CheckBox()
        Me.lblStateName = New System.Windows.Forms.Label()
        Me.cmbStateCode = New System.Windows.Forms.ComboBox()
        Me.txtStateNo = New System.Windows.Forms.TextBox()
        Me.btn5 = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.txtCashReceiptLimit = New System.Windows.Forms.TextBox()
        Me.btn4 = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.txtUnRegValue = New System.Windows.Forms.TextBox()
        Me.btn3 = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.btnRefreshTaxStructure = New System.Windows.Forms.Button()
        Me.cb28Free = New System.Windows.Forms.CheckBox()
        Me.cb12Free = New System.Windows.Forms.CheckBox()
        Me.cb5Free = New System.Windows.Forms.CheckBox()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.cb3 = New System.Windows.Forms.CheckBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btn2 = New System.Windows.Forms.Button()
        Me.cb28 = New System.Windows.Forms.CheckBox()
        Me.cb12 = New System.Windows.Forms.CheckBox()
        Me.cb5 = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cb0 = New System.Windows.Forms.CheckBox()
        Me.cb18Free = New System.Windows.Forms.CheckBox()
        Me.cb18 = New System.Windows.Forms.CheckBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.btn1 = New System.Windows.Forms.Button()
        Me.txtGSTDate = New System.Windows.Forms.MaskedTextBox()
        Me.cbGSTActivate = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.btnRepairTaxPlanStructure = New System.Windows.Forms.LinkLabel()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.btnRepairTaxPlan = New System.Windows.Forms.LinkLabel()
        Me.btnBillSeriesVerification = New System.Windows.Forms.LinkLabel()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.Panel14 = New System.Windows.Forms.Panel()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.btnTab3FillState = New System.Windows.Forms.Button()
        Me.btnOIUpdateStates = New System.Windows.Forms.Button()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.dgStateMaster = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnReject = New System.Windows.Forms.Button()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.tt1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.OFD = New System.Windows.Forms.OpenFileDialog()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewComboBoxColumn1 = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.Panel17.SuspendLayout()
        Me.Panel16.SuspendLayout()
        Me.Panel15.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.Panel10.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel9.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.Panel13.SuspendLayout()
        Me.Panel7.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.Panel14.SuspendLayout()
        CType(Me.dgStateMaster, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel11.SuspendLayout()
        Me.SuspendLayout()
        'TabControl1
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(6, 7)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(992, 530)
        Me.TabControl1.TabIndex = 1
        'TabPage1
        Me.TabPage1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.TabPage1.Controls.Add(Me.Panel17)
        Me.TabPage1.Controls.Add(Me.Panel16)
        Me.TabPage1.Controls.Add(Me.Panel15)
        Me.TabPage1.Controls.Add(Me.Panel12)
        Me.TabPage1.Controls.Add(Me.Panel10)
        Me.TabPage1.Controls.Add(Me.Panel4)
        Me.TabPage1.Controls.Add(Me.Panel9)
        Me.TabPage1.Controls.Add(Me.Panel8)
        Me.TabPage1.Controls.Add(Me.Panel7)
        Me.TabPage1.Controls.Add(Me.Panel6)
        Me.TabPage1.Controls.Add(Me.Panel5)
        Me.TabPage1.Controls.Add(Me.Panel3)
        Me.TabPage1.Controls.Add(Me.Panel2)
        Me.TabPage1.Controls.Add(Me.Panel1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(984, 504)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "GST Parameter"
        Me.TabPage1.UseVisualStyleBackColor = True
        'Panel17
        Me.Panel17.BackColor = System.Drawing.Color.White
        Me.Panel17.Controls.Add(Me.CheckBox4)
        Me.Panel17.Location = New System.Drawing.Point(661, 102)
        Me.Panel17.Name = "Panel17"
        Me.Panel17.Size = New System.Drawing.Size(317, 27)
        Me.Panel17.TabIndex = 13
        'CheckBox4
        Me.CheckBox4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.CheckBox4.Location = New System.Drawing.Point(4, 3)
        Me.CheckBox4.Name = "CheckBox4"
        Me.CheckBox4.Size = New System.Drawing.Size(310, 18)
        Me.CheckBox4.TabIndex = 1
        Me.CheckBox4.Text = "UnRegistered Party Report (Include Credit)"
        Me.CheckBox4.UseVisualStyleBackColor = True
        'Panel16
        Me.Panel16.BackColor = System.Drawing.Color.White
        Me.Panel16.Controls.Add(Me.CheckBox3)
        Me.Panel16.Location = New System.Drawing.Point(661, 69)
        Me.Panel16.Name = "Panel16"
        Me.Panel16.Size = New System.Drawing.Size(317, 27)
        Me.Panel16.TabIndex = 12
        'CheckBox3
        Me.CheckBox3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold)
        Me.CheckBox3.Location = New System.Drawing.Point(3, 3)
        Me.CheckBox3.Name = "CheckBox3"
        Me.CheckBox3.Size = New System.Drawing.Size(311, 18)
        Me.CheckBox3.TabIndex = 0
        Me.CheckBox3.Text = "Registered Party Report (Include Credit)"
        Me.CheckBox3.UseVisualStyleBackColor = True
        'Panel15
        Me.Panel15.BackColor = System.Drawing.Color.White
        Me.Panel15.Controls.Add(Me.btnCompositionTaxRate)
        Me.Panel15.Controls.Add(Me.txtCompositionTaxRate)
        Me.Panel15.Controls.Add(Me.Label32)
        Me.Panel15.Location = New System.Drawing.Point(659, 34)
        Me.Panel15.Name = "Panel15"
        Me.Panel15.Size = New System.Drawing.Size(319, 27)
        Me.Panel15.TabIndex = 11
        'btnCompositionTaxRate
        Me.btnCompositionTaxRate.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnCompositionTaxRate.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCompositionTaxRate.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnCompositionTaxRate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCompositionTaxRate.Image = CType(resources.GetObject("btnCompositionTaxRate.Image"), System.Drawing.Image)
        Me.btnCompositionTaxRate.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCompositionTaxRate.Location = New System.Drawing.Point(250, 3)
        Me.btnCompositionTaxRate.Name = "btnCompositionTaxRate"
        Me.btnCompositionTaxRate.Size = New System.Drawing.Size(66, 22)
        Me.btnCompositionTaxRate.TabIndex = 3
        Me.btnCompositionTaxRate.Text = "Save"
        Me.btnCompositionTaxRate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCompositionTaxRate.UseVisualStyleBackColor = False
        'txtCompositionTaxRate
        Me.txtCompositionTaxRate.Location = New System.Drawing.Point(176, 3)
        Me.txtCompositionTaxRate.MaxLength = 7
        Me.txtCompositionTaxRate.Name = "txtCompositionTaxRate"
        Me.txtCompositionTaxRate.Size = New System.Drawing.Size(68, 21)
        Me.txtCompositionTaxRate.TabIndex = 1
        Me.txtCompositionTaxRate.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        'Label32
        Me.Label32.AutoSize = True
        Me.Label32.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label32.Location = New System.Drawing.Point(3, 4)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(148, 15)
        Me.Label32.TabIndex = 0
        Me.Label32.Text = "Composition Tax Rate"
        'Panel12
        Me.Panel12.BackColor = System.Drawing.Color.White
        Me.Panel12.Controls.Add(Me.btnB2CSLimit)
        Me.Panel12.Controls.Add(Me.Label24)
        Me.Panel12.Controls.Add(Me.txtB2CSLimit)
        Me.Panel12.Location = New System.Drawing.Point(407, 471)
        Me.Panel12.Name = "Panel12"
        Me.Panel12.Size = New System.Drawing.Size(247, 26)
        Me.Panel12.TabIndex = 10
        'btnB2CSLimit
        Me.btnB2CSLimit.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnB2CSLimit.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnB2CSLimit.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnB2CSLimit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnB2CSLimit.Image = CType(resources.GetObject("btnB2CSLimit.Image"), System.Drawing.Image)
        Me.btnB2CSLimit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnB2CSLimit.Location = New System.Drawing.Point(162, 2)
        Me.btnB2CSLimit.Name = "btnB2CSLimit"
        Me.btnB2CSLimit.Size = New System.Drawing.Size(80, 22)
        Me.btnB2CSLimit.TabIndex = 4
        Me.btnB2CSLimit.Text = "Save"
        Me.btnB2CSLimit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnB2CSLimit.UseVisualStyleBackColor = False
        'Label24
        Me.Label24.AutoSize = True
        Me.Label24.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label24.Location = New System.Drawing.Point(3, 5)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(78, 15)
        Me.Label24.TabIndex = 0
        Me.Label24.Text = "B2CS Limit"
        Me.tt1.SetToolTip(Me.Label24, "Limits Of B2CS (Unregistered Small Invoices). " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "After This Value, All The Invoices Will " &
        "Be Treated As Large Invoice (B2CL) For Unregistered Party.")
        'txtB2CSLimit
        Me.txtB2CSLimit.Location = New System.Drawing.Point(88, 3)
        Me.txtB2CSLimit.MaxLength = 7
        Me.txtB2CSLimit.Name = "txtB2CSLimit"
        Me.txtB2CSLimit.Size = New System.Drawing.Size(61, 21)
        Me.txtB2CSLimit.TabIndex = 1
        Me.txtB2CSLimit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.tt1.SetToolTip(Me.txtB2CSLimit, "Limits Of B2CS (Unregistered Small Invoices). " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "After This Value, All The Invoices Will " &
        "Be Treated As Large Invoice (B2CL) For Unregistered Party.")
        'Panel10
        Me.Panel10.BackColor = System.Drawing.Color.White
        Me.Panel10.Controls.Add(Me.btnSaveReverseCharge)
        Me.Panel10.Controls.Add(Me.txtReverseChargeLimit)
        Me.Panel10.Controls.Add(Me.Label23)
        Me.Panel10.Location = New System.Drawing.Point(12, 470)
        Me.Panel10.Name = "Panel10"
        Me.Panel10.Size = New System.Drawing.Size(392, 28)
        Me.Panel10.TabIndex = 9
        'btnSaveReverseCharge
        Me.btnSaveReverseCharge.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnSaveReverseCharge.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSaveReverseCharge.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnSaveReverseCharge.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveReverseCharge.Image = CType(resources.GetObject("btnSaveReverseCharge.Image"), System.Drawing.Image)
        Me.btnSaveReverseCharge.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSaveReverseCharge.Location = New System.Drawing.Point(331, 3)
        Me.btnSaveReverseCharge.Name = "btnSaveReverseCharge"
        Me.btnSaveReverseCharge.Size = New System.Drawing.Size(58, 22)
        Me.btnSaveReverseCharge.TabIndex = 3
        Me.btnSaveReverseCharge.Text = "Save"
        Me.btnSaveReverseCharge.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnSaveReverseCharge.UseVisualStyleBackColor = False
        'txtReverseChargeLimit
        Me.txtReverseChargeLimit.Location = New System.Drawing.Point(264, 3)
        Me.txtReverseChargeLimit.MaxLength = 7
        Me.txtReverseChargeLimit.Name = "txtReverseChargeLimit"
        Me.txtReverseChargeLimit.Size = New System.Drawing.Size(61, 21)
        Me.txtReverseChargeLimit.TabIndex = 1
        Me.txtReverseChargeLimit.Text = "5000"
        Me.txtReverseChargeLimit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        'Label23
        Me.Label23.AutoSize = True
        Me.Label23.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label23.Location = New System.Drawing.Point(3, 4)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(260, 15)
        Me.Label23.TabIndex = 0
        Me.Label23.Text = "Reverse Charge Gross (Purchase Entry)"
        'Panel4
        Me.Panel4.BackColor = System.Drawing.Color.White
        Me.Panel4.Controls.Add(Me.btnSaveTaxPlanAdvance)
        Me.Panel4.Controls.Add(Me.ddlVHRInterState)
        Me.Panel4.Controls.Add(Me.Label19)
        Me.Panel4.Controls.Add(Me.ddlMRTInterState)
        Me.Panel4.Controls.Add(Me.ddlVHRLocal)
        Me.Panel4.Controls.Add(Me.Label12)
        Me.Panel4.Controls.Add(Me.Label18)
        Me.Panel4.Controls.Add(Me.ddlMRTLocal)
        Me.Panel4.Controls.Add(Me.Label17)
        Me.Panel4.Controls.Add(Me.Label10)
        Me.Panel4.Controls.Add(Me.Label4)
        Me.Panel4.Controls.Add(Me.Label21)
        Me.Panel4.Controls.Add(Me.Label20)
        Me.Panel4.Location = New System.Drawing.Point(12, 388)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(641, 78)
        Me.Panel4.TabIndex = 8
        'btnSaveTaxPlanAdvance
        Me.btnSaveTaxPlanAdvance.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnSaveTaxPlanAdvance.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnSaveTaxPlanAdvance.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnSaveTaxPlanAdvance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveTaxPlanAdvance.Image = CType(resources.GetObject("btnSaveTaxPlanAdvance.Image"), System.Drawing.Image)
        Me.btnSaveTaxPlanAdvance.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnSaveTaxPlanAdvance.Location = New System.Drawing.Point(562, 4)
        Me.btnSaveTaxPlanAdvance.Name = "btnSaveTaxPlanAdvance"
        Me.btnSaveTaxPlanAdvance.Size = New System.Drawing.Size(75, 45)
        Me.btnSaveTaxPlanAdvance.TabIndex = 10
        Me.btnSaveTaxPlanAdvance.Text = "Save"
        Me.btnSaveTaxPlanAdvance.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSaveTaxPlanAdvance.UseVisualStyleBackColor = False
        'ddlVHRInterState
        Me.ddlVHRInterState.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlVHRInterState.FormattingEnabled = True
        Me.ddlVHRInterState.Location = New System.Drawing.Point(431, 28)
        Me.ddlVHRInterState.Name = "ddlVHRInterState"
        Me.ddlVHRInterState.Size = New System.Drawing.Size(130, 21)
        Me.ddlVHRInterState.TabIndex = 9
        'Label19
        Me.Label19.AutoSize = True
        Me.Label19.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label19.Location = New System.Drawing.Point(363, 29)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(63, 15)
        Me.Label19.TabIndex = 8
        Me.Label19.Text = "Inter-State"
        'ddlMRTInterState
        Me.ddlMRTInterState.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlMRTInterState.FormattingEnabled = True
        Me.ddlMRTInterState.Location = New System.Drawing.Point(431, 4)
        Me.ddlMRTInterState.Name = "ddlMRTInterState"
        Me.ddlMRTInterState.Size = New System.Drawing.Size(130, 21)
        Me.ddlMRTInterState.TabIndex = 4
        'ddlVHRLocal
        Me.ddlVHRLocal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlVHRLocal.FormattingEnabled = True
        Me.ddlVHRLocal.Location = New System.Drawing.Point(217, 27)
        Me.ddlVHRLocal.Name = "ddlVHRLocal"
        Me.ddlVHRLocal.Size = New System.Drawing.Size(144, 21)
        Me.ddlVHRLocal.TabIndex = 7
        'Label12
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(363, 5)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(63, 15)
        Me.Label12.TabIndex = 3
        Me.Label12.Text = "Inter-State"
        'Label18
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(149, 28)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(63, 15)
        Me.Label18.TabIndex = 6
        Me.Label18.Text = "Intra-State"
        'ddlMRTLocal
        Me.ddlMRTLocal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlMRTLocal.FormattingEnabled = True
        Me.ddlMRTLocal.Location = New System.Drawing.Point(217, 3)
        Me.ddlMRTLocal.Name = "ddlMRTLocal"
        Me.ddlMRTLocal.Size = New System.Drawing.Size(144, 21)
        Me.ddlMRTLocal.TabIndex = 2
        'Label17
        Me.Label17.AutoSize = True
        Me.Label17.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.Location = New System.Drawing.Point(1, 27)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(153, 15)
        Me.Label17.TabIndex = 5
        Me.Label17.Text = "Advance Tax (Voucher)"
        'Label10
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(149, 4)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(63, 15)
        Me.Label10.TabIndex = 1
        Me.Label10.Text = "Intra-State"
        'Label4
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(1, 4)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(143, 15)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Advance Tax (Money)"
        'Label21
        Me.Label21.AutoSize = True
        Me.Label21.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.ForeColor = System.Drawing.Color.Red
        Me.Label21.Location = New System.Drawing.Point(3, 51)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(45, 13)
        Me.Label21.TabIndex = 10
        Me.Label21.Text = "NOTE:"
        'Label20
        Me.Label20.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label20.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label20.Location = New System.Drawing.Point(54, 50)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(542, 27)
        Me.Label20.TabIndex = 9
        Me.Label20.Text = "These Tax Plan Will Work Only When No Tax Plan Assigned For The Product In Advance" &
            " Reciept/Payment. (Tax Rate Should Be 18%)"
        'Panel9
        Me.Panel9.BackColor = System.Drawing.Color.White
        Me.Panel9.Controls.Add(Me.cbEle)
        Me.Panel9.Controls.Add(Me.cmbOther)
        Me.Panel9.Controls.Add(Me.cmbFee)
        Me.Panel9.Controls.Add(Me.cmbPenalty)
        Me.Panel9.Controls.Add(Me.cmbInterst)
        Me.Panel9.Controls.Add(Me.cmbElcashLedger)
        Me.Panel9.Controls.Add(Me.lblGSTOther)
        Me.Panel9.Controls.Add(Me.lblGSTFee)
        Me.Panel9.Controls.Add(Me.btn7)
        Me.Panel9.Controls.Add(Me.lblGSTPenalty)
        Me.Panel9.Controls.Add(Me.lblGSTInterest)
        Me.Panel9.Controls.Add(Me.lblECLA)
        Me.Panel9.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Panel9.Location = New System.Drawing.Point(222, 238)
        Me.Panel9.Name = "Panel9"
        Me.Panel9.Size = New System.Drawing.Size(431, 149)
        Me.Panel9.TabIndex = 7
        'cbEle
        Me.cbEle.AutoSize = True
        Me.cbEle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbEle.Location = New System.Drawing.Point(6, 124)
        Me.cbEle.Name = "cbEle"
        Me.cbEle.Size = New System.Drawing.Size(243, 19)
        Me.cbEle.TabIndex = 10
        Me.cbEle.Tag = "3"
        Me.cbEle.Text = "Use Above Name As An Account If Blank"
        Me.cbEle.UseVisualStyleBackColor = True
        'cmbOther
        Me.cmbOther.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOther.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbOther.FormattingEnabled = True
        Me.cmbOther.Location = New System.Drawing.Point(212, 98)
        Me.cmbOther.Name = "cmbOther"
        Me.cmbOther.Size = New System.Drawing.Size(215, 21)
        Me.cmbOther.TabIndex = 9
        'cmbFee
        Me.cmbFee.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFee.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbFee.FormattingEnabled = True
        Me.cmbFee.Location = New System.Drawing.Point(212, 75)
        Me.cmbFee.Name = "cmbFee"
        Me.cmbFee.Size = New System.Drawing.Size(215, 21)
        Me.cmbFee.TabIndex = 7
        'cmbPenalty
        Me.cmbPenalty.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPenalty.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbPenalty.FormattingEnabled = True
        Me.cmbPenalty.Location = New System.Drawing.Point(212, 52)
        Me.cmbPenalty.Name = "cmbPenalty"
        Me.cmbPenalty.Size = New System.Drawing.Size(215, 21)
        Me.cmbPenalty.TabIndex = 5
        'cmbInterst
        Me.cmbInterst.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbInterst.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbInterst.FormattingEnabled = True
        Me.cmbInterst.Location = New System.Drawing.Point(212, 29)
        Me.cmbInterst.Name = "cmbInterst"
        Me.cmbInterst.Size = New System.Drawing.Size(215, 21)
        Me.cmbInterst.TabIndex = 3
        'cmbElcashLedger
        Me.cmbElcashLedger.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbElcashLedger.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbElcashLedger.FormattingEnabled = True
        Me.cmbElcashLedger.Location = New System.Drawing.Point(212, 7)
        Me.cmbElcashLedger.Name = "cmbElcashLedger"
        Me.cmbElcashLedger.Size = New System.Drawing.Size(215, 21)
        Me.cmbElcashLedger.TabIndex = 1
        'lblGSTOther
        Me.lblGSTOther.AutoSize = True
        Me.lblGSTOther.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGSTOther.Location = New System.Drawing.Point(4, 98)
        Me.lblGSTOther.Name = "lblGSTOther"
        Me.lblGSTOther.Size = New System.Drawing.Size(164, 15)
        Me.lblGSTOther.TabIndex = 8
        Me.lblGSTOther.Text = "Electronic Other Account"
        'lblGSTFee
        Me.lblGSTFee.AutoSize = True
        Me.lblGSTFee.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGSTFee.Location = New System.Drawing.Point(4, 75)
        Me.lblGSTFee.Name = "lblGSTFee"
        Me.lblGSTFee.Size = New System.Drawing.Size(153, 15)
        Me.lblGSTFee.TabIndex = 6
        Me.lblGSTFee.Text = "Electronic Fee Account"
        'btn7
        Me.btn7.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btn7.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn7.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn7.Image = CType(resources.GetObject("btn7.Image"), System.Drawing.Image)
        Me.btn7.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn7.Location = New System.Drawing.Point(337, 124)
        Me.btn7.Name = "btn7"
        Me.btn7.Size = New System.Drawing.Size(90, 21)
        Me.btn7.TabIndex = 11
        Me.btn7.Text = "Save"
        Me.btn7.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btn7.UseVisualStyleBackColor = False
        'lblGSTPenalty
        Me.lblGSTPenalty.AutoSize = True
        Me.lblGSTPenalty.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGSTPenalty.Location = New System.Drawing.Point(4, 52)
        Me.lblGSTPenalty.Name = "lblGSTPenalty"
        Me.lblGSTPenalty.Size = New System.Drawing.Size(180, 15)
        Me.lblGSTPenalty.TabIndex = 4
        Me.lblGSTPenalty.Text = "Electronic Penalty  Account"
        'lblGSTInterest
        Me.lblGSTInterest.AutoSize = True
        Me.lblGSTInterest.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGSTInterest.Location = New System.Drawing.Point(3, 29)
        Me.lblGSTInterest.Name = "lblGSTInterest"
        Me.lblGSTInterest.Size = New System.Drawing.Size(177, 15)
        Me.lblGSTInterest.TabIndex = 2
        Me.lblGSTInterest.Text = "Electronic Interest Account"
        'lblECLA
        Me.lblECLA.AutoSize = True
        Me.lblECLA.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblECLA.Location = New System.Drawing.Point(3, 7)
        Me.lblECLA.Name = "lblECLA"
        Me.lblECLA.Size = New System.Drawing.Size(210, 15)
        Me.lblECLA.TabIndex = 0
        Me.lblECLA.Text = "Electronic Cash Ledger Account"
        'Panel8
        Me.Panel8.BackColor = System.Drawing.Color.White
        Me.Panel8.Controls.Add(Me.btn6)
        Me.Panel8.Controls.Add(Me.Panel13)
        Me.Panel8.Controls.Add(Me.btnCreateBillSeries)
        Me.Panel8.Controls.Add(Me.Label16)
        Me.Panel8.Controls.Add(Me.txtBillSeriesB)
        Me.Panel8.Controls.Add(Me.txtBillSeriesI)
        Me.Panel8.Controls.Add(Me.txtBillSeriesLocal)
        Me.Panel8.Controls.Add(Me.Label15)
        Me.Panel8.Controls.Add(Me.Label14)
        Me.Panel8.Controls.Add(Me.Label13)
        Me.Panel8.Controls.Add(Me.Label11)
        Me.Panel8.Controls.Add(Me.cbDashSlash)
        Me.Panel8.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Panel8.Location = New System.Drawing.Point(12, 238)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(208, 149)
        Me.Panel8.TabIndex = 6
        'btn6
        Me.btn6.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btn6.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn6.Location = New System.Drawing.Point(470, 123)
        Me.btn6.Name = "btn6"
        Me.btn6.Size = New System.Drawing.Size(75, 22)
        Me.btn6.TabIndex = 0
        Me.btn6.Text = "Save"
        Me.btn6.UseVisualStyleBackColor = False
        'Panel13
        Me.Panel13.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Panel13.BackgroundImage = My.Resources.Resources.backborder
        Me.Panel13.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel13.Controls.Add(Me.Label25)
        Me.Panel13.Location = New System.Drawing.Point(3, 115)
        Me.Panel13.Name = "Panel13"
        Me.Panel13.Size = New System.Drawing.Size(130, 30)
        Me.Panel13.TabIndex = 18
        'Label25
        Me.Label25.BackColor = System.Drawing.Color.White
        Me.Label25.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label25.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label25.Location = New System.Drawing.Point(3, 2)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(123, 26)
        Me.Label25.TabIndex = 11
        Me.Label25.Text = "If Want To Use Existing Bill Series, Do Not Save."
        Me.Label25.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        'btnCreateBillSeries
        Me.btnCreateBillSeries.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnCreateBillSeries.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnCreateBillSeries.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnCreateBillSeries.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCreateBillSeries.Image = CType(resources.GetObject("btnCreateBillSeries.Image"), System.Drawing.Image)
        Me.btnCreateBillSeries.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnCreateBillSeries.Location = New System.Drawing.Point(141, 121)
        Me.btnCreateBillSeries.Name = "btnCreateBillSeries"
        Me.btnCreateBillSeries.Size = New System.Drawing.Size(63, 22)
        Me.btnCreateBillSeries.TabIndex = 17
        Me.btnCreateBillSeries.Text = "Save"
        Me.btnCreateBillSeries.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnCreateBillSeries.UseVisualStyleBackColor = False
        'Label16
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Label16.Location = New System.Drawing.Point(3, 6)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(114, 13)
        Me.Label16.TabIndex = 0
        Me.Label16.Text = "Bill Series Creation"
        'txtBillSeriesB
        Me.txtBillSeriesB.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtBillSeriesB.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBillSeriesB.Location = New System.Drawing.Point(141, 77)
        Me.txtBillSeriesB.MaxLength = 10
        Me.txtBillSeriesB.Name = "txtBillSeriesB"
        Me.txtBillSeriesB.Size = New System.Drawing.Size(62, 20)
        Me.txtBillSeriesB.TabIndex = 13
        'txtBillSeriesI
        Me.txtBillSeriesI.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtBillSeriesI.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBillSeriesI.Location = New System.Drawing.Point(141, 52)
        Me.txtBillSeriesI.MaxLength = 10
        Me.txtBillSeriesI.Name = "txtBillSeriesI"
        Me.txtBillSeriesI.Size = New System.Drawing.Size(62, 20)
        Me.txtBillSeriesI.TabIndex = 9
        'txtBillSeriesLocal
        Me.txtBillSeriesLocal.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtBillSeriesLocal.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBillSeriesLocal.Location = New System.Drawing.Point(141, 27)
        Me.txtBillSeriesLocal.MaxLength = 10
        Me.txtBillSeriesLocal.Name = "txtBillSeriesLocal"
        Me.txtBillSeriesLocal.Size = New System.Drawing.Size(62, 20)
        Me.txtBillSeriesLocal.TabIndex = 5
        Me.txtBillSeriesLocal.Text = "L"
        'Label15
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.Silver
        Me.Label15.Location = New System.Drawing.Point(3, 77)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(108, 13)
        Me.Label15.TabIndex = 12
        Me.Label15.Text = "Bill Of Supply  (O)"
        'Label14
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.Color.Silver
        Me.Label14.Location = New System.Drawing.Point(3, 52)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(127, 13)
        Me.Label14.TabIndex = 8
        Me.Label14.Text = "Inter-State Series (O)"
        'Label13
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(3, 27)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(106, 13)
        Me.Label13.TabIndex = 4
        Me.Label13.Text = "Intra-State Series"
        'Label11
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(138, 6)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(63, 13)
        Me.Label11.TabIndex = 1
        Me.Label11.Text = "Bill Series"
        'cbDashSlash
        Me.cbDashSlash.AutoSize = True
        Me.cbDashSlash.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDashSlash.Location = New System.Drawing.Point(90, 98)
        Me.cbDashSlash.Name = "cbDashSlash"
        Me.cbDashSlash.Size = New System.Drawing.Size(116, 17)
        Me.cbDashSlash.TabIndex = 19
        Me.cbDashSlash.Text = "Use Dash Or Slash"
        Me.cbDashSlash.ThreeState = True
        Me.tt1.SetToolTip(Me.cbDashSlash, "1. If You UnCheck, Series Will Be Normal." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "2. If You Checked, A Suffix - (Dash) " &
        "Will Be Added At Last Of The Series." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "3. If You Semi-Checked, A Suffix / (Slas" &
        "h) Will Be Added At Last Of The Series.")
        Me.cbDashSlash.UseVisualStyleBackColor = True
        'Panel7
        Me.Panel7.BackColor = System.Drawing.Color.White
        Me.Panel7.Controls.Add(Me.btnUpdateSupplier)
        Me.Panel7.Controls.Add(Me.btnUpdateParty)
        Me.Panel7.Controls.Add(Me.cbSupplierState)
        Me.Panel7.Controls.Add(Me.cbPartyState)
        Me.Panel7.Controls.Add(Me.lblStateName)
        Me.Panel7.Controls.Add(Me.cmbStateCode)
        Me.Panel7.Controls.Add(Me.txtStateNo)
        Me.Panel7.Controls.Add(Me.btn5)
        Me.Panel7.Controls.Add(Me.Label9)
        Me.Panel7.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Panel7.Location = New System.Drawing.Point(12, 159)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(642, 75)
        Me.Panel7.TabIndex = 5
        'btnUpdateSupplier
        Me.btnUpdateSupplier.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnUpdateSupplier.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnUpdateSupplier.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnUpdateSupplier.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpdateSupplier.Image = My.Resources.Resources.tick
        Me.btnUpdateSupplier.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnUpdateSupplier.Location = New System.Drawing.Point(563, 51)
        Me.btnUpdateSupplier.Name = "btnUpdateSupplier"
        Me.btnUpdateSupplier.Size = New System.Drawing.Size(74, 22)
        Me.btnUpdateSupplier.TabIndex = 7
        Me.btnUpdateSupplier.Text = "Update"
        Me.btnUpdateSupplier.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnUpdateSupplier.UseVisualStyleBackColor = False
        'btnUpdateParty
        Me.btnUpdateParty.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnUpdateParty.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnUpdateParty.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnUpdateParty.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpdateParty.Image = My.Resources.Resources.tick
        Me.btnUpdateParty.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnUpdateParty.Location = New System.Drawing.Point(563, 28)
        Me.btnUpdateParty.Name = "btnUpdateParty"
        Me.btnUpdateParty.Size = New System.Drawing.Size(74, 22)
        Me.btnUpdateParty.TabIndex = 6
        Me.btnUpdateParty.Text = "Update"
        Me.btnUpdateParty.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnUpdateParty.UseVisualStyleBackColor = False
        'cbSupplierState
        Me.cbSupplierState.AutoSize = True
        Me.cbSupplierState.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbSupplierState.Location = New System.Drawing.Point(6, 52)
        Me.cbSupplierState.Name = "cbSupplierState"
        Me.cbSupplierState.Size = New System.Drawing.Size(486, 17)
        Me.cbSupplierState.TabIndex = 5
        Me.cbSupplierState.Text = "If Your Suppliers Are Intra-State/Local Based Then Replace Supplier's State With " &
    "Selected State."
        Me.cbSupplierState.UseVisualStyleBackColor = True
        'cbPartyState
        Me.cbPartyState.AutoSize = True
        Me.cbPartyState.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbPartyState.Location = New System.Drawing.Point(7, 32)
        Me.cbPartyState.Name = "cbPartyState"
        Me.cbPartyState.Size = New System.Drawing.Size(518, 17)
        Me.cbPartyState.TabIndex = 5
        Me.cbPartyState.Text = "If Your Consumers/Parties Are Intra-State/Local Based Then Replace Party's State " &
    "With Selected State."
        Me.cbPartyState.UseVisualStyleBackColor = True
        'lblStateName
        Me.lblStateName.AutoSize = True
        Me.lblStateName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStateName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.lblStateName.Location = New System.Drawing.Point(287, 6)
        Me.lblStateName.Name = "lblStateName"
        Me.lblStateName.Size = New System.Drawing.Size(0, 13)
        Me.lblStateName.TabIndex = 3
        'cmbStateCode
        Me.cmbStateCode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbStateCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbStateCode.FormattingEnabled = True
        Me.cmbStateCode.Location = New System.Drawing.Point(197, 6)
        Me.cmbStateCode.Name = "cmbStateCode"
        Me.cmbStateCode.Size = New System.Drawing.Size(82, 21)
        Me.cmbStateCode.TabIndex = 2
        'txtStateNo
        Me.txtStateNo.Enabled = False
        Me.txtStateNo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtStateNo.Location = New System.Drawing.Point(123, 6)
        Me.txtStateNo.MaxLength = 7
        Me.txtStateNo.Name = "txtStateNo"
        Me.txtStateNo.Size = New System.Drawing.Size(67, 20)
        Me.txtStateNo.TabIndex = 1
        Me.txtStateNo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        'btn5
        Me.btn5.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btn5.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn5.Image = My.Resources.Resources.portlet_reload_icon
        Me.btn5.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn5.Location = New System.Drawing.Point(563, 4)
        Me.btn5.Name = "btn5"
        Me.btn5.Size = New System.Drawing.Size(74, 22)
        Me.btn5.TabIndex = 4
        Me.btn5.Text = "Refresh"
        Me.btn5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btn5.UseVisualStyleBackColor = False
        'Label9
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(3, 9)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(99, 13)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Available States"
        'Panel6
        Me.Panel6.BackColor = System.Drawing.Color.White
        Me.Panel6.Controls.Add(Me.txtCashReceiptLimit)
        Me.Panel6.Controls.Add(Me.btn4)
        Me.Panel6.Controls.Add(Me.Label7)
        Me.Panel6.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Panel6.Location = New System.Drawing.Point(385, 127)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(269, 30)
        Me.Panel6.TabIndex = 4
        'txtCashReceiptLimit
        Me.txtCashReceiptLimit.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCashReceiptLimit.Location = New System.Drawing.Point(130, 4)
        Me.txtCashReceiptLimit.MaxLength = 7
        Me.txtCashReceiptLimit.Name = "txtCashReceiptLimit"
        Me.txtCashReceiptLimit.Size = New System.Drawing.Size(62, 22)
        Me.txtCashReceiptLimit.TabIndex = 1
        Me.txtCashReceiptLimit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        'btn4
        Me.btn4.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btn4.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn4.Image = CType(resources.GetObject("btn4.Image"), System.Drawing.Image)
        Me.btn4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn4.Location = New System.Drawing.Point(195, 3)
        Me.btn4.Name = "btn4"
        Me.btn4.Size = New System.Drawing.Size(70, 21)
        Me.btn4.TabIndex = 2
        Me.btn4.Text = "Save"
        Me.btn4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btn4.UseVisualStyleBackColor = False
        'Label7
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(3, 5)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(128, 15)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Cash Receipt Limit"
        'Panel5
        Me.Panel5.BackColor = System.Drawing.Color.White
        Me.Panel5.Controls.Add(Me.txtUnRegValue)
        Me.Panel5.Controls.Add(Me.btn3)
        Me.Panel5.Controls.Add(Me.Label8)
        Me.Panel5.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Panel5.Location = New System.Drawing.Point(12, 127)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(369, 30)
        Me.Panel5.TabIndex = 3
        'txtUnRegValue
        Me.txtUnRegValue.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUnRegValue.Location = New System.Drawing.Point(229, 5)
        Me.txtUnRegValue.MaxLength = 7
        Me.txtUnRegValue.Name = "txtUnRegValue"
        Me.txtUnRegValue.Size = New System.Drawing.Size(63, 22)
        Me.txtUnRegValue.TabIndex = 1
        Me.txtUnRegValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        'btn3
        Me.btn3.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btn3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn3.Image = CType(resources.GetObject("btn3.Image"), System.Drawing.Image)
        Me.btn3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn3.Location = New System.Drawing.Point(293, 5)
        Me.btn3.Name = "btn3"
        Me.btn3.Size = New System.Drawing.Size(68, 22)
        Me.btn3.TabIndex = 2
        Me.btn3.Text = "Save"
        Me.btn3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btn3.UseVisualStyleBackColor = False
        'Label8
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(3, 5)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(226, 15)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "Un-Registered Invoice Gross Limit"
        'Panel3
        Me.Panel3.BackColor = System.Drawing.Color.White
        Me.Panel3.Controls.Add(Me.btnRefreshTaxStructure)
        Me.Panel3.Controls.Add(Me.cb28Free)
        Me.Panel3.Controls.Add(Me.cb12Free)
        Me.Panel3.Controls.Add(Me.cb5Free)
        Me.Panel3.Controls.Add(Me.Label22)
        Me.Panel3.Controls.Add(Me.cb3)
        Me.Panel3.Controls.Add(Me.Label6)
        Me.Panel3.Controls.Add(Me.btn2)
        Me.Panel3.Controls.Add(Me.cb28)
        Me.Panel3.Controls.Add(Me.cb12)
        Me.Panel3.Controls.Add(Me.cb5)
        Me.Panel3.Controls.Add(Me.Label5)
        Me.Panel3.Controls.Add(Me.cb0)
        Me.Panel3.Controls.Add(Me.cb18Free)
        Me.Panel3.Controls.Add(Me.cb18)
        Me.Panel3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Panel3.Location = New System.Drawing.Point(12, 65)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(642, 58)
        Me.Panel3.TabIndex = 2
        'btnRefreshTaxStructure
        Me.btnRefreshTaxStructure.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnRefreshTaxStructure.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnRefreshTaxStructure.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnRefreshTaxStructure.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRefreshTaxStructure.Image = My.Resources.Resources.portlet_reload_icon
        Me.btnRefreshTaxStructure.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnRefreshTaxStructure.Location = New System.Drawing.Point(495, 30)
        Me.btnRefreshTaxStructure.Name = "btnRefreshTaxStructure"
        Me.btnRefreshTaxStructure.Size = New System.Drawing.Size(141, 23)
        Me.btnRefreshTaxStructure.TabIndex = 15
        Me.btnRefreshTaxStructure.Text = "Refresh Tax Structure"
        Me.btnRefreshTaxStructure.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.tt1.SetToolTip(Me.btnRefreshTaxStructure, "Click Here To Refresh/Re-Create Tax Plan Structure." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Note: It Will Work Only When, You Hav" &
        "e Created GST Tax." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Caution: Beware To Use This Option.")
        Me.btnRefreshTaxStructure.UseVisualStyleBackColor = False
        'cb28Free
        Me.cb28Free.AutoSize = True
        Me.cb28Free.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb28Free.Location = New System.Drawing.Point(394, 20)
        Me.cb28Free.Name = "cb28Free"
        Me.cb28Free.Size = New System.Drawing.Size(76, 19)
        Me.cb28Free.TabIndex = 14
        Me.cb28Free.Tag = "28"
        Me.cb28Free.Text = "28%Free"
        Me.tt1.SetToolTip(Me.cb28Free, "Click To Create 28% TaxPlan If Want Tax On Free Quantity.")
        Me.cb28Free.UseVisualStyleBackColor = True
        'cb12Free
        Me.cb12Free.AutoSize = True
        Me.cb12Free.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb12Free.Location = New System.Drawing.Point(229, 20)
        Me.cb12Free.Name = "cb12Free"
        Me.cb12Free.Size = New System.Drawing.Size(76, 19)
        Me.cb12Free.TabIndex = 12
        Me.cb12Free.Tag = "12"
        Me.cb12Free.Text = "12%Free"
        Me.tt1.SetToolTip(Me.cb12Free, "Click To Create 12% TaxPlan If Want Tax On Free Quantity.")
        Me.cb12Free.UseVisualStyleBackColor = True
        'cb5Free
        Me.cb5Free.AutoSize = True
        Me.cb5Free.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb5Free.Location = New System.Drawing.Point(154, 20)
        Me.cb5Free.Name = "cb5Free"
        Me.cb5Free.Size = New System.Drawing.Size(69, 19)
        Me.cb5Free.TabIndex = 11
        Me.cb5Free.Tag = "5"
        Me.cb5Free.Text = "5%Free"
        Me.tt1.SetToolTip(Me.cb5Free, "Click To Create 5% TaxPlan If Want Tax On Free Quantity.")
        Me.cb5Free.UseVisualStyleBackColor = True
        'Label22
        Me.Label22.AutoSize = True
        Me.Label22.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label22.ForeColor = System.Drawing.Color.Red
        Me.Label22.Location = New System.Drawing.Point(3, 42)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(45, 13)
        Me.Label22.TabIndex = 10
        Me.Label22.Text = "NOTE:"
        'cb3
        Me.cb3.AutoSize = True
        Me.cb3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb3.Location = New System.Drawing.Point(453, 0)
        Me.cb3.Name = "cb3"
        Me.cb3.Size = New System.Drawing.Size(44, 19)
        Me.cb3.TabIndex = 2
        Me.cb3.Tag = "3"
        Me.cb3.Text = "3%"
        Me.cb3.UseVisualStyleBackColor = True
        Me.cb3.Visible = False
        'Label6
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label6.Location = New System.Drawing.Point(45, 40)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(429, 15)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Facility to create GST Based Account, Tax Plan and Tax Structure at One Click."
        'btn2
        Me.btn2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btn2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn2.Image = CType(resources.GetObject("btn2.Image"), System.Drawing.Image)
        Me.btn2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn2.Location = New System.Drawing.Point(562, 4)
        Me.btn2.Name = "btn2"
        Me.btn2.Size = New System.Drawing.Size(75, 23)
        Me.btn2.TabIndex = 7
        Me.btn2.Text = "Save"
        Me.btn2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.tt1.SetToolTip(Me.btn2, "Click Here To Create TaxPlan.")
        Me.btn2.UseVisualStyleBackColor = False
        'cb28
        Me.cb28.AutoSize = True
        Me.cb28.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb28.Location = New System.Drawing.Point(394, 4)
        Me.cb28.Name = "cb28"
        Me.cb28.Size = New System.Drawing.Size(51, 19)
        Me.cb28.TabIndex = 6
        Me.cb28.Tag = "28"
        Me.cb28.Text = "28%"
        Me.tt1.SetToolTip(Me.cb28, "Click To Create 28% TaxPlan.")
        Me.cb28.UseVisualStyleBackColor = True
        'cb12
        Me.cb12.AutoSize = True
        Me.cb12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb12.Location = New System.Drawing.Point(229, 3)
        Me.cb12.Name = "cb12"
        Me.cb12.Size = New System.Drawing.Size(51, 19)
        Me.cb12.TabIndex = 4
        Me.cb12.Tag = "12"
        Me.cb12.Text = "12%"
        Me.tt1.SetToolTip(Me.cb12, "Click To Create 12% TaxPlan.")
        Me.cb12.UseVisualStyleBackColor = True
        'cb5
        Me.cb5.AutoSize = True
        Me.cb5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb5.Location = New System.Drawing.Point(154, 2)
        Me.cb5.Name = "cb5"
        Me.cb5.Size = New System.Drawing.Size(44, 19)
        Me.cb5.TabIndex = 3
        Me.cb5.Tag = "5"
        Me.cb5.Text = "5%"
        Me.tt1.SetToolTip(Me.cb5, "Click To Create 5% TaxPlan.")
        Me.cb5.UseVisualStyleBackColor = True
        'Label5
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(3, 4)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(105, 38)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Auto GST Tax Creation"
        'cb0
        Me.cb0.AutoSize = True
        Me.cb0.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb0.Location = New System.Drawing.Point(110, 2)
        Me.cb0.Name = "cb0"
        Me.cb0.Size = New System.Drawing.Size(44, 19)
        Me.cb0.TabIndex = 1
        Me.cb0.Tag = "0"
        Me.cb0.Text = "0%"
        Me.tt1.SetToolTip(Me.cb0, "Click To Create 0% TaxPlan.")
        Me.cb0.UseVisualStyleBackColor = True
        'cb18Free
        Me.cb18Free.AutoSize = True
        Me.cb18Free.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb18Free.Location = New System.Drawing.Point(309, 20)
        Me.cb18Free.Name = "cb18Free"
        Me.cb18Free.Size = New System.Drawing.Size(76, 19)
        Me.cb18Free.TabIndex = 13
        Me.cb18Free.Tag = "18"
        Me.cb18Free.Text = "18%Free"
        Me.tt1.SetToolTip(Me.cb18Free, "Click To Create 18% TaxPlan If Want Tax On Free Quantity.")
        Me.cb18Free.UseVisualStyleBackColor = True
        'cb18
        Me.cb18.AutoSize = True
        Me.cb18.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cb18.Location = New System.Drawing.Point(309, 4)
        Me.cb18.Name = "cb18"
        Me.cb18.Size = New System.Drawing.Size(51, 19)
        Me.cb18.TabIndex = 5
        Me.cb18.Tag = "18"
        Me.cb18.Text = "18%"
        Me.tt1.SetToolTip(Me.cb18, "Click To Create 18% TaxPlan.")
        Me.cb18.UseVisualStyleBackColor = True
        'Panel2
        Me.Panel2.BackColor = System.Drawing.Color.White
        Me.Panel2.Controls.Add(Me.btn1)
        Me.Panel2.Controls.Add(Me.txtGSTDate)
        Me.Panel2.Controls.Add(Me.cbGSTActivate)
        Me.Panel2.Controls.Add(Me.Label3)
        Me.Panel2.Controls.Add(Me.Label2)
        Me.Panel2.Controls.Add(Me.DateTimePicker1)
        Me.Panel2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Panel2.Location = New System.Drawing.Point(12, 34)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(641, 28)
        Me.Panel2.TabIndex = 1
        'btn1
        Me.btn1.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btn1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btn1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn1.Image = My.Resources.Resources.save
        Me.btn1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn1.Location = New System.Drawing.Point(563, 2)
        Me.btn1.Name = "btn1"
        Me.btn1.Size = New System.Drawing.Size(74, 22)
        Me.btn1.TabIndex = 5
        Me.btn1.Text = "Save"
        Me.btn1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.tt1.SetToolTip(Me.btn1, "Click Here To Save GST.")
        Me.btn1.UseVisualStyleBackColor = False
        'txtGSTDate
        Me.txtGSTDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtGSTDate.Location = New System.Drawing.Point(389, 4)
        Me.txtGSTDate.Name = "txtGSTDate"
        Me.txtGSTDate.Size = New System.Drawing.Size(100, 22)
        Me.txtGSTDate.TabIndex = 3
        Me.tt1.SetToolTip(Me.txtGSTDate, "Select/Enter GST Activation Date (01/07/2017).")
        'cbGSTActivate
        Me.cbGSTActivate.AutoSize = True
        Me.cbGSTActivate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbGSTActivate.Location = New System.Drawing.Point(167, 6)
        Me.cbGSTActivate.Name = "cbGSTActivate"
        Me.cbGSTActivate.Size = New System.Drawing.Size(83, 20)
        Me.cbGSTActivate.TabIndex = 1
        Me.cbGSTActivate.Text = "Activate"
        Me.tt1.SetToolTip(Me.cbGSTActivate, "Click Here To Activate GST Service.")
        Me.cbGSTActivate.UseVisualStyleBackColor = True
        'Label3
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(271, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(113, 16)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Activation Date"
        'Label2
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(3, 4)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(43, 16)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "GST "
        'DateTimePicker1
        Me.DateTimePicker1.CalendarFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DateTimePicker1.CustomFormat = "dd/MM/yyyy"
        Me.DateTimePicker1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DateTimePicker1.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DateTimePicker1.Location = New System.Drawing.Point(390, 4)
        Me.DateTimePicker1.Name = "DateTimePicker1"
        Me.DateTimePicker1.Size = New System.Drawing.Size(118, 22)
        Me.DateTimePicker1.TabIndex = 4
        Me.DateTimePicker1.TabStop = False
        Me.tt1.SetToolTip(Me.DateTimePicker1, "Select/Enter GST Activation Date (01/07/2017).")
        'Panel1
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Location = New System.Drawing.Point(12, 5)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(642, 25)
        Me.Panel1.TabIndex = 0
        'Label1
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label1.Location = New System.Drawing.Point(3, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(187, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "GST Parameter Settings..."
        'TabPage2
        Me.TabPage2.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.TabPage2.Controls.Add(Me.Label28)
        Me.TabPage2.Controls.Add(Me.btnRepairTaxPlanStructure)
        Me.TabPage2.Controls.Add(Me.Label27)
        Me.TabPage2.Controls.Add(Me.Label26)
        Me.TabPage2.Controls.Add(Me.btnRepairTaxPlan)
        Me.TabPage2.Controls.Add(Me.btnBillSeriesVerification)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(971, 504)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Verifications"
        Me.TabPage2.UseVisualStyleBackColor = True
        'Label28
        Me.Label28.AutoSize = True
        Me.Label28.Location = New System.Drawing.Point(239, 57)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(362, 13)
        Me.Label28.TabIndex = 6
        Me.Label28.Text = "In case of duplicate TAXPLAN STRUCTURE, You can Re-Arrange/Repair it."
        'btnRepairTaxPlanStructure
        Me.btnRepairTaxPlanStructure.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnRepairTaxPlanStructure.Image = My.Resources.Resources.Refresh
        Me.btnRepairTaxPlanStructure.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnRepairTaxPlanStructure.Location = New System.Drawing.Point(10, 54)
        Me.btnRepairTaxPlanStructure.Name = "btnRepairTaxPlanStructure"
        Me.btnRepairTaxPlanStructure.Padding = New System.Windows.Forms.Padding(25, 0, 0, 0)
        Me.btnRepairTaxPlanStructure.Size = New System.Drawing.Size(258, 19)
        Me.btnRepairTaxPlanStructure.TabIndex = 5
        Me.btnRepairTaxPlanStructure.TabStop = True
        Me.btnRepairTaxPlanStructure.Text = "VERIFY && REPAIR TAXPLAN STRUCTURE"
        Me.btnRepairTaxPlanStructure.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        'Label27
        Me.Label27.AutoSize = True
        Me.Label27.Location = New System.Drawing.Point(177, 16)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(389, 13)
        Me.Label27.TabIndex = 4
        Me.Label27.Text = "In case of Un-Managed Bill Series, e.g. Mismatching Of Length Of Bill Series etc."
        'Label26
        Me.Label26.AutoSize = True
        Me.Label26.Location = New System.Drawing.Point(177, 37)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(300, 13)
        Me.Label26.TabIndex = 4
        Me.Label26.Text = "In case of duplicate TAXPLAN, You can Re-Arrange/Repair it."
        'btnRepairTaxPlan
        Me.btnRepairTaxPlan.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnRepairTaxPlan.Image = My.Resources.Resources.Refresh
        Me.btnRepairTaxPlan.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnRepairTaxPlan.Location = New System.Drawing.Point(10, 34)
        Me.btnRepairTaxPlan.Name = "btnRepairTaxPlan"
        Me.btnRepairTaxPlan.Padding = New System.Windows.Forms.Padding(25, 0, 0, 0)
        Me.btnRepairTaxPlan.Size = New System.Drawing.Size(218, 19)
        Me.btnRepairTaxPlan.TabIndex = 3
        Me.btnRepairTaxPlan.TabStop = True
        Me.btnRepairTaxPlan.Text = "VERIFY && REPAIR TAXPLAN"
        Me.btnRepairTaxPlan.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        'btnBillSeriesVerification
        Me.btnBillSeriesVerification.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnBillSeriesVerification.Image = My.Resources.Resources.Refresh
        Me.btnBillSeriesVerification.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBillSeriesVerification.Location = New System.Drawing.Point(10, 13)
        Me.btnBillSeriesVerification.Name = "btnBillSeriesVerification"
        Me.btnBillSeriesVerification.Padding = New System.Windows.Forms.Padding(25, 0, 0, 0)
        Me.btnBillSeriesVerification.Size = New System.Drawing.Size(218, 19)
        Me.btnBillSeriesVerification.TabIndex = 2
        Me.btnBillSeriesVerification.TabStop = True
        Me.btnBillSeriesVerification.Text = "BILL SERIES VERIFICATION"
        Me.btnBillSeriesVerification.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        'TabPage3
        Me.TabPage3.Controls.Add(Me.Panel14)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(971, 504)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Other Informations"
        Me.TabPage3.UseVisualStyleBackColor = True
        'Panel14
        Me.Panel14.BackColor = System.Drawing.Color.White
        Me.Panel14.Controls.Add(Me.CheckBox2)
        Me.Panel14.Controls.Add(Me.CheckBox1)
        Me.Panel14.Controls.Add(Me.btnTab3FillState)
        Me.Panel14.Controls.Add(Me.btnOIUpdateStates)
        Me.Panel14.Controls.Add(Me.Label30)
        Me.Panel14.Controls.Add(Me.Label31)
        Me.Panel14.Controls.Add(Me.Label29)
        Me.Panel14.Controls.Add(Me.dgStateMaster)
        Me.Panel14.Location = New System.Drawing.Point(8, 7)
        Me.Panel14.Name = "Panel14"
        Me.Panel14.Size = New System.Drawing.Size(653, 491)
        Me.Panel14.TabIndex = 3
        'CheckBox2
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(495, 427)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(152, 17)
        Me.CheckBox2.TabIndex = 12
        Me.CheckBox2.Text = "Update State Of Purchase"
        Me.CheckBox2.UseVisualStyleBackColor = True
        Me.CheckBox2.Visible = False
        'CheckBox1
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(495, 411)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(128, 17)
        Me.CheckBox1.TabIndex = 12
        Me.CheckBox1.Text = "Update State Of Sale"
        Me.CheckBox1.UseVisualStyleBackColor = True
        Me.CheckBox1.Visible = False
        'btnTab3FillState
        Me.btnTab3FillState.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnTab3FillState.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnTab3FillState.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnTab3FillState.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTab3FillState.Image = My.Resources.Resources.search_icon_blue
        Me.btnTab3FillState.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnTab3FillState.Location = New System.Drawing.Point(11, 34)
        Me.btnTab3FillState.Name = "btnTab3FillState"
        Me.btnTab3FillState.Size = New System.Drawing.Size(122, 22)
        Me.btnTab3FillState.TabIndex = 11
        Me.btnTab3FillState.Text = "Show Used State"
        Me.btnTab3FillState.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnTab3FillState.UseVisualStyleBackColor = False
        'btnOIUpdateStates
        Me.btnOIUpdateStates.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnOIUpdateStates.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnOIUpdateStates.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnOIUpdateStates.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOIUpdateStates.Image = My.Resources.Resources.tick
        Me.btnOIUpdateStates.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnOIUpdateStates.Location = New System.Drawing.Point(495, 449)
        Me.btnOIUpdateStates.Name = "btnOIUpdateStates"
        Me.btnOIUpdateStates.Size = New System.Drawing.Size(152, 22)
        Me.btnOIUpdateStates.TabIndex = 11
        Me.btnOIUpdateStates.Text = "        Update States"
        Me.btnOIUpdateStates.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnOIUpdateStates.UseVisualStyleBackColor = False
        'Label30
        Me.Label30.AutoSize = True
        Me.Label30.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label30.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label30.Location = New System.Drawing.Point(6, 411)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(454, 75)
        Me.Label30.TabIndex = 10
        Me.Label30.Text = resources.GetString("Label30.Text")
        'Label31
        Me.Label31.AutoSize = True
        Me.Label31.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label31.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label31.Location = New System.Drawing.Point(7, 8)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(126, 20)
        Me.Label31.TabIndex = 10
        Me.Label31.Text = "Update States"
        'Label29
        Me.Label29.AutoSize = True
        Me.Label29.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label29.ForeColor = System.Drawing.SystemColors.ActiveCaption
        Me.Label29.Location = New System.Drawing.Point(150, 38)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(492, 15)
        Me.Label29.TabIndex = 10
        Me.Label29.Text = "Below Are The List Of State Which State Code Not Found. State Code Is Required In" &
            " GST. "
        'dgStateMaster
        Me.dgStateMaster.AllowUserToAddRows = False
        Me.dgStateMaster.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgStateMaster.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column4, Me.Column5, Me.Column2, Me.Column3})
        Me.dgStateMaster.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgStateMaster.Location = New System.Drawing.Point(9, 64)
        Me.dgStateMaster.Name = "dgStateMaster"
        Me.dgStateMaster.RowHeadersVisible = False
        Me.dgStateMaster.Size = New System.Drawing.Size(641, 342)
        Me.dgStateMaster.TabIndex = 0
        'Column1
        Me.Column1.HeaderText = "Existing State"
        Me.Column1.Name = "Column1"
        Me.Column1.Width = 150
        'Column4
        Me.Column4.HeaderText = "State Code"
        Me.Column4.Name = "Column4"
        Me.Column4.Width = 95
        'Column5
        Me.Column5.HeaderText = "Tot"
        Me.Column5.Name = "Column5"
        Me.Column5.Width = 50
        'Column2
        Me.Column2.HeaderText = "Suggested State"
        Me.Column2.Name = "Column2"
        Me.Column2.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Column2.Width = 230
        'Column3
        Me.Column3.HeaderText = "State Code"
        Me.Column3.Name = "Column3"
        Me.Column3.Width = 95
        'btnReject
        Me.btnReject.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnReject.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btnReject.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnReject.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnReject.Image = My.Resources.Resources.portlet_remove_icon
        Me.btnReject.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.btnReject.Location = New System.Drawing.Point(885, 542)
        Me.btnReject.Name = "btnReject"
        Me.btnReject.Size = New System.Drawing.Size(100, 41)
        Me.btnReject.TabIndex = 10
        Me.btnReject.Text = "&Close"
        Me.btnReject.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnReject.UseVisualStyleBackColor = False
        'Panel11
        Me.Panel11.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Panel11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel11.Controls.Add(Me.lblMsg)
        Me.Panel11.Location = New System.Drawing.Point(6, 542)
        Me.Panel11.Name = "Panel11"
        Me.Panel11.Size = New System.Drawing.Size(873, 41)
        Me.Panel11.TabIndex = 11
        'lblMsg
        Me.lblMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMsg.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMsg.ForeColor = System.Drawing.Color.Red
        Me.lblMsg.Location = New System.Drawing.Point(0, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(871, 39)
        Me.lblMsg.TabIndex = 0
        'tt1
        Me.tt1.IsBalloon = True
        Me.tt1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.tt1.ToolTipTitle = "PMS GST Service"
        'OFD
        Me.OFD.FileName = "OpenFileDialog1"
        'DataGridViewTextBoxColumn1
        Me.DataGridViewTextBoxColumn1.HeaderText = "Existing State"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.Width = 150
        'DataGridViewTextBoxColumn2
        Me.DataGridViewTextBoxColumn2.HeaderText = "State Code"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.Width = 95
        'DataGridViewTextBoxColumn3
        Me.DataGridViewTextBoxColumn3.HeaderText = "Tot"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.Width = 50
        'DataGridViewComboBoxColumn1
        Me.DataGridViewComboBoxColumn1.HeaderText = "Suggested State"
        Me.DataGridViewComboBoxColumn1.Name = "DataGridViewComboBoxColumn1"
        Me.DataGridViewComboBoxColumn1.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewComboBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.DataGridViewComboBoxColumn1.Width = 230
        'DataGridViewTextBoxColumn4
        Me.DataGridViewTextBoxColumn4.HeaderText = "State Code"
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.Width = 95
        'pmsFrmGSTParameter
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1005, 595)
        Me.Controls.Add(Me.Panel11)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnReject)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "pmsFrmGSTParameter"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GST Parameter"
        Me.TopMost = True
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.Panel17.ResumeLayout(False)
        Me.Panel16.ResumeLayout(False)
        Me.Panel15.ResumeLayout(False)
        Me.Panel15.PerformLayout()
        Me.Panel12.ResumeLayout(False)
        Me.Panel12.PerformLayout()
        Me.Panel10.ResumeLayout(False)
        Me.Panel10.PerformLayout()
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel9.ResumeLayout(False)
        Me.Panel9.PerformLayout()
        Me.Panel8.ResumeLayout(False)
        Me.Panel8.PerformLayout()
        Me.Panel13.ResumeLayout(False)
        Me.Panel7.ResumeLayout(False)
        Me.Panel7.PerformLayout()
        Me.Panel6.ResumeLayout(False)
        Me.Panel6.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.Panel5.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.Panel14.ResumeLayout(False)
        Me.Panel14.PerformLayout()
        CType(Me.dgStateMaster, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel11.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
