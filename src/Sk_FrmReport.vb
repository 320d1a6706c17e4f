' The formatted grid preview window (RG_FormattedGridPrintPreview_Net): shows the report put in
' Sk_CViewer.ReportSource.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Sk_FrmReport
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Public WithEvents Sk_CViewer As CrystalDecisions.Windows.Forms.CrystalReportViewer

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Sk_CViewer = New CrystalDecisions.Windows.Forms.CrystalReportViewer()
        Me.SuspendLayout()
        '
        'Sk_CViewer
        '
        Me.Sk_CViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Sk_CViewer.Location = New System.Drawing.Point(0, 0)
        Me.Sk_CViewer.Name = "Sk_CViewer"
        Me.Sk_CViewer.Size = New System.Drawing.Size(984, 661)
        Me.Sk_CViewer.TabIndex = 0
        '
        'Sk_FrmReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(984, 661)
        Me.Controls.Add(Me.Sk_CViewer)
        Me.Name = "Sk_FrmReport"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Print Preview"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)
    End Sub
End Class
