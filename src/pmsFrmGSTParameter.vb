' Designer-generated partial Windows Form class that declares the form's controls (a text box, a
' label, grid columns and two panels) as fields, plus a few plain working fields.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared WithEvents so that procedures with a Handles clause can receive this control's
    ''' events.
    ''' </summary>
    Friend WithEvents txtCompositionTaxRate As TextBox
    Friend WithEvents Label32 As Label
    Friend WithEvents DataGridViewTextBoxColumn1 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn1 As DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents Panel17 As Panel
    Friend WithEvents Panel16 As Panel

    ''' <summary>
    ''' Dim at class level makes these fields Private, and each keeps its value for the life of the
    ''' form instance.
    ''' </summary>
    Dim ttL As String
    Dim dtState As DataTable
    Dim dtStateMaster As DataTable
    Dim Pcode As Integer
    Dim v As Integer
End Class
