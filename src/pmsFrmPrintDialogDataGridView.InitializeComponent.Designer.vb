Partial Class pmsFrmPrintDialogDataGridView
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(pmsFrmPrintDialogDataGridView))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.CommonDialog1Save = New System.Windows.Forms.SaveFileDialog()
		Me.Check9 = New System.Windows.Forms.CheckBox()
		Me.Frame11 = New System.Windows.Forms.Panel()
		Me.Combo4 = New System.Windows.Forms.ComboBox()
		Me.Label17 = New System.Windows.Forms.Label()
		Me.CheckDefaultPrint = New System.Windows.Forms.CheckBox()
		Me.Text7 = New System.Windows.Forms.TextBox()
		Me.Text6 = New System.Windows.Forms.TextBox()
		Me.Frame10 = New System.Windows.Forms.Panel()
		Me.Combo3 = New System.Windows.Forms.ComboBox()
		Me.Label8 = New System.Windows.Forms.Label()
		Me.Text5 = New System.Windows.Forms.TextBox()
		Me.Frame9 = New System.Windows.Forms.Panel()
		Me.Label27 = New System.Windows.Forms.Label()
		Me.Combo2 = New System.Windows.Forms.ComboBox()
		Me.Check4 = New System.Windows.Forms.CheckBox()
		Me.Label7 = New System.Windows.Forms.Label()
		Me.Frame8 = New System.Windows.Forms.Panel()
		Me.Label29 = New System.Windows.Forms.Label()
		Me.Label19 = New System.Windows.Forms.Label()
		Me.Combo1 = New System.Windows.Forms.ComboBox()
		Me.Label20 = New System.Windows.Forms.Label()
		Me.Label6 = New System.Windows.Forms.Label()
		Me.chk_defprint = New System.Windows.Forms.CheckBox()
		Me.Text4 = New System.Windows.Forms.TextBox()
		Me.Frame7 = New System.Windows.Forms.Panel()
		Me.Panel4 = New System.Windows.Forms.Panel()
		Me.Option2 = New System.Windows.Forms.RadioButton()
		Me.Option1 = New System.Windows.Forms.RadioButton()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.RdBtnSpaceThird = New System.Windows.Forms.RadioButton()
		Me.RdBtnSpaceSecond = New System.Windows.Forms.RadioButton()
		Me.RdBtnSpaceOne = New System.Windows.Forms.RadioButton()
		Me.Label22 = New System.Windows.Forms.Label()
		Me.Label21 = New System.Windows.Forms.Label()
		Me.lblpapersettings = New System.Windows.Forms.Label()
		Me.ComboBox2 = New System.Windows.Forms.ComboBox()
		Me.ComboBox1 = New System.Windows.Forms.ComboBox()
		Me.Check8 = New System.Windows.Forms.CheckBox()
		Me.Check7 = New System.Windows.Forms.CheckBox()
		Me.Text3 = New System.Windows.Forms.TextBox()
		Me.Text2 = New System.Windows.Forms.TextBox()
		Me.Label9 = New System.Windows.Forms.Label()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.Check3 = New System.Windows.Forms.CheckBox()
		Me.Frame6 = New System.Windows.Forms.Panel()
		Me.lblPrintdestination = New System.Windows.Forms.Label()
		Me.Option16 = New System.Windows.Forms.RadioButton()
		Me.Option15 = New System.Windows.Forms.RadioButton()
		Me.Option14 = New System.Windows.Forms.RadioButton()
		Me.Option13 = New System.Windows.Forms.RadioButton()
		Me.Option11 = New System.Windows.Forms.RadioButton()
		Me.Option10 = New System.Windows.Forms.RadioButton()
		Me.Option7 = New System.Windows.Forms.RadioButton()
		Me.Option6 = New System.Windows.Forms.RadioButton()
		Me.Frame5 = New System.Windows.Forms.Panel()
		Me.lblFootertype = New System.Windows.Forms.Label()
		Me.Option9 = New System.Windows.Forms.RadioButton()
		Me.Option8 = New System.Windows.Forms.RadioButton()
		Me.Text1 = New System.Windows.Forms.TextBox()
		Me.Frame4 = New System.Windows.Forms.Panel()
		Me.Command2 = New System.Windows.Forms.Button()
		Me.Command1 = New System.Windows.Forms.Button()
		Me.Frame3 = New System.Windows.Forms.Panel()
		Me.lblPrintArea = New System.Windows.Forms.Label()
		Me.Check6 = New System.Windows.Forms.CheckBox()
		Me.Option12 = New System.Windows.Forms.RadioButton()
		Me.Option5 = New System.Windows.Forms.RadioButton()
		Me.Option4 = New System.Windows.Forms.RadioButton()
		Me.Option3 = New System.Windows.Forms.RadioButton()
		Me.Frame2 = New System.Windows.Forms.Panel()
		Me.lblPrintMode = New System.Windows.Forms.Label()
		Me.Text8 = New System.Windows.Forms.TextBox()
		Me.Label18 = New System.Windows.Forms.Label()
		Me.Frame1 = New System.Windows.Forms.Panel()
		Me.lblheaderinformation = New System.Windows.Forms.Label()
		Me.Check5 = New System.Windows.Forms.CheckBox()
		Me.Check2 = New System.Windows.Forms.CheckBox()
		Me.Check1 = New System.Windows.Forms.CheckBox()
		Me.Label16 = New System.Windows.Forms.Label()
		Me.Label15 = New System.Windows.Forms.Label()
		Me.Label14 = New System.Windows.Forms.Label()
		Me.Label13 = New System.Windows.Forms.Label()
		Me.Label12 = New System.Windows.Forms.Label()
		Me.Label11 = New System.Windows.Forms.Label()
		Me.Label10 = New System.Windows.Forms.Label()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.lblPartyStateCode = New System.Windows.Forms.Label()
		Me.lblTitle = New System.Windows.Forms.Label()
		Me.Panel1 = New System.Windows.Forms.Panel()
		Me.Panel5 = New System.Windows.Forms.Panel()
		Me.RdbPortrait = New System.Windows.Forms.RadioButton()
		Me.RdbLandScape = New System.Windows.Forms.RadioButton()
		Me.Label24 = New System.Windows.Forms.Label()
		Me.lblPrintOrClose = New System.Windows.Forms.Label()
		Me.Panel3 = New System.Windows.Forms.Panel()
		Me.Label23 = New System.Windows.Forms.Label()
		Me.Rdbtnwindows = New System.Windows.Forms.RadioButton()
		Me.Rdbtndos = New System.Windows.Forms.RadioButton()
		Me.Label28 = New System.Windows.Forms.Label()
		Me.Panel2 = New System.Windows.Forms.Panel()
		Me.Label26 = New System.Windows.Forms.Label()
		Me.txttotalnoofpages = New System.Windows.Forms.TextBox()
		Me.Label25 = New System.Windows.Forms.Label()
		Me.CommonDialog1 = New System.Windows.Forms.PrintDialog()
		Me.PTempFormforPrint = New System.Windows.Forms.DataGridView()
		Me.Frame11.SuspendLayout()
		Me.Frame10.SuspendLayout()
		Me.Frame9.SuspendLayout()
		Me.Frame8.SuspendLayout()
		Me.Frame7.SuspendLayout()
		Me.Panel4.SuspendLayout()
		Me.Frame6.SuspendLayout()
		Me.Frame5.SuspendLayout()
		Me.Frame4.SuspendLayout()
		Me.Frame3.SuspendLayout()
		Me.Frame2.SuspendLayout()
		Me.Frame1.SuspendLayout()
		Me.Panel1.SuspendLayout()
		Me.Panel5.SuspendLayout()
		Me.Panel3.SuspendLayout()
		Me.Panel2.SuspendLayout()
		CType(Me.PTempFormforPrint, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'Check9
		'
		Me.Check9.AutoSize = True
		Me.Check9.BackColor = System.Drawing.SystemColors.Control
		Me.Check9.Checked = True
		Me.Check9.CheckState = System.Windows.Forms.CheckState.Checked
		Me.Check9.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Check9.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Check9.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Check9.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Check9.Location = New System.Drawing.Point(713, 103)
		Me.Check9.Name = "Check9"
		Me.Check9.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Check9.Size = New System.Drawing.Size(126, 20)
		Me.Check9.TabIndex = 70
		Me.Check9.Text = "&Formatted Report"
		Me.Check9.UseVisualStyleBackColor = False
		'
		'Frame11
		'
		Me.Frame11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame11.Controls.Add(Me.Combo4)
		Me.Frame11.Controls.Add(Me.Label17)
		Me.Frame11.Controls.Add(Me.CheckDefaultPrint)
		Me.Frame11.Location = New System.Drawing.Point(3, 5)
		Me.Frame11.Name = "Frame11"
		Me.Frame11.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame11.Size = New System.Drawing.Size(451, 31)
		Me.Frame11.TabIndex = 64
		'
		'Combo4
		'
		Me.Combo4.BackColor = System.Drawing.SystemColors.Window
		Me.Combo4.Cursor = System.Windows.Forms.Cursors.Default
		Me.Combo4.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Combo4.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Combo4.Location = New System.Drawing.Point(90, 2)
		Me.Combo4.Name = "Combo4"
		Me.Combo4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Combo4.Size = New System.Drawing.Size(219, 24)
		Me.Combo4.Sorted = True
		Me.Combo4.TabIndex = 65
		'
		'Label17
		'
		Me.Label17.BackColor = System.Drawing.SystemColors.Window
		Me.Label17.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label17.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label17.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label17.Location = New System.Drawing.Point(4, 5)
		Me.Label17.Name = "Label17"
		Me.Label17.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label17.Size = New System.Drawing.Size(91, 17)
		Me.Label17.TabIndex = 66
		Me.Label17.Text = "Select Printer"
		'
		'CheckDefaultPrint
		'
		Me.CheckDefaultPrint.AutoSize = True
		Me.CheckDefaultPrint.BackColor = System.Drawing.SystemColors.Window
		Me.CheckDefaultPrint.Cursor = System.Windows.Forms.Cursors.Hand
		Me.CheckDefaultPrint.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.CheckDefaultPrint.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.CheckDefaultPrint.ForeColor = System.Drawing.SystemColors.ControlText
		Me.CheckDefaultPrint.Location = New System.Drawing.Point(313, 4)
		Me.CheckDefaultPrint.Name = "CheckDefaultPrint"
		Me.CheckDefaultPrint.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.CheckDefaultPrint.Size = New System.Drawing.Size(140, 19)
		Me.CheckDefaultPrint.TabIndex = 69
		Me.CheckDefaultPrint.Text = "Set as Default Printer"
		Me.CheckDefaultPrint.UseVisualStyleBackColor = False
		'
		'Text7
		'
		Me.Text7.AcceptsReturn = True
		Me.Text7.BackColor = System.Drawing.SystemColors.Window
		Me.Text7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Text7.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.Text7.Enabled = False
		Me.Text7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Text7.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Text7.Location = New System.Drawing.Point(178, 45)
		Me.Text7.MaxLength = 0
		Me.Text7.Name = "Text7"
		Me.Text7.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text7.Size = New System.Drawing.Size(34, 20)
		Me.Text7.TabIndex = 42
		'
		'Text6
		'
		Me.Text6.AcceptsReturn = True
		Me.Text6.BackColor = System.Drawing.SystemColors.Window
		Me.Text6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Text6.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.Text6.Enabled = False
		Me.Text6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Text6.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Text6.Location = New System.Drawing.Point(116, 45)
		Me.Text6.MaxLength = 0
		Me.Text6.Name = "Text6"
		Me.Text6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text6.Size = New System.Drawing.Size(34, 20)
		Me.Text6.TabIndex = 41
		'
		'Frame10
		'
		Me.Frame10.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame10.Controls.Add(Me.Combo3)
		Me.Frame10.Controls.Add(Me.Label8)
		Me.Frame10.Enabled = False
		Me.Frame10.Location = New System.Drawing.Point(218, 183)
		Me.Frame10.Name = "Frame10"
		Me.Frame10.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame10.Size = New System.Drawing.Size(235, 54)
		Me.Frame10.TabIndex = 53
		'
		'Combo3
		'
		Me.Combo3.BackColor = System.Drawing.SystemColors.Window
		Me.Combo3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Combo3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Combo3.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Combo3.Location = New System.Drawing.Point(3, 25)
		Me.Combo3.Name = "Combo3"
		Me.Combo3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Combo3.Size = New System.Drawing.Size(225, 22)
		Me.Combo3.Sorted = True
		Me.Combo3.TabIndex = 54
		'
		'Label8
		'
		Me.Label8.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.Label8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label8.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label8.Location = New System.Drawing.Point(-1, -1)
		Me.Label8.Name = "Label8"
		Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label8.Size = New System.Drawing.Size(236, 20)
		Me.Label8.TabIndex = 55
		Me.Label8.Text = "Print Mode/Location"
		'
		'Text5
		'
		Me.Text5.AcceptsReturn = True
		Me.Text5.BackColor = System.Drawing.SystemColors.Window
		Me.Text5.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.Text5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Text5.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Text5.Location = New System.Drawing.Point(507, 348)
		Me.Text5.MaxLength = 0
		Me.Text5.Name = "Text5"
		Me.Text5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text5.Size = New System.Drawing.Size(122, 20)
		Me.Text5.TabIndex = 51
		Me.Text5.Visible = False
		'
		'Frame9
		'
		Me.Frame9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame9.Controls.Add(Me.Label27)
		Me.Frame9.Controls.Add(Me.Combo2)
		Me.Frame9.Controls.Add(Me.Check4)
		Me.Frame9.Controls.Add(Me.Label7)
		Me.Frame9.Location = New System.Drawing.Point(2, 310)
		Me.Frame9.Name = "Frame9"
		Me.Frame9.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame9.Size = New System.Drawing.Size(215, 66)
		Me.Frame9.TabIndex = 49
		'
		'Label27
		'
		Me.Label27.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.Label27.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Label27.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label27.Location = New System.Drawing.Point(-1, -1)
		Me.Label27.Name = "Label27"
		Me.Label27.Size = New System.Drawing.Size(235, 19)
		Me.Label27.TabIndex = 72
		Me.Label27.Text = "Letter Format(DOS)"
		Me.Label27.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Combo2
		'
		Me.Combo2.BackColor = System.Drawing.SystemColors.Window
		Me.Combo2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Combo2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Combo2.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Combo2.Location = New System.Drawing.Point(3, 28)
		Me.Combo2.Name = "Combo2"
		Me.Combo2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Combo2.Size = New System.Drawing.Size(225, 24)
		Me.Combo2.Sorted = True
		Me.Combo2.TabIndex = 37
		'
		'Check4
		'
		Me.Check4.AutoSize = True
		Me.Check4.BackColor = System.Drawing.SystemColors.Window
		Me.Check4.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Check4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Check4.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Check4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Check4.Location = New System.Drawing.Point(6, 16)
		Me.Check4.Name = "Check4"
		Me.Check4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Check4.Size = New System.Drawing.Size(57, 20)
		Me.Check4.TabIndex = 36
		Me.Check4.Text = "Show"
		Me.Check4.UseVisualStyleBackColor = False
		Me.Check4.Visible = False
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.BackColor = System.Drawing.SystemColors.Control
		Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label7.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label7.Location = New System.Drawing.Point(8, 48)
		Me.Label7.Name = "Label7"
		Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label7.Size = New System.Drawing.Size(41, 16)
		Me.Label7.TabIndex = 50
		Me.Label7.Text = "Letter"
		Me.Label7.Visible = False
		'
		'Frame8
		'
		Me.Frame8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame8.Controls.Add(Me.Label29)
		Me.Frame8.Controls.Add(Me.Label19)
		Me.Frame8.Controls.Add(Me.Combo1)
		Me.Frame8.Controls.Add(Me.Label20)
		Me.Frame8.Controls.Add(Me.Label6)
		Me.Frame8.Controls.Add(Me.chk_defprint)
		Me.Frame8.Location = New System.Drawing.Point(219, 75)
		Me.Frame8.Name = "Frame8"
		Me.Frame8.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame8.Size = New System.Drawing.Size(235, 108)
		Me.Frame8.TabIndex = 46
		Me.Frame8.Visible = False
		'
		'Label29
		'
		Me.Label29.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.Label29.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Label29.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label29.Location = New System.Drawing.Point(-1, -2)
		Me.Label29.Name = "Label29"
		Me.Label29.Size = New System.Drawing.Size(236, 20)
		Me.Label29.TabIndex = 75
		Me.Label29.Text = "Print Formats(DOS/WINDOWS)"
		Me.Label29.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label19
		'
		Me.Label19.BackColor = System.Drawing.Color.Transparent
		Me.Label19.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label19.Font = New System.Drawing.Font("Calibri", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label19.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label19.Location = New System.Drawing.Point(6, 62)
		Me.Label19.Name = "Label19"
		Me.Label19.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label19.Size = New System.Drawing.Size(203, 20)
		Me.Label19.TabIndex = 74
		'
		'Combo1
		'
		Me.Combo1.BackColor = System.Drawing.SystemColors.Window
		Me.Combo1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Combo1.DropDownHeight = 150
		Me.Combo1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Combo1.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Combo1.IntegralHeight = False
		Me.Combo1.Location = New System.Drawing.Point(6, 34)
		Me.Combo1.Name = "Combo1"
		Me.Combo1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Combo1.Size = New System.Drawing.Size(223, 24)
		Me.Combo1.Sorted = True
		Me.Combo1.TabIndex = 48
		'
		'Label20
		'
		Me.Label20.AutoSize = True
		Me.Label20.BackColor = System.Drawing.SystemColors.Control
		Me.Label20.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label20.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label20.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label20.Location = New System.Drawing.Point(239, 65)
		Me.Label20.Name = "Label20"
		Me.Label20.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label20.Size = New System.Drawing.Size(67, 16)
		Me.Label20.TabIndex = 47
		Me.Label20.Text = "File Name"
		'
		'Label6
		'
		Me.Label6.BackColor = System.Drawing.SystemColors.Window
		Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label6.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label6.Location = New System.Drawing.Point(4, 17)
		Me.Label6.Name = "Label6"
		Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label6.Size = New System.Drawing.Size(96, 14)
		Me.Label6.TabIndex = 47
		Me.Label6.Text = "Invoice Format"
		'
		'chk_defprint
		'
		Me.chk_defprint.AutoSize = True
		Me.chk_defprint.BackColor = System.Drawing.Color.Transparent
		Me.chk_defprint.Cursor = System.Windows.Forms.Cursors.Hand
		Me.chk_defprint.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.chk_defprint.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chk_defprint.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chk_defprint.Location = New System.Drawing.Point(6, 85)
		Me.chk_defprint.Name = "chk_defprint"
		Me.chk_defprint.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chk_defprint.Size = New System.Drawing.Size(170, 19)
		Me.chk_defprint.TabIndex = 73
		Me.chk_defprint.Text = "Set As Default Print Format"
		Me.chk_defprint.TextAlign = System.Drawing.ContentAlignment.BottomLeft
		Me.chk_defprint.UseVisualStyleBackColor = False
		'
		'Text4
		'
		Me.Text4.AcceptsReturn = True
		Me.Text4.BackColor = System.Drawing.SystemColors.Window
		Me.Text4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Text4.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.Text4.Enabled = False
		Me.Text4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Text4.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Text4.Location = New System.Drawing.Point(185, 23)
		Me.Text4.MaxLength = 0
		Me.Text4.Name = "Text4"
		Me.Text4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text4.Size = New System.Drawing.Size(27, 20)
		Me.Text4.TabIndex = 40
		Me.Text4.Text = "1"
		'
		'Frame7
		'
		Me.Frame7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame7.Controls.Add(Me.Panel4)
		Me.Frame7.Controls.Add(Me.RdBtnSpaceThird)
		Me.Frame7.Controls.Add(Me.RdBtnSpaceSecond)
		Me.Frame7.Controls.Add(Me.RdBtnSpaceOne)
		Me.Frame7.Controls.Add(Me.Label22)
		Me.Frame7.Controls.Add(Me.Label21)
		Me.Frame7.Controls.Add(Me.lblpapersettings)
		Me.Frame7.Controls.Add(Me.ComboBox2)
		Me.Frame7.Controls.Add(Me.ComboBox1)
		Me.Frame7.Controls.Add(Me.Check8)
		Me.Frame7.Controls.Add(Me.Check7)
		Me.Frame7.Controls.Add(Me.Text3)
		Me.Frame7.Controls.Add(Me.Text2)
		Me.Frame7.Controls.Add(Me.Label9)
		Me.Frame7.Controls.Add(Me.Label2)
		Me.Frame7.Controls.Add(Me.Label1)
		Me.Frame7.Location = New System.Drawing.Point(456, 146)
		Me.Frame7.Name = "Frame7"
		Me.Frame7.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame7.Size = New System.Drawing.Size(214, 212)
		Me.Frame7.TabIndex = 26
		Me.Frame7.Text = "Paper Setting"
		Me.Frame7.Visible = False
		'
		'Panel4
		'
		Me.Panel4.Controls.Add(Me.Option2)
		Me.Panel4.Controls.Add(Me.Option1)
		Me.Panel4.Controls.Add(Me.Label3)
		Me.Panel4.Location = New System.Drawing.Point(1, 156)
		Me.Panel4.Name = "Panel4"
		Me.Panel4.Size = New System.Drawing.Size(214, 59)
		Me.Panel4.TabIndex = 63
		'
		'Option2
		'
		Me.Option2.AutoSize = True
		Me.Option2.BackColor = System.Drawing.SystemColors.Window
		Me.Option2.Checked = True
		Me.Option2.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option2.Location = New System.Drawing.Point(65, 27)
		Me.Option2.Name = "Option2"
		Me.Option2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option2.Size = New System.Drawing.Size(149, 20)
		Me.Option2.TabIndex = 37
		Me.Option2.TabStop = True
		Me.Option2.Text = "Condensed Print Text"
		Me.Option2.UseVisualStyleBackColor = False
		'
		'Option1
		'
		Me.Option1.AutoSize = True
		Me.Option1.BackColor = System.Drawing.SystemColors.Window
		Me.Option1.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option1.Location = New System.Drawing.Point(65, 7)
		Me.Option1.Name = "Option1"
		Me.Option1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option1.Size = New System.Drawing.Size(125, 20)
		Me.Option1.TabIndex = 36
		Me.Option1.TabStop = True
		Me.Option1.Text = "Normal Print Text"
		Me.Option1.UseVisualStyleBackColor = False
		'
		'Label3
		'
		Me.Label3.BackColor = System.Drawing.SystemColors.Window
		Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label3.Location = New System.Drawing.Point(1, 8)
		Me.Label3.Name = "Label3"
		Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label3.Size = New System.Drawing.Size(73, 18)
		Me.Label3.TabIndex = 38
		Me.Label3.Text = "Font Text"
		Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'RdBtnSpaceThird
		'
		Me.RdBtnSpaceThird.Appearance = System.Windows.Forms.Appearance.Button
		Me.RdBtnSpaceThird.BackColor = System.Drawing.SystemColors.Window
		Me.RdBtnSpaceThird.Cursor = System.Windows.Forms.Cursors.Hand
		Me.RdBtnSpaceThird.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.RdBtnSpaceThird.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.RdBtnSpaceThird.ForeColor = System.Drawing.SystemColors.ControlText
		Me.RdBtnSpaceThird.Location = New System.Drawing.Point(158, 128)
		Me.RdBtnSpaceThird.Name = "RdBtnSpaceThird"
		Me.RdBtnSpaceThird.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.RdBtnSpaceThird.Size = New System.Drawing.Size(25, 22)
		Me.RdBtnSpaceThird.TabIndex = 62
		Me.RdBtnSpaceThird.Text = "3"
		Me.RdBtnSpaceThird.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.RdBtnSpaceThird.UseVisualStyleBackColor = False
		'
		'RdBtnSpaceSecond
		'
		Me.RdBtnSpaceSecond.Appearance = System.Windows.Forms.Appearance.Button
		Me.RdBtnSpaceSecond.BackColor = System.Drawing.SystemColors.Window
		Me.RdBtnSpaceSecond.Cursor = System.Windows.Forms.Cursors.Hand
		Me.RdBtnSpaceSecond.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.RdBtnSpaceSecond.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.RdBtnSpaceSecond.ForeColor = System.Drawing.SystemColors.ControlText
		Me.RdBtnSpaceSecond.Location = New System.Drawing.Point(130, 128)
		Me.RdBtnSpaceSecond.Name = "RdBtnSpaceSecond"
		Me.RdBtnSpaceSecond.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.RdBtnSpaceSecond.Size = New System.Drawing.Size(25, 22)
		Me.RdBtnSpaceSecond.TabIndex = 61
		Me.RdBtnSpaceSecond.Text = "2"
		Me.RdBtnSpaceSecond.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.RdBtnSpaceSecond.UseVisualStyleBackColor = False
		'
		'RdBtnSpaceOne
		'
		Me.RdBtnSpaceOne.Appearance = System.Windows.Forms.Appearance.Button
		Me.RdBtnSpaceOne.BackColor = System.Drawing.SystemColors.Window
		Me.RdBtnSpaceOne.Checked = True
		Me.RdBtnSpaceOne.Cursor = System.Windows.Forms.Cursors.Hand
		Me.RdBtnSpaceOne.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.RdBtnSpaceOne.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.RdBtnSpaceOne.ForeColor = System.Drawing.SystemColors.ControlText
		Me.RdBtnSpaceOne.Location = New System.Drawing.Point(100, 128)
		Me.RdBtnSpaceOne.Name = "RdBtnSpaceOne"
		Me.RdBtnSpaceOne.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.RdBtnSpaceOne.Size = New System.Drawing.Size(25, 22)
		Me.RdBtnSpaceOne.TabIndex = 60
		Me.RdBtnSpaceOne.TabStop = True
		Me.RdBtnSpaceOne.Text = "1"
		Me.RdBtnSpaceOne.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.RdBtnSpaceOne.UseVisualStyleBackColor = False
		'
		'Label22
		'
		Me.Label22.BackColor = System.Drawing.SystemColors.Window
		Me.Label22.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label22.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label22.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label22.Location = New System.Drawing.Point(-1, 74)
		Me.Label22.Name = "Label22"
		Me.Label22.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label22.Size = New System.Drawing.Size(42, 18)
		Me.Label22.TabIndex = 59
		Me.Label22.Text = "Lining"
		'
		'Label21
		'
		Me.Label21.BackColor = System.Drawing.SystemColors.Window
		Me.Label21.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label21.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label21.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label21.Location = New System.Drawing.Point(-1, 23)
		Me.Label21.Name = "Label21"
		Me.Label21.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label21.Size = New System.Drawing.Size(73, 17)
		Me.Label21.TabIndex = 58
		Me.Label21.Text = "Paper Size"
		'
		'lblpapersettings
		'
		Me.lblpapersettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.lblpapersettings.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblpapersettings.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblpapersettings.Location = New System.Drawing.Point(-1, -1)
		Me.lblpapersettings.Name = "lblpapersettings"
		Me.lblpapersettings.Size = New System.Drawing.Size(214, 19)
		Me.lblpapersettings.TabIndex = 57
		Me.lblpapersettings.Text = "Paper Settings(DOS)"
		Me.lblpapersettings.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'ComboBox2
		'
		Me.ComboBox2.BackColor = System.Drawing.SystemColors.Window
		Me.ComboBox2.Cursor = System.Windows.Forms.Cursors.Default
		Me.ComboBox2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.ComboBox2.ForeColor = System.Drawing.SystemColors.WindowText
		Me.ComboBox2.Location = New System.Drawing.Point(206, 128)
		Me.ComboBox2.Name = "ComboBox2"
		Me.ComboBox2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ComboBox2.Size = New System.Drawing.Size(82, 24)
		Me.ComboBox2.Sorted = True
		Me.ComboBox2.TabIndex = 30
		Me.ComboBox2.Visible = False
		'
		'ComboBox1
		'
		Me.ComboBox1.BackColor = System.Drawing.SystemColors.Window
		Me.ComboBox1.Cursor = System.Windows.Forms.Cursors.Default
		Me.ComboBox1.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.ComboBox1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.ComboBox1.ForeColor = System.Drawing.SystemColors.WindowText
		Me.ComboBox1.Location = New System.Drawing.Point(80, 19)
		Me.ComboBox1.Name = "ComboBox1"
		Me.ComboBox1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ComboBox1.Size = New System.Drawing.Size(129, 24)
		Me.ComboBox1.Sorted = True
		Me.ComboBox1.TabIndex = 27
		'
		'Check8
		'
		Me.Check8.BackColor = System.Drawing.SystemColors.Window
		Me.Check8.Cursor = System.Windows.Forms.Cursors.Default
		Me.Check8.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Check8.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Check8.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Check8.Location = New System.Drawing.Point(51, 102)
		Me.Check8.Name = "Check8"
		Me.Check8.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Check8.Size = New System.Drawing.Size(153, 20)
		Me.Check8.TabIndex = 32
		Me.Check8.Text = "Show Horizontal Line"
		Me.Check8.UseVisualStyleBackColor = False
		'
		'Check7
		'
		Me.Check7.BackColor = System.Drawing.SystemColors.Window
		Me.Check7.Cursor = System.Windows.Forms.Cursors.Default
		Me.Check7.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Check7.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Check7.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Check7.Location = New System.Drawing.Point(51, 76)
		Me.Check7.Name = "Check7"
		Me.Check7.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Check7.Size = New System.Drawing.Size(142, 18)
		Me.Check7.TabIndex = 31
		Me.Check7.Text = "Show Vertical Line"
		Me.Check7.UseVisualStyleBackColor = False
		'
		'Text3
		'
		Me.Text3.AcceptsReturn = True
		Me.Text3.BackColor = System.Drawing.SystemColors.Window
		Me.Text3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Text3.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.Text3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Text3.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Text3.Location = New System.Drawing.Point(151, 46)
		Me.Text3.MaxLength = 0
		Me.Text3.Name = "Text3"
		Me.Text3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text3.Size = New System.Drawing.Size(57, 20)
		Me.Text3.TabIndex = 29
		'
		'Text2
		'
		Me.Text2.AcceptsReturn = True
		Me.Text2.BackColor = System.Drawing.SystemColors.Window
		Me.Text2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Text2.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.Text2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Text2.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Text2.Location = New System.Drawing.Point(44, 46)
		Me.Text2.MaxLength = 0
		Me.Text2.Name = "Text2"
		Me.Text2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text2.Size = New System.Drawing.Size(57, 20)
		Me.Text2.TabIndex = 28
		'
		'Label9
		'
		Me.Label9.BackColor = System.Drawing.SystemColors.Window
		Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label9.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label9.Location = New System.Drawing.Point(-1, 131)
		Me.Label9.Name = "Label9"
		Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label9.Size = New System.Drawing.Size(88, 17)
		Me.Label9.TabIndex = 56
		Me.Label9.Text = "Line Spacing"
		'
		'Label2
		'
		Me.Label2.BackColor = System.Drawing.SystemColors.Window
		Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label2.Location = New System.Drawing.Point(-1, 45)
		Me.Label2.Name = "Label2"
		Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label2.Size = New System.Drawing.Size(49, 18)
		Me.Label2.TabIndex = 34
		Me.Label2.Text = "Width"
		'
		'Label1
		'
		Me.Label1.BackColor = System.Drawing.SystemColors.Window
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(104, 47)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(46, 17)
		Me.Label1.TabIndex = 33
		Me.Label1.Text = "Height"
		'
		'Check3
		'
		Me.Check3.BackColor = System.Drawing.SystemColors.Control
		Me.Check3.Cursor = System.Windows.Forms.Cursors.Default
		Me.Check3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Check3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Check3.Location = New System.Drawing.Point(675, 389)
		Me.Check3.Name = "Check3"
		Me.Check3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Check3.Size = New System.Drawing.Size(105, 19)
		Me.Check3.TabIndex = 2
		Me.Check3.Text = "Footer"
		Me.Check3.UseVisualStyleBackColor = False
		'
		'Frame6
		'
		Me.Frame6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame6.Controls.Add(Me.lblPrintdestination)
		Me.Frame6.Controls.Add(Me.Option16)
		Me.Frame6.Controls.Add(Me.Option15)
		Me.Frame6.Controls.Add(Me.Option14)
		Me.Frame6.Controls.Add(Me.Option13)
		Me.Frame6.Controls.Add(Me.Option11)
		Me.Frame6.Controls.Add(Me.Option10)
		Me.Frame6.Controls.Add(Me.Option7)
		Me.Frame6.Controls.Add(Me.Option6)
		Me.Frame6.Location = New System.Drawing.Point(2, 73)
		Me.Frame6.Name = "Frame6"
		Me.Frame6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame6.Size = New System.Drawing.Size(215, 164)
		Me.Frame6.TabIndex = 6
		Me.Frame6.Text = "Destination"
		'
		'lblPrintdestination
		'
		Me.lblPrintdestination.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.lblPrintdestination.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblPrintdestination.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblPrintdestination.Location = New System.Drawing.Point(-1, -1)
		Me.lblPrintdestination.Name = "lblPrintdestination"
		Me.lblPrintdestination.Size = New System.Drawing.Size(215, 19)
		Me.lblPrintdestination.TabIndex = 58
		Me.lblPrintdestination.Text = "Print Destination(DOS/WINDOWS)"
		Me.lblPrintdestination.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Option16
		'
		Me.Option16.AutoSize = True
		Me.Option16.BackColor = System.Drawing.SystemColors.Control
		Me.Option16.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option16.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option16.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option16.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option16.Location = New System.Drawing.Point(16, 196)
		Me.Option16.Name = "Option16"
		Me.Option16.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option16.Size = New System.Drawing.Size(89, 20)
		Me.Option16.TabIndex = 52
		Me.Option16.TabStop = True
		Me.Option16.Text = "Pdf Format"
		Me.Option16.UseVisualStyleBackColor = False
		'
		'Option15
		'
		Me.Option15.AutoSize = True
		Me.Option15.BackColor = System.Drawing.SystemColors.Window
		Me.Option15.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option15.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option15.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option15.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option15.Location = New System.Drawing.Point(13, 40)
		Me.Option15.Name = "Option15"
		Me.Option15.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option15.Size = New System.Drawing.Size(109, 20)
		Me.Option15.TabIndex = 25
		Me.Option15.TabStop = True
		Me.Option15.Text = "W&indows Draft"
		Me.Option15.UseVisualStyleBackColor = False
		'
		'Option14
		'
		Me.Option14.AutoSize = True
		Me.Option14.BackColor = System.Drawing.SystemColors.Window
		Me.Option14.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option14.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option14.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option14.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option14.Location = New System.Drawing.Point(13, 60)
		Me.Option14.Name = "Option14"
		Me.Option14.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option14.Size = New System.Drawing.Size(109, 20)
		Me.Option14.TabIndex = 24
		Me.Option14.TabStop = True
		Me.Option14.Text = "Windows Print"
		Me.Option14.UseVisualStyleBackColor = False
		'
		'Option13
		'
		Me.Option13.AutoSize = True
		Me.Option13.BackColor = System.Drawing.SystemColors.Window
		Me.Option13.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option13.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option13.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option13.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option13.Location = New System.Drawing.Point(13, 100)
		Me.Option13.Name = "Option13"
		Me.Option13.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option13.Size = New System.Drawing.Size(186, 20)
		Me.Option13.TabIndex = 23
		Me.Option13.TabStop = True
		Me.Option13.Text = "Preview In Edit Mode (DOS)"
		Me.Option13.UseVisualStyleBackColor = False
		Me.Option13.Visible = False
		'
		'Option11
		'
		Me.Option11.AutoSize = True
		Me.Option11.BackColor = System.Drawing.SystemColors.Window
		Me.Option11.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option11.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option11.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option11.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option11.Location = New System.Drawing.Point(13, 140)
		Me.Option11.Name = "Option11"
		Me.Option11.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option11.Size = New System.Drawing.Size(111, 20)
		Me.Option11.TabIndex = 22
		Me.Option11.TabStop = True
		Me.Option11.Text = "Append To F&ile"
		Me.Option11.UseVisualStyleBackColor = False
		'
		'Option10
		'
		Me.Option10.AutoSize = True
		Me.Option10.BackColor = System.Drawing.SystemColors.Window
		Me.Option10.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option10.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option10.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option10.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option10.Location = New System.Drawing.Point(13, 80)
		Me.Option10.Name = "Option10"
		Me.Option10.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option10.Size = New System.Drawing.Size(176, 20)
		Me.Option10.TabIndex = 21
		Me.Option10.TabStop = True
		Me.Option10.Text = "Show Print Preview (DOS)"
		Me.Option10.UseVisualStyleBackColor = False
		'
		'Option7
		'
		Me.Option7.AutoSize = True
		Me.Option7.BackColor = System.Drawing.SystemColors.Window
		Me.Option7.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option7.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option7.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option7.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option7.Location = New System.Drawing.Point(13, 120)
		Me.Option7.Name = "Option7"
		Me.Option7.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option7.Size = New System.Drawing.Size(94, 20)
		Me.Option7.TabIndex = 20
		Me.Option7.TabStop = True
		Me.Option7.Text = "Print To File"
		Me.Option7.UseVisualStyleBackColor = False
		'
		'Option6
		'
		Me.Option6.AutoSize = True
		Me.Option6.BackColor = System.Drawing.SystemColors.Window
		Me.Option6.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option6.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option6.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option6.Location = New System.Drawing.Point(13, 20)
		Me.Option6.Name = "Option6"
		Me.Option6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option6.Size = New System.Drawing.Size(138, 20)
		Me.Option6.TabIndex = 19
		Me.Option6.TabStop = True
		Me.Option6.Text = "Print To Dos Printer"
		Me.Option6.UseVisualStyleBackColor = False
		'
		'Frame5
		'
		Me.Frame5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame5.Controls.Add(Me.lblFootertype)
		Me.Frame5.Controls.Add(Me.Option9)
		Me.Frame5.Controls.Add(Me.Option8)
		Me.Frame5.Controls.Add(Me.Text1)
		Me.Frame5.Location = New System.Drawing.Point(220, 325)
		Me.Frame5.Name = "Frame5"
		Me.Frame5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame5.Size = New System.Drawing.Size(234, 98)
		Me.Frame5.TabIndex = 3
		Me.Frame5.Text = "Footer Type"
		Me.Frame5.Visible = False
		'
		'lblFootertype
		'
		Me.lblFootertype.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.lblFootertype.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblFootertype.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblFootertype.Location = New System.Drawing.Point(-1, -1)
		Me.lblFootertype.Name = "lblFootertype"
		Me.lblFootertype.Size = New System.Drawing.Size(234, 19)
		Me.lblFootertype.TabIndex = 70
		Me.lblFootertype.Text = "Footer Notes (Dos Print)"
		Me.lblFootertype.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Option9
		'
		Me.Option9.BackColor = System.Drawing.SystemColors.Window
		Me.Option9.Checked = True
		Me.Option9.Cursor = System.Windows.Forms.Cursors.Default
		Me.Option9.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option9.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option9.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option9.Location = New System.Drawing.Point(120, 18)
		Me.Option9.Name = "Option9"
		Me.Option9.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option9.Size = New System.Drawing.Size(81, 17)
		Me.Option9.TabIndex = 18
		Me.Option9.TabStop = True
		Me.Option9.Text = "EndNote"
		Me.Option9.UseVisualStyleBackColor = False
		'
		'Option8
		'
		Me.Option8.BackColor = System.Drawing.SystemColors.Window
		Me.Option8.Cursor = System.Windows.Forms.Cursors.Default
		Me.Option8.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option8.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option8.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option8.Location = New System.Drawing.Point(8, 18)
		Me.Option8.Name = "Option8"
		Me.Option8.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option8.Size = New System.Drawing.Size(89, 17)
		Me.Option8.TabIndex = 17
		Me.Option8.TabStop = True
		Me.Option8.Text = "Foo&tNote"
		Me.Option8.UseVisualStyleBackColor = False
		'
		'Text1
		'
		Me.Text1.AcceptsReturn = True
		Me.Text1.BackColor = System.Drawing.SystemColors.Window
		Me.Text1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Text1.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.Text1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Text1.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Text1.Location = New System.Drawing.Point(3, 38)
		Me.Text1.MaxLength = 0
		Me.Text1.Multiline = True
		Me.Text1.Name = "Text1"
		Me.Text1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text1.Size = New System.Drawing.Size(228, 54)
		Me.Text1.TabIndex = 4
		'
		'Frame4
		'
		Me.Frame4.Controls.Add(Me.Command2)
		Me.Frame4.Controls.Add(Me.Command1)
		Me.Frame4.Cursor = System.Windows.Forms.Cursors.Default
		Me.Frame4.Location = New System.Drawing.Point(456, 392)
		Me.Frame4.Name = "Frame4"
		Me.Frame4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame4.Size = New System.Drawing.Size(214, 31)
		Me.Frame4.TabIndex = 7
		'
		'Command2
		'
		Me.Command2.BackColor = System.Drawing.Color.Transparent
		Me.Command2.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Command2.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Command2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Command2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Command2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Command2.Location = New System.Drawing.Point(117, 2)
		Me.Command2.Name = "Command2"
		Me.Command2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Command2.Size = New System.Drawing.Size(89, 25)
		Me.Command2.TabIndex = 14
		Me.Command2.Text = "&Close"
		Me.Command2.UseVisualStyleBackColor = False
		'
		'Command1
		'
		Me.Command1.BackColor = System.Drawing.Color.Lime
		Me.Command1.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Command1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Command1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Command1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Command1.Location = New System.Drawing.Point(11, 2)
		Me.Command1.Name = "Command1"
		Me.Command1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Command1.Size = New System.Drawing.Size(89, 25)
		Me.Command1.TabIndex = 13
		Me.Command1.Text = "&Print"
		Me.Command1.UseVisualStyleBackColor = False
		'
		'Frame3
		'
		Me.Frame3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame3.Controls.Add(Me.lblPrintArea)
		Me.Frame3.Controls.Add(Me.Check6)
		Me.Frame3.Controls.Add(Me.Option12)
		Me.Frame3.Controls.Add(Me.Option5)
		Me.Frame3.Controls.Add(Me.Option4)
		Me.Frame3.Controls.Add(Me.Option3)
		Me.Frame3.Location = New System.Drawing.Point(456, 5)
		Me.Frame3.Name = "Frame3"
		Me.Frame3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame3.Size = New System.Drawing.Size(214, 139)
		Me.Frame3.TabIndex = 5
		Me.Frame3.Text = "Print Area"
		Me.Frame3.Visible = False
		'
		'lblPrintArea
		'
		Me.lblPrintArea.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.lblPrintArea.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblPrintArea.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblPrintArea.Location = New System.Drawing.Point(-2, -1)
		Me.lblPrintArea.Name = "lblPrintArea"
		Me.lblPrintArea.Size = New System.Drawing.Size(216, 19)
		Me.lblPrintArea.TabIndex = 71
		Me.lblPrintArea.Text = "Print Area (DOS/WINDOWS)"
		Me.lblPrintArea.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Check6
		'
		Me.Check6.BackColor = System.Drawing.SystemColors.Window
		Me.Check6.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Check6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Check6.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Check6.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Check6.Location = New System.Drawing.Point(8, 117)
		Me.Check6.Name = "Check6"
		Me.Check6.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Check6.Size = New System.Drawing.Size(121, 18)
		Me.Check6.TabIndex = 44
		Me.Check6.Text = "Save as Default"
		Me.Check6.UseVisualStyleBackColor = False
		'
		'Option12
		'
		Me.Option12.BackColor = System.Drawing.SystemColors.Window
		Me.Option12.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option12.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option12.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option12.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option12.Location = New System.Drawing.Point(8, 97)
		Me.Option12.Name = "Option12"
		Me.Option12.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option12.Size = New System.Drawing.Size(105, 17)
		Me.Option12.TabIndex = 43
		Me.Option12.TabStop = True
		Me.Option12.Text = "Print &Default"
		Me.Option12.UseVisualStyleBackColor = False
		'
		'Option5
		'
		Me.Option5.BackColor = System.Drawing.SystemColors.Window
		Me.Option5.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option5.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option5.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option5.Location = New System.Drawing.Point(8, 44)
		Me.Option5.Name = "Option5"
		Me.Option5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option5.Size = New System.Drawing.Size(198, 20)
		Me.Option5.TabIndex = 12
		Me.Option5.TabStop = True
		Me.Option5.Text = "Print Only Selected Columns"
		Me.Option5.UseVisualStyleBackColor = False
		'
		'Option4
		'
		Me.Option4.BackColor = System.Drawing.SystemColors.Window
		Me.Option4.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option4.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option4.Location = New System.Drawing.Point(8, 62)
		Me.Option4.Name = "Option4"
		Me.Option4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option4.Size = New System.Drawing.Size(198, 37)
		Me.Option4.TabIndex = 11
		Me.Option4.TabStop = True
		Me.Option4.Text = "Print Only Selected Columns " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "And Rows"
		Me.Option4.UseVisualStyleBackColor = False
		'
		'Option3
		'
		Me.Option3.BackColor = System.Drawing.SystemColors.Window
		Me.Option3.Checked = True
		Me.Option3.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Option3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Option3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Option3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Option3.Location = New System.Drawing.Point(8, 24)
		Me.Option3.Name = "Option3"
		Me.Option3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Option3.Size = New System.Drawing.Size(121, 17)
		Me.Option3.TabIndex = 10
		Me.Option3.TabStop = True
		Me.Option3.Text = "Print All Report"
		Me.Option3.UseVisualStyleBackColor = False
		'
		'Frame2
		'
		Me.Frame2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame2.Controls.Add(Me.lblPrintMode)
		Me.Frame2.Controls.Add(Me.Text8)
		Me.Frame2.Controls.Add(Me.Label18)
		Me.Frame2.Location = New System.Drawing.Point(3, 380)
		Me.Frame2.Name = "Frame2"
		Me.Frame2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame2.Size = New System.Drawing.Size(214, 42)
		Me.Frame2.TabIndex = 1
		Me.Frame2.Text = "Print Mode"
		Me.Frame2.Visible = False
		'
		'lblPrintMode
		'
		Me.lblPrintMode.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.lblPrintMode.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblPrintMode.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblPrintMode.Location = New System.Drawing.Point(-1, -1)
		Me.lblPrintMode.Name = "lblPrintMode"
		Me.lblPrintMode.Size = New System.Drawing.Size(236, 19)
		Me.lblPrintMode.TabIndex = 69
		Me.lblPrintMode.Text = "Windows Print Font Setting"
		Me.lblPrintMode.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Text8
		'
		Me.Text8.AcceptsReturn = True
		Me.Text8.BackColor = System.Drawing.SystemColors.Window
		Me.Text8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Text8.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.Text8.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Text8.ForeColor = System.Drawing.SystemColors.WindowText
		Me.Text8.Location = New System.Drawing.Point(106, 19)
		Me.Text8.MaxLength = 0
		Me.Text8.Name = "Text8"
		Me.Text8.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text8.Size = New System.Drawing.Size(49, 20)
		Me.Text8.TabIndex = 68
		'
		'Label18
		'
		Me.Label18.BackColor = System.Drawing.SystemColors.Window
		Me.Label18.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label18.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label18.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label18.Location = New System.Drawing.Point(5, 21)
		Me.Label18.Name = "Label18"
		Me.Label18.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label18.Size = New System.Drawing.Size(95, 18)
		Me.Label18.TabIndex = 67
		Me.Label18.Text = "Text Font Size"
		'
		'Frame1
		'
		Me.Frame1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Frame1.Controls.Add(Me.lblheaderinformation)
		Me.Frame1.Controls.Add(Me.Check5)
		Me.Frame1.Controls.Add(Me.Check2)
		Me.Frame1.Controls.Add(Me.Check1)
		Me.Frame1.Location = New System.Drawing.Point(219, 240)
		Me.Frame1.Name = "Frame1"
		Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Frame1.Size = New System.Drawing.Size(235, 83)
		Me.Frame1.TabIndex = 0
		Me.Frame1.Text = "Header Information"
		Me.Frame1.Visible = False
		'
		'lblheaderinformation
		'
		Me.lblheaderinformation.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.lblheaderinformation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblheaderinformation.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblheaderinformation.Location = New System.Drawing.Point(-2, -1)
		Me.lblheaderinformation.Name = "lblheaderinformation"
		Me.lblheaderinformation.Size = New System.Drawing.Size(248, 19)
		Me.lblheaderinformation.TabIndex = 39
		Me.lblheaderinformation.Text = "Report Header Information(DOS/WINDOWS)"
		Me.lblheaderinformation.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Check5
		'
		Me.Check5.AutoSize = True
		Me.Check5.BackColor = System.Drawing.SystemColors.Window
		Me.Check5.Checked = True
		Me.Check5.CheckState = System.Windows.Forms.CheckState.Checked
		Me.Check5.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Check5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Check5.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Check5.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Check5.Location = New System.Drawing.Point(5, 55)
		Me.Check5.Name = "Check5"
		Me.Check5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Check5.Size = New System.Drawing.Size(201, 20)
		Me.Check5.TabIndex = 38
		Me.Check5.Text = "Show Page No In Report Page"
		Me.Check5.UseVisualStyleBackColor = False
		'
		'Check2
		'
		Me.Check2.AutoSize = True
		Me.Check2.BackColor = System.Drawing.SystemColors.Window
		Me.Check2.Checked = True
		Me.Check2.CheckState = System.Windows.Forms.CheckState.Checked
		Me.Check2.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Check2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Check2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Check2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Check2.Location = New System.Drawing.Point(5, 35)
		Me.Check2.Name = "Check2"
		Me.Check2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Check2.Size = New System.Drawing.Size(144, 20)
		Me.Check2.TabIndex = 16
		Me.Check2.Text = "Show Report Header"
		Me.Check2.UseVisualStyleBackColor = False
		'
		'Check1
		'
		Me.Check1.AutoSize = True
		Me.Check1.BackColor = System.Drawing.SystemColors.Window
		Me.Check1.Checked = True
		Me.Check1.CheckState = System.Windows.Forms.CheckState.Checked
		Me.Check1.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Check1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Check1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Check1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Check1.Location = New System.Drawing.Point(5, 16)
		Me.Check1.Name = "Check1"
		Me.Check1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Check1.Size = New System.Drawing.Size(217, 20)
		Me.Check1.TabIndex = 15
		Me.Check1.Text = "Show Company In Report Header"
		Me.Check1.UseVisualStyleBackColor = False
		'
		'Label16
		'
		Me.Label16.BackColor = System.Drawing.SystemColors.Control
		Me.Label16.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label16.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label16.ForeColor = System.Drawing.Color.Red
		Me.Label16.Location = New System.Drawing.Point(697, 76)
		Me.Label16.Name = "Label16"
		Me.Label16.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label16.Size = New System.Drawing.Size(385, 22)
		Me.Label16.TabIndex = 63
		'
		'Label15
		'
		Me.Label15.BackColor = System.Drawing.SystemColors.Control
		Me.Label15.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label15.Enabled = False
		Me.Label15.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label15.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label15.Location = New System.Drawing.Point(781, 30)
		Me.Label15.Name = "Label15"
		Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label15.Size = New System.Drawing.Size(65, 17)
		Me.Label15.TabIndex = 62
		'
		'Label14
		'
		Me.Label14.BackColor = System.Drawing.SystemColors.Control
		Me.Label14.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label14.Enabled = False
		Me.Label14.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label14.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label14.Location = New System.Drawing.Point(710, 30)
		Me.Label14.Name = "Label14"
		Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label14.Size = New System.Drawing.Size(65, 17)
		Me.Label14.TabIndex = 61
		'
		'Label13
		'
		Me.Label13.BackColor = System.Drawing.SystemColors.Control
		Me.Label13.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label13.Enabled = False
		Me.Label13.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label13.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label13.Location = New System.Drawing.Point(37, 24)
		Me.Label13.Name = "Label13"
		Me.Label13.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label13.Size = New System.Drawing.Size(33, 17)
		Me.Label13.TabIndex = 60
		'
		'Label12
		'
		Me.Label12.BackColor = System.Drawing.SystemColors.Window
		Me.Label12.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label12.Enabled = False
		Me.Label12.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label12.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label12.Location = New System.Drawing.Point(155, 47)
		Me.Label12.Name = "Label12"
		Me.Label12.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label12.Size = New System.Drawing.Size(24, 17)
		Me.Label12.TabIndex = 59
		Me.Label12.Text = "To"
		'
		'Label11
		'
		Me.Label11.BackColor = System.Drawing.SystemColors.Window
		Me.Label11.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label11.Enabled = False
		Me.Label11.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label11.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label11.Location = New System.Drawing.Point(68, 48)
		Me.Label11.Name = "Label11"
		Me.Label11.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label11.Size = New System.Drawing.Size(41, 17)
		Me.Label11.TabIndex = 58
		Me.Label11.Text = "From"
		'
		'Label10
		'
		Me.Label10.BackColor = System.Drawing.SystemColors.Window
		Me.Label10.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label10.Enabled = False
		Me.Label10.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label10.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label10.Location = New System.Drawing.Point(-2, 24)
		Me.Label10.Name = "Label10"
		Me.Label10.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label10.Size = New System.Drawing.Size(81, 17)
		Me.Label10.TabIndex = 57
		Me.Label10.Text = "Total Pages"
		'
		'Label5
		'
		Me.Label5.BackColor = System.Drawing.SystemColors.Control
		Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label5.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label5.Location = New System.Drawing.Point(697, 146)
		Me.Label5.Name = "Label5"
		Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label5.Size = New System.Drawing.Size(226, 22)
		Me.Label5.TabIndex = 45
		'
		'Label4
		'
		Me.Label4.BackColor = System.Drawing.SystemColors.Window
		Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label4.Enabled = False
		Me.Label4.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label4.Location = New System.Drawing.Point(100, 24)
		Me.Label4.Name = "Label4"
		Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label4.Size = New System.Drawing.Size(85, 17)
		Me.Label4.TabIndex = 39
		Me.Label4.Text = "No Of Copies"
		'
		'lblPartyStateCode
		'
		Me.lblPartyStateCode.BackColor = System.Drawing.Color.Red
		Me.lblPartyStateCode.Location = New System.Drawing.Point(721, 62)
		Me.lblPartyStateCode.Name = "lblPartyStateCode"
		Me.lblPartyStateCode.Size = New System.Drawing.Size(40, 19)
		Me.lblPartyStateCode.TabIndex = 74
		'
		'lblTitle
		'
		Me.lblTitle.AutoSize = True
		Me.lblTitle.Location = New System.Drawing.Point(16, 476)
		Me.lblTitle.Name = "lblTitle"
		Me.lblTitle.Size = New System.Drawing.Size(45, 14)
		Me.lblTitle.TabIndex = 75
		Me.lblTitle.Text = "Label21"
		'
		'Panel1
		'
		Me.Panel1.Controls.Add(Me.Panel5)
		Me.Panel1.Controls.Add(Me.lblPrintOrClose)
		Me.Panel1.Controls.Add(Me.Panel3)
		Me.Panel1.Controls.Add(Me.Frame9)
		Me.Panel1.Controls.Add(Me.Label28)
		Me.Panel1.Controls.Add(Me.Panel2)
		Me.Panel1.Controls.Add(Me.Frame6)
		Me.Panel1.Controls.Add(Me.Frame10)
		Me.Panel1.Controls.Add(Me.Text5)
		Me.Panel1.Controls.Add(Me.Check3)
		Me.Panel1.Controls.Add(Me.Frame2)
		Me.Panel1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Panel1.Location = New System.Drawing.Point(1, 2)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(671, 423)
		Me.Panel1.TabIndex = 76
		'
		'Panel5
		'
		Me.Panel5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Panel5.Controls.Add(Me.RdbPortrait)
		Me.Panel5.Controls.Add(Me.RdbLandScape)
		Me.Panel5.Controls.Add(Me.Label24)
		Me.Panel5.Location = New System.Drawing.Point(0, 365)
		Me.Panel5.Name = "Panel5"
		Me.Panel5.Size = New System.Drawing.Size(218, 55)
		Me.Panel5.TabIndex = 72
		Me.Panel5.Visible = False
		'
		'RdbPortrait
		'
		Me.RdbPortrait.BackColor = System.Drawing.SystemColors.Window
		Me.RdbPortrait.Checked = True
		Me.RdbPortrait.Cursor = System.Windows.Forms.Cursors.Hand
		Me.RdbPortrait.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.RdbPortrait.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.RdbPortrait.ForeColor = System.Drawing.SystemColors.ControlText
		Me.RdbPortrait.Location = New System.Drawing.Point(22, 20)
		Me.RdbPortrait.Name = "RdbPortrait"
		Me.RdbPortrait.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.RdbPortrait.Size = New System.Drawing.Size(68, 18)
		Me.RdbPortrait.TabIndex = 37
		Me.RdbPortrait.TabStop = True
		Me.RdbPortrait.Text = "Portrait"
		Me.RdbPortrait.UseVisualStyleBackColor = False
		'
		'RdbLandScape
		'
		Me.RdbLandScape.BackColor = System.Drawing.SystemColors.Window
		Me.RdbLandScape.Cursor = System.Windows.Forms.Cursors.Hand
		Me.RdbLandScape.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.RdbLandScape.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.RdbLandScape.ForeColor = System.Drawing.SystemColors.ControlText
		Me.RdbLandScape.Location = New System.Drawing.Point(106, 20)
		Me.RdbLandScape.Name = "RdbLandScape"
		Me.RdbLandScape.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.RdbLandScape.Size = New System.Drawing.Size(103, 17)
		Me.RdbLandScape.TabIndex = 36
		Me.RdbLandScape.TabStop = True
		Me.RdbLandScape.Text = "LandScape"
		Me.RdbLandScape.UseVisualStyleBackColor = False
		'
		'Label24
		'
		Me.Label24.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.Label24.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Label24.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label24.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label24.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label24.Location = New System.Drawing.Point(-2, -1)
		Me.Label24.Name = "Label24"
		Me.Label24.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label24.Size = New System.Drawing.Size(244, 18)
		Me.Label24.TabIndex = 38
		Me.Label24.Text = "Paper Orientation"
		Me.Label24.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'lblPrintOrClose
		'
		Me.lblPrintOrClose.Location = New System.Drawing.Point(512, 364)
		Me.lblPrintOrClose.Name = "lblPrintOrClose"
		Me.lblPrintOrClose.Size = New System.Drawing.Size(94, 14)
		Me.lblPrintOrClose.TabIndex = 60
		Me.lblPrintOrClose.Text = "0"
		Me.lblPrintOrClose.Visible = False
		'
		'Panel3
		'
		Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Panel3.Controls.Add(Me.Label23)
		Me.Panel3.Controls.Add(Me.Rdbtnwindows)
		Me.Panel3.Controls.Add(Me.Rdbtndos)
		Me.Panel3.Location = New System.Drawing.Point(2, 35)
		Me.Panel3.Name = "Panel3"
		Me.Panel3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Panel3.Size = New System.Drawing.Size(451, 37)
		Me.Panel3.TabIndex = 59
		Me.Panel3.Text = "Print Mode"
		'
		'Label23
		'
		Me.Label23.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.Label23.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Label23.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label23.Location = New System.Drawing.Point(-1, -17)
		Me.Label23.Name = "Label23"
		Me.Label23.Size = New System.Drawing.Size(454, 19)
		Me.Label23.TabIndex = 69
		Me.Label23.Text = "Print Type(DOS/WINDOWS)"
		Me.Label23.TextAlign = System.Drawing.ContentAlignment.TopCenter
		Me.Label23.Visible = False
		'
		'Rdbtnwindows
		'
		Me.Rdbtnwindows.AutoSize = True
		Me.Rdbtnwindows.BackColor = System.Drawing.SystemColors.Window
		Me.Rdbtnwindows.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Rdbtnwindows.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Rdbtnwindows.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Rdbtnwindows.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Rdbtnwindows.Location = New System.Drawing.Point(203, 8)
		Me.Rdbtnwindows.Name = "Rdbtnwindows"
		Me.Rdbtnwindows.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Rdbtnwindows.Size = New System.Drawing.Size(250, 23)
		Me.Rdbtnwindows.TabIndex = 70
		Me.Rdbtnwindows.Text = "Windows(Laser/Inkjet Printer)"
		Me.Rdbtnwindows.UseVisualStyleBackColor = False
		'
		'Rdbtndos
		'
		Me.Rdbtndos.AutoSize = True
		Me.Rdbtndos.BackColor = System.Drawing.SystemColors.Window
		Me.Rdbtndos.Checked = True
		Me.Rdbtndos.Cursor = System.Windows.Forms.Cursors.Hand
		Me.Rdbtndos.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		Me.Rdbtndos.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Rdbtndos.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Rdbtndos.Location = New System.Drawing.Point(5, 7)
		Me.Rdbtndos.Name = "Rdbtndos"
		Me.Rdbtndos.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Rdbtndos.Size = New System.Drawing.Size(203, 23)
		Me.Rdbtndos.TabIndex = 71
		Me.Rdbtndos.TabStop = True
		Me.Rdbtndos.Text = "Dos(Dot Matrix Printer) "
		Me.Rdbtndos.UseVisualStyleBackColor = False
		'
		'Label28
		'
		Me.Label28.BackColor = System.Drawing.Color.Transparent
		Me.Label28.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label28.Location = New System.Drawing.Point(678, 427)
		Me.Label28.Name = "Label28"
		Me.Label28.Size = New System.Drawing.Size(363, 19)
		Me.Label28.TabIndex = 58
		Me.Label28.Text = "Invoice Format On Which Invoice Will Be Printed...."
		Me.Label28.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.Label28.Visible = False
		'
		'Panel2
		'
		Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Panel2.Controls.Add(Me.Label26)
		Me.Panel2.Controls.Add(Me.txttotalnoofpages)
		Me.Panel2.Controls.Add(Me.Label25)
		Me.Panel2.Controls.Add(Me.Label10)
		Me.Panel2.Controls.Add(Me.Label13)
		Me.Panel2.Controls.Add(Me.Label4)
		Me.Panel2.Controls.Add(Me.Text4)
		Me.Panel2.Controls.Add(Me.Text6)
		Me.Panel2.Controls.Add(Me.Text7)
		Me.Panel2.Controls.Add(Me.Label11)
		Me.Panel2.Controls.Add(Me.Label12)
		Me.Panel2.Location = New System.Drawing.Point(2, 238)
		Me.Panel2.Name = "Panel2"
		Me.Panel2.Size = New System.Drawing.Size(215, 70)
		Me.Panel2.TabIndex = 0
		'
		'Label26
		'
		Me.Label26.BackColor = System.Drawing.SystemColors.Window
		Me.Label26.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label26.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label26.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label26.Location = New System.Drawing.Point(2, 49)
		Me.Label26.Name = "Label26"
		Me.Label26.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label26.Size = New System.Drawing.Size(56, 17)
		Me.Label26.TabIndex = 62
		Me.Label26.Text = "Page(s)"
		'
		'txttotalnoofpages
		'
		Me.txttotalnoofpages.AcceptsReturn = True
		Me.txttotalnoofpages.BackColor = System.Drawing.SystemColors.Window
		Me.txttotalnoofpages.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.txttotalnoofpages.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txttotalnoofpages.Enabled = False
		Me.txttotalnoofpages.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txttotalnoofpages.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txttotalnoofpages.Location = New System.Drawing.Point(73, 23)
		Me.txttotalnoofpages.MaxLength = 0
		Me.txttotalnoofpages.Name = "txttotalnoofpages"
		Me.txttotalnoofpages.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txttotalnoofpages.Size = New System.Drawing.Size(27, 20)
		Me.txttotalnoofpages.TabIndex = 61
		'
		'Label25
		'
		Me.Label25.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
		Me.Label25.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Label25.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label25.Location = New System.Drawing.Point(-1, -1)
		Me.Label25.Name = "Label25"
		Me.Label25.Size = New System.Drawing.Size(236, 19)
		Me.Label25.TabIndex = 40
		Me.Label25.Text = "Print Range And Copies"
		Me.Label25.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'CommonDialog1
		'
		Me.CommonDialog1.UseEXDialog = True
		'
		'PTempFormforPrint
		'
		Me.PTempFormforPrint.Location = New System.Drawing.Point(423, 475)
		Me.PTempFormforPrint.Name = "PTempFormforPrint"
		Me.PTempFormforPrint.Size = New System.Drawing.Size(45, 20)
		Me.PTempFormforPrint.TabIndex = 73
		Me.PTempFormforPrint.Visible = False
		'
		'pmsFrmPrintDialogDataGridView
		'
		Me.AcceptButton = Me.Command1
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Window
		Me.CancelButton = Me.Command2
		Me.ClientSize = New System.Drawing.Size(674, 425)
		Me.Controls.Add(Me.lblTitle)
		Me.Controls.Add(Me.lblPartyStateCode)
		Me.Controls.Add(Me.Frame8)
		Me.Controls.Add(Me.PTempFormforPrint)
		Me.Controls.Add(Me.Frame11)
		Me.Controls.Add(Me.Label5)
		Me.Controls.Add(Me.Check9)
		Me.Controls.Add(Me.Frame7)
		Me.Controls.Add(Me.Frame4)
		Me.Controls.Add(Me.Frame3)
		Me.Controls.Add(Me.Frame1)
		Me.Controls.Add(Me.Label16)
		Me.Controls.Add(Me.Label15)
		Me.Controls.Add(Me.Label14)
		Me.Controls.Add(Me.Frame5)
		Me.Controls.Add(Me.Panel1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.KeyPreview = True
		Me.Location = New System.Drawing.Point(11, 30)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "pmsFrmPrintDialogDataGridView"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Print Options"
		Me.Frame11.ResumeLayout(False)
		Me.Frame11.PerformLayout()
		Me.Frame10.ResumeLayout(False)
		Me.Frame9.ResumeLayout(False)
		Me.Frame9.PerformLayout()
		Me.Frame8.ResumeLayout(False)
		Me.Frame8.PerformLayout()
		Me.Frame7.ResumeLayout(False)
		Me.Frame7.PerformLayout()
		Me.Panel4.ResumeLayout(False)
		Me.Panel4.PerformLayout()
		Me.Frame6.ResumeLayout(False)
		Me.Frame6.PerformLayout()
		Me.Frame5.ResumeLayout(False)
		Me.Frame5.PerformLayout()
		Me.Frame4.ResumeLayout(False)
		Me.Frame3.ResumeLayout(False)
		Me.Frame2.ResumeLayout(False)
		Me.Frame2.PerformLayout()
		Me.Frame1.ResumeLayout(False)
		Me.Frame1.PerformLayout()
		Me.Panel1.ResumeLayout(False)
		Me.Panel1.PerformLayout()
		Me.Panel5.ResumeLayout(False)
		Me.Panel3.ResumeLayout(False)
		Me.Panel3.PerformLayout()
		Me.Panel2.ResumeLayout(False)
		Me.Panel2.PerformLayout()
		CType(Me.PTempFormforPrint, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region 
End Class
