' Builds a company header block for text-mode reports, copies a finished print file to a new name,
' counts line breaks in report text, and rearranges this print dialog when an output mode or one
' of three option buttons is chosen. The header function reads the company table through
' pmsOpenConnection and pmsFillTable and returns one string of up to four lines, each ending in a
' carriage return and prefixed with printer control characters. The two mode handlers position
' panels by chaining each control's location off the one placed just before it. Both use the
' shared MenuDisp value to pick between a full and a reduced layout. All the methods with a body
' run under On Error Resume Next, so a failing statement is skipped rather than raised.
Imports System.Data.OleDb

Imports System.IO.Ports

Imports System.Drawing.Printing
Imports System.Drawing


Partial Friend Class pmsFrmPrintDialogDataGridView
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns an Object holding the header string. PrintSize 1 selects a 40-character name line
    ''' and 80-character detail lines. Any other value selects 68 and 136. The connection is closed
    ''' before any row is read, because pmsFillTable has already copied the rows into dt1.
    ''' </summary>
    Function CompanyHeadDosGeneralReportNew(ByVal PrintSize)
        On Error Resume Next
        Dim I As Integer = 0
        Dim CharMax As Integer
        Dim SpaceCount As Integer
        Dim CompaName As String
        Dim H As String
        Dim Pat As String

        Dim dt1 As New DataTable

        Dim cn1 As New OleDbConnection
        Call pmsOpenConnection(cn1)

        Dim mySql1 As String = String.Empty
        mySql1 = "select * from company"
        ' Only the first row of the company table is used; any further rows are ignored.
        dt1 = pmsFillTable(mySql1, cn1)
        cn1.Close()
        cn1.Dispose()


        If PrintSize = 1 Then
            CharMax = 40

            CompaName = CStr(dt1.Rows(0)("name"))
            CompaName = LTrim(RTrim(CompaName))
            ' Names longer than CharMax are cut. For example, a 50-character name with CharMax 40
            ' keeps its first 40 characters and is then trimmed again, so a space at the cut point
            ' is dropped.
            H = Len(CompaName)
            If H > CharMax Then
                CompaName = LTrim(RTrim(Mid(CompaName, 1, CharMax)))
            End If

            SpaceCount = (CharMax - H) / 2
            ' The name line always opens with control characters 18 and then 14, and every header
            ' line ends with character 13. The name line is emitted even when the name is blank,
            ' while every later line is emitted only when it has text.
            Pat = Chr(18)
            I = I + 1

            Pat = Pat & Chr(14)

            Pat = Pat & CompaName & Chr(13)
            I = I + 1

            CompaName = ""
            CharMax = 80

            CompaName = CStr(dt1.Rows(0)("nature"))
            CompaName = LTrim(RTrim(CompaName))
            H = Len(CompaName)
            If H > CharMax Then
                CompaName = Mid(CompaName, 1, CharMax)
            End If

            SpaceCount = (CharMax - H) / 2
            ' The nature line is skipped entirely when blank after trimming. Unlike the other
            ' lines, it is not trimmed again after being cut to CharMax.
            If Len(LTrim(RTrim(CompaName))) > 0 Then
                Pat = Pat & Chr(18)
                Pat = Pat & CompaName & Chr(13)
                I = I + 1
            End If

            CompaName = ""
            CharMax = 80
            ' address1, address2, city and pincode are appended in that order with no separator
            ' added between them. Each part after address1 is included only when it has non-blank
            ' text.
            CompaName = CStr(dt1.Rows(0)("address1"))
            If Len(LTrim(RTrim(dt1.Rows(0)("address2")))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("address2")))
            End If
            If Len(LTrim(RTrim(dt1.Rows(0)("city")))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("city")))
            End If
            If Len(LTrim(RTrim(dt1.Rows(0)("pincode")))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("pincode")))
            End If

            CompaName = LTrim(RTrim(CompaName))
            H = Len(CompaName)
            If H > CharMax Then
                CompaName = LTrim(RTrim(Mid(CompaName, 1, CharMax)))
            End If

            SpaceCount = (CharMax - H) / 2
            If Len(LTrim(RTrim(CompaName))) > 0 Then
                Pat = Pat & Chr(18)
                Pat = Pat & CompaName & Chr(13)
                I = I + 1
            End If

            CompaName = ""
            CharMax = 80
            CompaName = ""
            ' The ID line is bstno, three spaces, cstno, three spaces, dlno. The final outer trim
            ' removes the padding around empty edge fields. For example, only cstno "C1" set gives
            ' "   C1   ", trimmed to "C1". With cstno empty but the other two set, six spaces stay
            ' between bstno and dlno.
            If Len(LTrim(RTrim(dt1.Rows(0)("bstno")))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("bstno")))
            End If

            CompaName = CompaName & Space(3)
            If Len(LTrim(RTrim(dt1.Rows(0)("cstno")))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("cstno")))
            End If

            CompaName = CompaName & Space(3)
            If Len(LTrim(RTrim(dt1.Rows(0)("dlno")))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("dlno")))
            End If
            ' phone2 and phone3 are looked at only when phone1 has text. They are joined to it
            ' with commas, so a blank phone1 hides all three numbers.
            If Len(LTrim(RTrim(dt1.Rows(0)("phone1")))) > 0 Then
                CompaName = CompaName & Space(3)
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("phone1")))
                If Len(LTrim(RTrim(dt1.Rows(0)("phone2")))) > 0 Then
                    CompaName = CompaName & "," & LTrim(RTrim(dt1.Rows(0)("phone2")))
                End If
                If Len(LTrim(RTrim(dt1.Rows(0)("phone3")))) > 0 Then
                    CompaName = CompaName & "," & LTrim(RTrim(dt1.Rows(0)("phone3")))
                End If
            End If

            CompaName = LTrim(RTrim(CompaName))
            H = Len(CompaName)
            If H > CharMax Then
                CompaName = LTrim(RTrim(Mid(CompaName, 1, CharMax)))
            End If

            SpaceCount = (CharMax - H) / 2
            If Len(LTrim(RTrim(CompaName))) > 0 Then
                Pat = Pat & Chr(18)
                Pat = Pat & CompaName & Chr(13)
                I = I + 1
            End If

        Else
            ' The wide branch repeats the narrow one with doubled widths. Its one difference is
            ' that a space follows control character 18 on the name line.
            CharMax = 68

            CompaName = CStr(dt1.Rows(0)("name"))
            CompaName = LTrim(RTrim(CompaName))
            H = Len(CompaName)
            If H > CharMax Then
                CompaName = LTrim(RTrim(Mid(CompaName, 1, CharMax)))
            End If

            SpaceCount = (CharMax - H) / 2
            Pat = Chr(18) & " "
            I = I + 1

            Pat = Pat & Chr(14)
            Pat = Pat & CompaName & Chr(13)
            I = I + 1

            CompaName = ""
            CharMax = 136

            CompaName = CStr(dt1.Rows(0)("nature"))
            CompaName = LTrim(RTrim(CompaName))
            H = Len(CompaName)
            If H > CharMax Then
                CompaName = Mid(CompaName, 1, CharMax)
            End If

            SpaceCount = (CharMax - H) / 2
            If Len(LTrim(RTrim(CompaName))) > 0 Then
                Pat = Pat & Chr(18)
                Pat = Pat & CompaName & Chr(13)
                I = I + 1
            End If

            CompaName = ""
            CharMax = 136
            CompaName = CStr(dt1.Rows(0)("address1"))
            If Len(LTrim(RTrim(CStr(dt1.Rows(0)("address2"))))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("address2")))
            End If
            If Len(LTrim(RTrim(CStr(dt1.Rows(0)("city"))))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("city")))
            End If
            If Len(LTrim(RTrim(CStr(dt1.Rows(0)("pincode"))))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("pincode")))
            End If

            CompaName = LTrim(RTrim(CompaName))
            H = Len(CompaName)
            If H > CharMax Then
                CompaName = LTrim(RTrim(Mid(CompaName, 1, CharMax)))
            End If

            SpaceCount = (CharMax - H) / 2
            If Len(LTrim(RTrim(CompaName))) > 0 Then
                Pat = Pat & Chr(18)
                Pat = Pat & CompaName & Chr(13)
                I = I + 1
            End If

            CompaName = ""
            CharMax = 136
            CompaName = ""
            If Len(LTrim(RTrim(dt1.Rows(0)("bstno")))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("bstno")))
            End If

            CompaName = CompaName & Space(3)
            If Len(LTrim(RTrim(dt1.Rows(0)("cstno")))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("cstno")))
            End If

            CompaName = CompaName & Space(3)

            If Len(LTrim(RTrim(CStr(dt1.Rows(0)("dlno").Value)))) > 0 Then
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("dlno")))
            End If

            If Len(LTrim(RTrim(dt1.Rows(0)("phone1")))) > 0 Then
                CompaName = CompaName & Space(3)
                CompaName = CompaName & LTrim(RTrim(dt1.Rows(0)("phone1")))

                If Len(LTrim(RTrim(dt1.Rows(0)("phone2")))) > 0 Then
                    CompaName = CompaName & "," & LTrim(RTrim(dt1.Rows(0)("phone2")))
                End If
                If Len(LTrim(RTrim(dt1.Rows(0)("phone3")))) > 0 Then
                    CompaName = CompaName & "," & LTrim(RTrim(dt1.Rows(0)("phone3")))
                End If
            End If
            CompaName = LTrim(RTrim(CompaName))
            H = Len(CompaName)
            If H > CharMax Then
                CompaName = LTrim(RTrim(Mid(CompaName, 1, CharMax)))
            End If

            SpaceCount = (CharMax - H) / 2
            If Len(LTrim(RTrim(CompaName))) > 0 Then
                Pat = Pat & Chr(18)
                Pat = Pat & CompaName & Chr(13)
                I = I + 1
            End If

        End If
        ' Pat accumulates every emitted line. A caller gets the whole header as a single string
        ' and writes it before the report body.
        CompanyHeadDosGeneralReportNew = Pat
    End Function

    ''' <summary>
    ''' Saves the print job's pages, the file written in OPERATION\PRINTING, as the file tar.
    ''' </summary>
    Function SaveReport(ByVal tar As Object)
        On Error Resume Next
        ' The source path is WAreaAppPath, "\OPERATION\PRINTING" and PFile concatenated as they
        ' stand. A missing source or an invalid target is swallowed by On Error Resume Next, and
        ' the caller receives no signal.
        FileCopy(WAreaAppPath & "\OPERATION\PRINTING" & PFile, CType(tar, String))
    End Function

    ''' <summary>
    ''' Returns the number of carriage returns that count as line ends in tx1. The result is 0 for
    ''' an empty string.
    ''' </summary>
    Function FAlignT65(ByVal tx1 As String)
        On Error Resume Next
        Dim H, I, KRow, Pt As Object

        Dim J As Object
        Dim LineCount As Integer

        H = Len(tx1)
        J = 0
        LineCount = 0
        For I = 1 To H
            Pt = Mid(tx1, I, 1)
            J = J + 1
            ' Only a CR met while J is below 70 is counted. J goes back to 0 after a counted CR
            ' and on reaching 70.
            If Pt = Chr(13) And J < 70 Then
                LineCount = LineCount + 1
                KRow = ""
                J = 0
                I = I + 1
            End If

            ' A run of 70 characters without a counted CR resets J, so a wrapped stretch adds
            ' nothing to LineCount. Only carriage returns are ever counted.
            If J = 70 Then
                J = 0
            End If

            If I = H Then
            End If
        Next I
        FAlignT65 = LineCount
    End Function

    Private Sub CheckDefaultPrint_CheckedChanged(sender As Object, e As EventArgs) Handles CheckDefaultPrint.CheckedChanged

    End Sub
    Private Sub RdBtnSpaceOne_CheckedChanged(sender As Object, e As EventArgs) Handles RdBtnSpaceOne.CheckedChanged

    End Sub

    ''' <summary>
    ''' Each of the three option buttons writes its number ("1", "2" or "3") into ComboBox2 and
    ''' marks itself Cyan while resetting the other two to White. Only the Click events do this; the
    ''' matching CheckedChanged handlers are empty.
    ''' </summary>
    Private Sub RdBtnSpaceOne_Click(sender As Object, e As EventArgs) Handles RdBtnSpaceOne.Click
        On Error Resume Next
        If RdBtnSpaceOne.Checked Then
            RdBtnSpaceOne.BackColor = System.Drawing.Color.Cyan
            ComboBox2.Text = "1"
            RdBtnSpaceSecond.BackColor = System.Drawing.Color.White
            RdBtnSpaceThird.BackColor = System.Drawing.Color.White

        End If
    End Sub

    Private Sub RdBtnSpaceSecond_CheckedChanged(sender As Object, e As EventArgs) Handles RdBtnSpaceSecond.CheckedChanged

    End Sub
    Private Sub RdBtnSpaceSecond_Click(sender As Object, e As EventArgs) Handles RdBtnSpaceSecond.Click
        On Error Resume Next
        If RdBtnSpaceSecond.Checked Then
            ComboBox2.Text = "2"
            RdBtnSpaceOne.BackColor = System.Drawing.Color.White
            RdBtnSpaceSecond.BackColor = System.Drawing.Color.Cyan
            RdBtnSpaceThird.BackColor = System.Drawing.Color.White
        End If
    End Sub

    Private Sub RdBtnSpaceThird_CheckedChanged(sender As Object, e As EventArgs) Handles RdBtnSpaceThird.CheckedChanged

    End Sub
    Private Sub RdBtnSpaceThird_Click(sender As Object, e As EventArgs) Handles RdBtnSpaceThird.Click
        On Error Resume Next
        If RdBtnSpaceThird.Checked Then
            ComboBox2.Text = "3"
            RdBtnSpaceThird.BackColor = System.Drawing.Color.Cyan
            RdBtnSpaceOne.BackColor = System.Drawing.Color.White
            RdBtnSpaceSecond.BackColor = System.Drawing.Color.White
        End If
    End Sub

    Private Sub Check4_CheckedChanged(sender As Object, e As EventArgs) Handles Check4.CheckedChanged

    End Sub
    ''' <summary>
    ''' The handler acts only when the DOS option becomes checked, so the event raised for the
    ''' button losing its check does nothing. Option6 is selected unless Option10 already is.
    ''' </summary>
    Private Sub Rdbtndos_CheckedChanged(sender As Object, e As EventArgs) Handles Rdbtndos.CheckedChanged
        On Error Resume Next
        If Rdbtndos.Checked = True Then
            If Option10.Checked = False Then Option6.Checked = True
            ' MenuDisp values 100, 1000, 10000 and 20000 get the full layout; any other value gets
            ' the reduced one.
            If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
                Frame9.Visible = True
                Frame1.Visible = True
                Frame2.Visible = False
                Panel5.Visible = True
                Frame3.Visible = True
                Frame5.Visible = True
                Frame7.Visible = True

                Frame3.Location = New System.Drawing.Point(456, 5)
                ' Positions must be set in this order because each control is placed relative to
                ' the one moved just before. For example, with Panel3 at (10, 20) and height 100,
                ' Panel2 lands at (227, 121) and Frame10 at (227, 193).
                Panel2.Location = New System.Drawing.Point(Panel3.Location.X + 217, Panel3.Location.Y + Panel3.Height + 1)
                Panel2.Size = New System.Drawing.Size(235, 70)
                Frame10.Location = New System.Drawing.Point(Panel2.Location.X, Panel2.Location.Y + Panel2.Height + 2)
                Frame1.Location = New System.Drawing.Point(Frame10.Location.X, Frame10.Location.Y + Frame10.Height + 5)
                Frame2.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 5)
                Frame2.Size = New System.Drawing.Size(235, 42)


                ' Panel5 and the hidden Frame2 share the same slot under Frame1. Frame9 sits 4
                ' pixels higher and overlaps them.
                Panel5.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 5)
                Panel5.Size = New System.Drawing.Size(235, 42)

                Frame9.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
                Frame9.Size = New System.Drawing.Size(235, 69)

                Frame5.Location = New System.Drawing.Point(Frame6.Location.X, Frame6.Location.Y + Frame6.Height + 5)
                Frame5.Width = Frame6.Width
                Text1.Width = Frame5.Width - 10

                Frame4.Location = New System.Drawing.Point(Frame7.Location.X, Frame7.Location.Y + Frame7.Height + 10)
                ' The full DOS layout widens the form to 690 by 435 so that the Frame5 and Frame7
                ' columns fit.
                Size = New System.Drawing.Size(690, 435)
                Check3.Enabled = True
                Check7.Enabled = True
                Check8.Enabled = True
                Text6.Enabled = True
                Text7.Enabled = True
                Label11.Enabled = True
                Label12.Enabled = True
                Label13.Enabled = True

            Else
                ' In the reduced layout, the option frames are hidden, the form shrinks to 462 by
                ' 340, Combo1 loses all its items and Check3 is disabled.
                Frame1.Visible = False
                Frame2.Visible = False
                Frame3.Visible = False
                Frame5.Visible = False
                Frame7.Visible = False
                Frame9.Visible = False
                Size = New System.Drawing.Size(462, 340)
                Frame4.Location = New System.Drawing.Point(Frame10.Location.X + 22, Frame10.Location.Y + Frame10.Height + 40)
                ' Label28 is placed from Frame9's bounds even though Frame9 was just hidden; a
                ' hidden control keeps its location and size.
                Label28.Location = New System.Drawing.Point(Frame9.Location.X, Frame9.Location.Y + Frame9.Height + 45)
                Combo1.Items.Clear()
                Check3.Enabled = False

            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the DOS handler for the Windows option. It always selects Option14 and, in the full
    ''' layout, hides Frame9, Frame5 and Frame7.
    ''' </summary>
    Private Sub Rdbtnwindows_CheckedChanged(sender As Object, e As EventArgs) Handles Rdbtnwindows.CheckedChanged
        On Error Resume Next
        If Rdbtnwindows.Checked = True Then
            Option14.Checked = True
            If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then

                Frame9.Visible = False
                Frame1.Visible = True
                Frame2.Visible = False
                Panel5.Visible = True
                Frame3.Visible = True
                Frame5.Visible = False
                Frame7.Visible = False

                Panel2.Location = New System.Drawing.Point(Panel3.Location.X + 217, Panel3.Location.Y + Panel3.Height + 1)
                Panel2.Size = New System.Drawing.Size(235, 70)
                Frame10.Location = New System.Drawing.Point(Panel2.Location.X, Panel2.Location.Y + Panel2.Height + 2)
                Frame1.Location = New System.Drawing.Point(Frame10.Location.X, Frame10.Location.Y + Frame10.Height + 5)
                Frame2.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
                Frame2.Size = New System.Drawing.Size(235, 42)

                Panel5.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
                Panel5.Size = New System.Drawing.Size(235, 42)

                Frame9.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
                Frame9.Size = New System.Drawing.Size(235, 69)

                Frame5.Location = New System.Drawing.Point(Frame6.Location.X, Frame6.Location.Y + Frame6.Height + 5)
                Frame5.Width = Frame6.Width
                Text1.Width = Frame5.Width - 10

                ' Frame3 moves below Frame6 here, whereas the DOS layout places it at a fixed
                ' point (456, 5).
                Frame3.Location = New System.Drawing.Point(Frame6.Location.X + 2, Frame6.Location.Y + Frame6.Height + 3)
                ' Frame4 is placed from Frame2's location and height even though Frame2 is hidden.
                ' This handler moves Frame2 to 1 pixel below Frame1 first, so that line must stay
                ' before this one.
                Frame4.Location = New System.Drawing.Point(Frame2.Location.X + 15, Frame2.Location.Y + Frame2.Height + 15)
                ' The Windows full layout uses a narrower 472 by 420 form because its right-hand
                ' frames are hidden.
                Size = New System.Drawing.Size(472, 420)
                Check3.Enabled = True
                Check7.Enabled = True
                Check8.Enabled = True
                Text6.Enabled = True
                Text7.Enabled = True
                Label11.Enabled = True
                Label12.Enabled = True
                Label13.Enabled = True
            Else
                ' This reduced branch performs the same steps as the DOS one, with Check3 disabled
                ' before Combo1 is cleared.
                Frame1.Visible = False
                Frame2.Visible = False
                Frame3.Visible = False
                Frame5.Visible = False
                Frame7.Visible = False
                Frame9.Visible = False
                Size = New System.Drawing.Size(462, 340)
                Frame4.Location = New System.Drawing.Point(Frame10.Location.X + 22, Frame10.Location.Y + Frame10.Height + 40)
                Label28.Location = New System.Drawing.Point(Frame9.Location.X, Frame9.Location.Y + Frame9.Height + 45)
                Check3.Enabled = False

                Combo1.Items.Clear()
            End If
        End If
    End Sub

End Class
