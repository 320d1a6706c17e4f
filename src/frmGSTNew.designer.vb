Partial Class frmGSTNew
    Inherits System.Windows.Forms.Form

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
End Class
