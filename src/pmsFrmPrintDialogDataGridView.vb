' Designer-generated part of a Windows form, declaring its tooltip, save-file dialog and panel,
' plus two private Short fields.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class pmsFrmPrintDialogDataGridView
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public CommonDialog1Save As SaveFileDialog
    ''' <summary>
    ''' WithEvents lets methods handle this panel's events through Handles clauses.
    ''' </summary>
    Friend WithEvents Panel5 As Panel

    ' Dependecy variables
    Dim W_PrintSel As Short
    Dim printDetination_ As Short

End Class
