Partial Class pmsFrmPrintDialogDataGridView
    Inherits System.Windows.Forms.Form

    Public WithEvents Label15 As Label
    Public WithEvents Label14 As Label
    Public WithEvents Label13 As Label
    Public WithEvents Label12 As Label
    Public WithEvents Label11 As Label
    Public WithEvents Label10 As Label
    Public WithEvents Label5 As Label
    Public WithEvents Label4 As Label
    Public WithEvents Label27 As Label
    Public WithEvents Label29 As Label
    Public WithEvents Label19 As Label
    Public WithEvents Label20 As Label
    Public WithEvents chk_defprint As CheckBox
    Public WithEvents Panel4 As Panel
    Public WithEvents Option2 As RadioButton
    Public WithEvents Option1 As RadioButton
    Public WithEvents Label3 As Label
    Public WithEvents RdBtnSpaceThird As RadioButton
    Public WithEvents RdBtnSpaceSecond As RadioButton
    Public WithEvents RdBtnSpaceOne As RadioButton
    Public WithEvents Label22 As Label
    Public WithEvents Label21 As Label
    Public WithEvents lblpapersettings As Label
    Public WithEvents lblPrintdestination As Label
    Public WithEvents lblFootertype As Label
    Public WithEvents lblPrintArea As Label
    Public WithEvents lblPrintMode As Label
    Public WithEvents lblheaderinformation As Label
    Public WithEvents lblPartyStateCode As Label
    Public WithEvents lblTitle As Label
    Public WithEvents Panel1 As Panel
    Public WithEvents Panel3 As Panel
    Public WithEvents Label23 As Label
    Public WithEvents Rdbtnwindows As RadioButton
    Public WithEvents Rdbtndos As RadioButton
    Public WithEvents Label28 As Label
    Public WithEvents Panel2 As Panel
    Public WithEvents Label26 As Label
    Public WithEvents txttotalnoofpages As TextBox
    Public WithEvents Label25 As Label
    Public WithEvents CommonDialog1 As PrintDialog
    Public WithEvents PTempFormforPrint As DataGridView
End Class
