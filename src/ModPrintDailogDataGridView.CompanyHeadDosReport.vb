' Builds a multi-line text header for character-mode printing from the first row of the company
' table. The table is read once through pmsOpenConnection and pmsFillTable, and the connection is
' closed before any row is used. Up to four lines are then built: the company name, its nature,
' its address, and a line of registration numbers and phones. Each line is trimmed, cut to a width
' chosen by PrintSize, prefixed with control characters and ended with a carriage return. All
' lines are joined into the one string the function returns. The name line is always written, and
' the other lines are left out when they are blank.
Partial Module ModPrintDailogDataGridView
    Public Function CompanyHeadDosGeneralReportNew_NET(ByVal PrintSize)
        ' Any failing statement is skipped and execution goes on with the next one. A DBNull field
        ' or an empty company table therefore does not raise; the caller gets whatever Str2 holds
        ' at the end.
        On Error Resume Next
        Dim Str1 As String, Str2 As String, Ind As Object, Pos As Object, Cnt As Integer, Ctr As Object = 0

        Dim dt As New System.Data.DataTable
        Dim con As New System.Data.OleDb.OleDbConnection
        pmsOpenConnection(con)
        Dim SQLstr As String = String.Empty

        SQLstr = "select * from company"

        dt = pmsFillTable(SQLstr, con)
        ' The DataTable is already filled, so closing here does not affect the reads below.
        con.Close()

        ' Only a value equal to 1 selects the narrow widths, 40 for the name and 80 for the other
        ' lines. Any other value, including Nothing, takes the wider 68/136 branch.
        If PrintSize = 1 Then
            Cnt = 40
            ' Only the first row of the company table is read. Any further rows are ignored.
            Str1 = dt.Rows(0).Item("name")
            Str1 = LTrim(RTrim(Str1))
            Pos = Len(Str1)
            If Pos > Cnt Then
                ' Names longer than Cnt keep only their first Cnt characters. For example, a
                ' 50-character name becomes its first 40 characters here.
                Str1 = LTrim(RTrim(Mid(Str1, 1, Cnt)))
            End If
            Ind = (Cnt - Pos) / 2
            ' Str2 is assigned rather than appended at this point, so the narrow header always
            ' starts with this control character.
            Str2 = (Chr(18))
            Ctr = Ctr + 1
            Str2 = Str2 + (Chr(14))
            Str2 = Str2 + Str1 + (Chr(13))
            Ctr = Ctr + 1
            Str1 = ""
            Cnt = 80
            Str1 = dt.Rows(0).Item("nature")
            Str1 = LTrim(RTrim(Str1))
            Pos = Len(Str1)
            If Pos > Cnt Then
                Str1 = Mid(Str1, 1, Cnt)
            End If
            Ind = (Cnt - Pos) / 2
            ' Blank values produce no line at all, so the header can shrink to just the name line.
            If Len(LTrim(RTrim(Str1))) > 0 Then
                Str2 = Str2 + (Chr(18))
                Str2 = Str2 + Str1 + (Chr(13))
                Ctr = Ctr + 1
            End If
            Str1 = ""
            Cnt = 80
            ' The address parts are appended with no separator between them. For example, "12 Main
            ' St" and "Pune" become "12 Main StPune".
            Str1 = dt.Rows(0).Item("address1")
            If Len(LTrim(RTrim(dt.Rows(0).Item("address2")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("address2")))
            End If
            If Len(LTrim(RTrim(dt.Rows(0).Item("city")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("city")))
            End If
            If Len(LTrim(RTrim(dt.Rows(0).Item("pincode")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("pincode")))
            End If
            Str1 = LTrim(RTrim(Str1))
            Pos = Len(Str1)
            If Pos > Cnt Then
                Str1 = LTrim(RTrim(Mid(Str1, 1, Cnt)))
            End If
            Ind = (Cnt - Pos) / 2
            If Len(LTrim(RTrim(Str1))) > 0 Then
                Str2 = Str2 + (Chr(18))
                Str2 = Str2 + Str1 + (Chr(13))
                Ctr = Ctr + 1
            End If
            Str1 = ""
            Cnt = 80
            Str1 = ""
            If Len(LTrim(RTrim(dt.Rows(0).Item("bstno")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("bstno")))
            End If
            ' These three spaces are added even when bstno or cstno is blank. The trim further
            ' down only removes them when they end up at either end of the line.
            Str1 = Str1 + Space(3)
            If Len(LTrim(RTrim(dt.Rows(0).Item("cstno")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("cstno")))
            End If
            Str1 = Str1 + Space(3)
            If Len(LTrim(RTrim(dt.Rows(0).Item("dlno")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("dlno")))
            End If
            ' phone2 and phone3 are considered only when phone1 is present. They are joined to it
            ' with commas, for example "111,222".
            If Len(LTrim(RTrim(dt.Rows(0).Item("phone1")))) > 0 Then
                Str1 = Str1 + Space(3)
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("phone1")))
                If Len(LTrim(RTrim(dt.Rows(0).Item("phone2")))) > 0 Then
                    Str1 = Str1 + "," + LTrim(RTrim(dt.Rows(0).Item("phone2")))
                End If
                If Len(LTrim(RTrim(dt.Rows(0).Item("phone3")))) > 0 Then
                    Str1 = Str1 + "," + LTrim(RTrim(dt.Rows(0).Item("phone3")))
                End If
            End If

            ' With bstno and dlno blank and cstno "C1", the built text "   C1   " is trimmed to
            ' "C1" before the width check.
            Str1 = LTrim(RTrim(Str1))
            Pos = Len(Str1)
            If Pos > Cnt Then
                Str1 = LTrim(RTrim(Mid(Str1, 1, Cnt)))
            End If
            Ind = (Cnt - Pos) / 2
            If Len(LTrim(RTrim(Str1))) > 0 Then
                Str2 = Str2 + (Chr(18))
                Str2 = Str2 + Str1 + (Chr(13))
                Ctr = Ctr + 1
            End If
        Else
            ' This is the wide layout. It uses the same steps and field order as the narrow
            ' branch, but with 68 characters for the name and 136 for the other lines.
            Cnt = 68
            Str1 = dt.Rows(0).Item("name")
            Str1 = LTrim(RTrim(Str1))
            Pos = Len(Str1)
            If Pos > Cnt Then
                Str1 = LTrim(RTrim(Mid(Str1, 1, Cnt)))
            End If
            Ind = (Cnt - Pos) / 2
            ' Unlike the narrow branch, this appends to Str2 and adds a space after the control
            ' character ahead of the name.
            Str2 = Str2 + (Chr(18) + " ")
            Ctr = Ctr + 1
            Str2 = Str2 + (Chr(14))
            Str2 = Str2 + Str1 + (Chr(13))
            Ctr = Ctr + 1
            Str1 = ""
            Cnt = 136
            Str1 = dt.Rows(0).Item("nature")
            Str1 = LTrim(RTrim(Str1))
            Pos = Len(Str1)
            If Pos > Cnt Then
                Str1 = Mid(Str1, 1, Cnt)
            End If
            Ind = (Cnt - Pos) / 2
            If Len(LTrim(RTrim(Str1))) > 0 Then
                Str2 = Str2 + (Chr(18))
                Str2 = Str2 + Str1 + (Chr(13))
                Ctr = Ctr + 1
            End If
            Str1 = ""
            Cnt = 136
            Str1 = dt.Rows(0).Item("address1")
            If Len(LTrim(RTrim(dt.Rows(0).Item("address2")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("address2")))
            End If
            If Len(LTrim(RTrim(dt.Rows(0).Item("city")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("city")))
            End If
            If Len(LTrim(RTrim(dt.Rows(0).Item("pincode")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("pincode")))
            End If
            Str1 = LTrim(RTrim(Str1))
            Pos = Len(Str1)
            If Pos > Cnt Then
                Str1 = LTrim(RTrim(Mid(Str1, 1, Cnt)))
            End If
            Ind = (Cnt - Pos) / 2
            If Len(LTrim(RTrim(Str1))) > 0 Then
                Str2 = Str2 + (Chr(18))
                Str2 = Str2 + Str1 + (Chr(13))
                Ctr = Ctr + 1
            End If
            Str1 = ""
            Cnt = 136
            Str1 = ""
            If Len(LTrim(RTrim(dt.Rows(0).Item("bstno")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("bstno")))
            End If
            Str1 = Str1 + Space(3)
            If Len(LTrim(RTrim(dt.Rows(0).Item("cstno")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("cstno")))
            End If
            Str1 = Str1 + Space(3)
            If Len(LTrim(RTrim(dt.Rows(0).Item("dlno")))) > 0 Then
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("dlno")))
            End If
            If Len(LTrim(RTrim(dt.Rows(0).Item("phone1")))) > 0 Then
                Str1 = Str1 + Space(3)
                Str1 = Str1 + LTrim(RTrim(dt.Rows(0).Item("phone1")))
                If Len(LTrim(RTrim(dt.Rows(0).Item("phone2")))) > 0 Then
                    Str1 = Str1 + "," + LTrim(RTrim(dt.Rows(0).Item("phone2")))
                End If
                If Len(LTrim(RTrim(dt.Rows(0).Item("phone3")))) > 0 Then
                    Str1 = Str1 + "," + LTrim(RTrim(dt.Rows(0).Item("phone3")))
                End If
            End If

            Str1 = LTrim(RTrim(Str1))
            Pos = Len(Str1)
            If Pos > Cnt Then
                Str1 = LTrim(RTrim(Mid(Str1, 1, Cnt)))
            End If
            Ind = (Cnt - Pos) / 2
            If Len(LTrim(RTrim(Str1))) > 0 Then
                Str2 = Str2 + (Chr(18))
                Str2 = Str2 + Str1 + (Chr(13))
                Ctr = Ctr + 1
            End If

        End If

        ' Only the concatenated header text is handed back. The function has no declared return
        ' type, so the result is returned as an Object.
        CompanyHeadDosGeneralReportNew_NET = Str2
    End Function
End Module
