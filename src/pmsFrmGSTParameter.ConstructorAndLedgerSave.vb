Imports System.Data.OleDb
Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Saves the five GST ledger accounts picked in the combos (btn7) in parameter2, one row per
    ''' key holding the account's code. A combo left on its blank entry keeps its stored account.
    ''' Nothing is saved while two combos name the same account.
    ''' </summary>
    Private Sub CheckExitsParty()
        Dim Con As New OleDbConnection
        pmsOpenConnection(Con)
        v = 1
        PartyAccountDuplicate()
        If v = 0 Then Exit Sub
        asSaveGSTLedgerAccount(Con, cmbElcashLedger, "GST_ELCASHLEDGER_AC")
        asSaveGSTLedgerAccount(Con, cmbInterst, "GST_INTEREST_AC_LIABILITY")
        asSaveGSTLedgerAccount(Con, cmbPenalty, "GST_PENALTY_AC_LIABILITY")
        asSaveGSTLedgerAccount(Con, cmbFee, "GST_FEE_AC_LIABILITY")
        asSaveGSTLedgerAccount(Con, cmbOther, "GST_OTHERS_AC_LIABILITY")
        Con.Close()
        MsgBox("Records Saved Successfully.", MsgBoxStyle.OkOnly, ttL)
    End Sub

    Private Sub asSaveGSTLedgerAccount(ByVal Con As OleDbConnection, ByVal cmb As ComboBox, ByVal fieldName As String)
        Dim accCode As Long = Val(If(cmb.SelectedValue, "").ToString)
        If accCode = 0 Then Exit Sub
        Dim del As New OleDbCommand("delete from parameter2 where fieldname1 = ?", Con)
        del.Parameters.AddWithValue("@fieldname1", fieldName)
        del.ExecuteNonQuery()
        Dim cmd As New OleDbCommand("insert into parameter2(fieldname1, fieldvalue1) values(?, ?)", Con)
        cmd.Parameters.AddWithValue("@fieldname1", fieldName)
        cmd.Parameters.AddWithValue("@fieldvalue1", accCode)
        cmd.ExecuteNonQuery()
    End Sub
End Class
