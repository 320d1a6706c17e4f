Imports System.Data.OleDb
Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Saves the five GST ledger accounts (btn7) in parameter2, one row per key. A name typed in a
    ''' combo that is not yet an account of that type is created as a new party first, with the
    ''' next free code. Nothing is saved while two combos name the same account.
    ''' </summary>
    Private Sub CheckExitsParty()
        Dim Con As New OleDbConnection
        pmsOpenConnection(Con)
        v = 1
        PartyAccountDuplicate()
        If v = 0 Then Exit Sub
        asSaveGSTLedgerAccount(Con, cmbElcashLedger, "GST_ELCASHLEDGER_AC", 16)
        asSaveGSTLedgerAccount(Con, cmbInterst, "GST_INTEREST_AC_LIABILITY", 5)
        asSaveGSTLedgerAccount(Con, cmbPenalty, "GST_PENALTY_AC_LIABILITY", 5)
        asSaveGSTLedgerAccount(Con, cmbFee, "GST_FEE_AC_LIABILITY", 5)
        asSaveGSTLedgerAccount(Con, cmbOther, "GST_OTHERS_AC_LIABILITY", 5)
        Con.Close()
        MsgBox("Records Saved Successfully.", MsgBoxStyle.OkOnly, ttL)
    End Sub

    Private Sub asSaveGSTLedgerAccount(ByVal Con As OleDbConnection, ByVal cmb As ComboBox, ByVal fieldName As String, ByVal accType As Integer)
        Dim accName As String = cmb.Text.Trim
        If accName = "" Then Exit Sub
        Dim dt As New DataTable
        Dim da As New OleDbDataAdapter(New OleDbCommand("select pcode from party where pname = ? and accounttype = ?", Con))
        da.SelectCommand.Parameters.AddWithValue("@pname", accName)
        da.SelectCommand.Parameters.AddWithValue("@accounttype", accType)
        da.Fill(dt)
        Dim accCode As Long
        If dt.Rows.Count > 0 Then
            accCode = dt.Rows(0)("pcode")
        Else
            MaxPCode()
            accCode = Pcode
            Dim ins As New OleDbCommand("insert into party(pcode, pname, accounttype) values(?, ?, ?)", Con)
            ins.Parameters.AddWithValue("@pcode", accCode)
            ins.Parameters.AddWithValue("@pname", accName)
            ins.Parameters.AddWithValue("@accounttype", accType)
            ins.ExecuteNonQuery()
        End If
        Dim del As New OleDbCommand("delete from parameter2 where fieldname1 = ?", Con)
        del.Parameters.AddWithValue("@fieldname1", fieldName)
        del.ExecuteNonQuery()
        Dim cmd As New OleDbCommand("insert into parameter2(fieldname1, fieldvalue1) values(?, ?)", Con)
        cmd.Parameters.AddWithValue("@fieldname1", fieldName)
        cmd.Parameters.AddWithValue("@fieldvalue1", accCode)
        cmd.ExecuteNonQuery()
    End Sub
End Class
