<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmGSTNew
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lblGSTR = New System.Windows.Forms.Label()
        Me.lblProcess = New System.Windows.Forms.Label()
        Me.lblSheetName = New System.Windows.Forms.Label()
        Me.dtp1 = New System.Windows.Forms.DateTimePicker()
        Me.pBar = New System.Windows.Forms.ProgressBar()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.dg = New System.Windows.Forms.DataGridView()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExportToExcelToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.dg1 = New System.Windows.Forms.DataGridView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Panel13 = New System.Windows.Forms.Panel()
        Me.Panel12 = New System.Windows.Forms.Panel()
        Me.btnCRReport = New System.Windows.Forms.Button()
        Me.Panel11 = New System.Windows.Forms.Panel()
        Me.btnSync = New System.Windows.Forms.Button()
        Me.Panel10 = New System.Windows.Forms.Panel()
        Me.btnPrintPreView = New System.Windows.Forms.Button()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.btnReject = New System.Windows.Forms.Button()
        Me.Panel2.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.Panel4.SuspendLayout()
        CType(Me.dg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.Panel5.SuspendLayout()
        CType(Me.dg1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel13.SuspendLayout()
        Me.Panel12.SuspendLayout()
        Me.Panel11.SuspendLayout()
        Me.Panel10.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.lblProcess)
        Me.Panel2.Controls.Add(Me.lblSheetName)
        Me.Panel2.Controls.Add(Me.dtp1)
        Me.Panel2.Controls.Add(Me.pBar)
        Me.Panel2.Controls.Add(Me.lblGSTR)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(984, 58)
        Me.Panel2.TabIndex = 0
        '
        'lblGSTR
        '
        Me.lblGSTR.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblGSTR.Font = New System.Drawing.Font("Arial", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lblGSTR.ForeColor = System.Drawing.Color.Navy
        Me.lblGSTR.Location = New System.Drawing.Point(0, 0)
        Me.lblGSTR.Name = "lblGSTR"
        Me.lblGSTR.Padding = New System.Windows.Forms.Padding(6, 4, 0, 0)
        Me.lblGSTR.Size = New System.Drawing.Size(984, 26)
        Me.lblGSTR.TabIndex = 0
        '
        'lblProcess
        '
        Me.lblProcess.AutoSize = True
        Me.lblProcess.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.lblProcess.ForeColor = System.Drawing.Color.Maroon
        Me.lblProcess.Location = New System.Drawing.Point(8, 34)
        Me.lblProcess.Name = "lblProcess"
        Me.lblProcess.Size = New System.Drawing.Size(0, 15)
        Me.lblProcess.TabIndex = 1
        '
        'lblSheetName
        '
        Me.lblSheetName.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSheetName.Location = New System.Drawing.Point(430, 34)
        Me.lblSheetName.Name = "lblSheetName"
        Me.lblSheetName.Size = New System.Drawing.Size(230, 16)
        Me.lblSheetName.TabIndex = 2
        Me.lblSheetName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtp1
        '
        Me.dtp1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtp1.CustomFormat = "MMM yyyy"
        Me.dtp1.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtp1.Location = New System.Drawing.Point(668, 31)
        Me.dtp1.Name = "dtp1"
        Me.dtp1.ShowUpDown = True
        Me.dtp1.Size = New System.Drawing.Size(100, 20)
        Me.dtp1.TabIndex = 3
        '
        'pBar
        '
        Me.pBar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pBar.Location = New System.Drawing.Point(776, 31)
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(200, 20)
        Me.pBar.TabIndex = 4
        Me.pBar.Visible = False
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 58)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.Panel4)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.Panel5)
        Me.SplitContainer1.Size = New System.Drawing.Size(984, 563)
        Me.SplitContainer1.SplitterDistance = 360
        Me.SplitContainer1.TabIndex = 1
        '
        'Panel4
        '
        Me.Panel4.Controls.Add(Me.dg)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel4.Location = New System.Drawing.Point(0, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(984, 360)
        Me.Panel4.TabIndex = 0
        '
        'dg
        '
        Me.dg.AllowUserToAddRows = False
        Me.dg.AllowUserToDeleteRows = False
        Me.dg.BackgroundColor = System.Drawing.Color.White
        Me.dg.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dg.ContextMenuStrip = Me.ContextMenuStrip1
        Me.dg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dg.Location = New System.Drawing.Point(0, 0)
        Me.dg.Name = "dg"
        Me.dg.Size = New System.Drawing.Size(984, 360)
        Me.dg.TabIndex = 0
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExportToExcelToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(155, 26)
        '
        'ExportToExcelToolStripMenuItem
        '
        Me.ExportToExcelToolStripMenuItem.Name = "ExportToExcelToolStripMenuItem"
        Me.ExportToExcelToolStripMenuItem.Size = New System.Drawing.Size(154, 22)
        Me.ExportToExcelToolStripMenuItem.Text = "Export To Excel"
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.dg1)
        Me.Panel5.Controls.Add(Me.Label2)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel5.Location = New System.Drawing.Point(0, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(984, 199)
        Me.Panel5.TabIndex = 0
        '
        'dg1
        '
        Me.dg1.AllowUserToAddRows = False
        Me.dg1.AllowUserToDeleteRows = False
        Me.dg1.BackgroundColor = System.Drawing.Color.White
        Me.dg1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dg1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.dg1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dg1.Location = New System.Drawing.Point(0, 20)
        Me.dg1.Name = "dg1"
        Me.dg1.Size = New System.Drawing.Size(984, 179)
        Me.dg1.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(984, 20)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Advance Tax Details"
        '
        'Panel13
        '
        Me.Panel13.Controls.Add(Me.Panel6)
        Me.Panel13.Controls.Add(Me.Panel10)
        Me.Panel13.Controls.Add(Me.Panel11)
        Me.Panel13.Controls.Add(Me.Panel12)
        Me.Panel13.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel13.Location = New System.Drawing.Point(0, 621)
        Me.Panel13.Name = "Panel13"
        Me.Panel13.Size = New System.Drawing.Size(984, 40)
        Me.Panel13.TabIndex = 2
        '
        'Panel12
        '
        Me.Panel12.Controls.Add(Me.btnCRReport)
        Me.Panel12.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel12.Name = "Panel12"
        Me.Panel12.Padding = New System.Windows.Forms.Padding(6)
        Me.Panel12.Size = New System.Drawing.Size(130, 40)
        Me.Panel12.TabIndex = 0
        '
        'btnCRReport
        '
        Me.btnCRReport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnCRReport.Enabled = False
        Me.btnCRReport.Name = "btnCRReport"
        Me.btnCRReport.TabIndex = 0
        Me.btnCRReport.Text = "CR &Report"
        '
        'Panel11
        '
        Me.Panel11.Controls.Add(Me.btnSync)
        Me.Panel11.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel11.Name = "Panel11"
        Me.Panel11.Padding = New System.Windows.Forms.Padding(6)
        Me.Panel11.Size = New System.Drawing.Size(130, 40)
        Me.Panel11.TabIndex = 1
        '
        'btnSync
        '
        Me.btnSync.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnSync.Enabled = False
        Me.btnSync.Name = "btnSync"
        Me.btnSync.TabIndex = 0
        Me.btnSync.Text = "&Sync"
        '
        'Panel10
        '
        Me.Panel10.Controls.Add(Me.btnPrintPreView)
        Me.Panel10.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel10.Name = "Panel10"
        Me.Panel10.Padding = New System.Windows.Forms.Padding(6)
        Me.Panel10.Size = New System.Drawing.Size(130, 40)
        Me.Panel10.TabIndex = 2
        '
        'btnPrintPreView
        '
        Me.btnPrintPreView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnPrintPreView.Name = "btnPrintPreView"
        Me.btnPrintPreView.TabIndex = 0
        Me.btnPrintPreView.Text = "&Print/Preview"
        '
        'Panel6
        '
        Me.Panel6.Controls.Add(Me.btnReject)
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Padding = New System.Windows.Forms.Padding(6)
        Me.Panel6.Size = New System.Drawing.Size(130, 40)
        Me.Panel6.TabIndex = 3
        '
        'btnReject
        '
        Me.btnReject.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnReject.Name = "btnReject"
        Me.btnReject.TabIndex = 0
        Me.btnReject.Text = "&Close"
        '
        'frmGSTNew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(984, 661)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.Panel13)
        Me.Controls.Add(Me.Panel2)
        Me.Name = "frmGSTNew"
        Me.Text = "GST Reports"
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        CType(Me.dg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        CType(Me.dg1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel13.ResumeLayout(False)
        Me.Panel12.ResumeLayout(False)
        Me.Panel11.ResumeLayout(False)
        Me.Panel10.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents Panel2 As System.Windows.Forms.Panel
    Public WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Public WithEvents lblProcess As System.Windows.Forms.Label
    Public WithEvents lblSheetName As System.Windows.Forms.Label
    Public WithEvents Panel13 As System.Windows.Forms.Panel
    Public WithEvents btnSync As System.Windows.Forms.Button
    Public WithEvents btnReject As System.Windows.Forms.Button
    Public WithEvents dg As System.Windows.Forms.DataGridView
    Public WithEvents Panel12 As System.Windows.Forms.Panel
    Public WithEvents btnCRReport As System.Windows.Forms.Button
    Public WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Public WithEvents ExportToExcelToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents Panel4 As System.Windows.Forms.Panel
    Public WithEvents Panel11 As System.Windows.Forms.Panel
    Public WithEvents dg1 As System.Windows.Forms.DataGridView
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents pBar As System.Windows.Forms.ProgressBar
    Friend WithEvents btnPrintPreView As System.Windows.Forms.Button
    Public WithEvents Panel5 As Panel
    Public WithEvents Panel10 As Panel
    Public WithEvents Panel6 As Panel
    Public WithEvents lblGSTR As Label
    Public WithEvents dtp1 As System.Windows.Forms.DateTimePicker
End Class
