' Filters a string using the invalidchar table: one-character entries are the characters kept, and
' two-character entries are sequences removed afterwards. Each call reads the table, then runs a
' per-character pass followed by a per-pair pass.
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json

Partial Module ModPrintDailogDataGridView
#Region "invalid characters check"
    ''' <summary>
    ''' Returns the filtered string. When K_Replace_Char is empty, rejected characters are dropped
    ''' rather than replaced.
    ''' </summary>
    Function K_Check_Invalid_Char1_NET(ByRef target As Object, Optional ByRef K_Replace_Char As String = "") As String
        Dim taget As Object
        Dim T_Char As Object
        Dim B_Char As Object
        Dim I_Flag As Object
        Dim I_Cntr As Object
        Dim J_Cntr As Object
        Dim K_a As Object
        Dim K_b As Object
        Dim I_Char As Object
        Dim K_c As String
        Dim S_Char As String
        Dim L_Char As String

        Dim Acon As New OleDbConnection
        mdlCommon.pmsOpenConnection(Acon)

        Dim Sqltxt As String = String.Empty
        Sqltxt = "select kchar from invalidchar"
        Dim flxReader As OleDbDataReader

        Dim Acmd As New OleDbCommand

        Acmd = New OleDbCommand(Sqltxt, Acon)

        Try
        flxReader = Acmd.ExecuteReader
        If flxReader.HasRows = True Then
            Do While flxReader.Read()
                ' One-character entries collect into S_Char and two-character entries into a
                ' comma-joined L_Char; entries of other lengths are ignored.
                If Len(flxReader.Item("kchar").ToString()) = 1 Then
                    S_Char = S_Char & flxReader.Item("kchar").ToString()
                Else
                    If Len(flxReader.Item("kchar").ToString()) = 2 Then
                        L_Char = L_Char & flxReader.Item("kchar").ToString() & ","
                    End If
                End If
            Loop
        End If
        Finally
            ' The reader and connection are closed even when the query fails.
            If flxReader IsNot Nothing Then flxReader.Close()
            Acon.Close()
        End Try

        If Len(L_Char) > 2 Then
            If InStr(L_Char, ",") > 0 Then
                L_Char = Mid(L_Char, 1, Len(L_Char) - 1)
            End If
        End If

        K_c = S_Char

        For K_a = 1 To Len(target)
            ' Spaces are kept whatever the table holds.
            If Not Asc(Mid(target, K_a, 1)) = 32 Then
                K_b = Mid(target, K_a, 1)
                ' A character survives only if it is among the one-character entries; any other
                ' goes to B_Char.
                If InStr(1, K_c, K_b) > 0 Then
                    I_Char = I_Char & Mid(target, K_a, 1) 'valid character
                Else
                    B_Char = B_Char & Mid(target, K_a, 1)  'In valid character
                    If K_Replace_Char <> "" Then
                        I_Char = I_Char & K_Replace_Char
                    End If
                End If
            Else
                If Asc(Mid(target, K_a, 1)) = 32 Then
                    I_Char = I_Char & Mid(target, K_a, 1)
                End If
            End If
        Next

        taget = Split(L_Char, ",")
        For I_Cntr = LBound(taget) To UBound(taget)
            For J_Cntr = 1 To Len(I_Char)
                B_Char = UCase(Mid(I_Char, J_Cntr, 2))
                ' A matched pair drops both of its characters, because the flag skips the next
                ' one. For example, entry "ab" on "xABy" gives "xy".
                If I_Flag = 1 Then
                    I_Flag = 0
                ElseIf UCase(taget(I_Cntr)) = B_Char Then
                    I_Flag = 1
                Else
                    T_Char = T_Char & Mid(I_Char, J_Cntr, 1)
                    I_Flag = 0
                End If
            Next
            ' Each pair's result feeds the next, so the pairs are removed in turn.
            I_Char = T_Char
            T_Char = ""
            I_Flag = 0
        Next
        Return I_Char
    End Function
#End Region

End Module
