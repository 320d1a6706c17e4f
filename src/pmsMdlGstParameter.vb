Imports System.Data.OleDb

Module pmsMdlGstParameter

    ''' <summary>
    ''' Prepares the GST parameter form on its credit-note settings: the "Registered / UnRegistered
    ''' Party Report (Include Credit)" boxes show the stored GSTCREDITLESSREGPARTY /
    ''' GSTCREDITLESSUNREGPARTY flags (a missing row is created as 0, so that ticking a box can
    ''' update it), and the first tab, which holds them, is selected. The caller shows the form.
    ''' </summary>
    Public Sub MRV_CreditSetting4regunregparty(ByVal frm As pmsFrmGSTParameter, ByVal connStr As String)
        Dim cn As New OleDbConnection(connStr)
        cn.Open()
        Dim flags(1) As Boolean
        Dim keys() As String = {"GSTCREDITLESSREGPARTY", "GSTCREDITLESSUNREGPARTY"}
        For i As Integer = 0 To 1
            Dim dt As New DataTable
            Dim da As New OleDbDataAdapter(New OleDbCommand("select FieldValue1 from PARAMETER2 where ucase(fieldname1) = ?", cn))
            da.SelectCommand.Parameters.AddWithValue("@fieldname1", keys(i))
            da.Fill(dt)
            If dt.Rows.Count > 0 Then
                flags(i) = Val(dt.Rows(0)("FieldValue1").ToString) > 0
            Else
                Dim cmd As New OleDbCommand("insert into PARAMETER2(FIELDNAME1, FieldValue1) values(?, 0)", cn)
                cmd.Parameters.AddWithValue("@fieldname1", keys(i))
                cmd.ExecuteNonQuery()
            End If
        Next
        cn.Close()
        frm.CheckBox3.Checked = flags(0)
        frm.CheckBox4.Checked = flags(1)
        frm.TabControl1.SelectedTab = frm.TabPage1
    End Sub

End Module
