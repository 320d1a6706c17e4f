Partial Public Class pmsFrmGSTR3BAutoGenerate
    Inherits Form

    Private ReadOnly dtpFromDate As DateTimePicker
    Private ReadOnly dtpToDate As DateTimePicker
    Private ReadOnly chkCreditSelectAll As CheckBox
    Private ReadOnly chkRegisteredCredit As CheckBox
    Private ReadOnly chkUnregisteredCredit As CheckBox
    Private ReadOnly rdoByRecDate As RadioButton
    Private ReadOnly rdoByInvDate As RadioButton
    Private ReadOnly rdoValidate As RadioButton
    Private ReadOnly rdoContinueAnyway As RadioButton
    Private ReadOnly chkConfirm As CheckBox
    Private ReadOnly btnGenerate As Button
    Private ReadOnly btnCancel As Button
End Class
