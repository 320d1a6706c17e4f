' Builds a text-mode report from a grid and writes it to Print.Txt in the OPERATION\PRINTING
' folder under WAreaAppPath. PrintPagesReport_NET reads print options from controls on the passed
' form by late binding, plus the first row of the parameter table. It hands these and the grid to
' SK_PrintTextPages_NET, which returns one string of lines joined by "|P|M|S|". Each piece is then
' written to the file with printer control characters. A form feed is added when the parameter row
' asks for a page eject.
Partial Module ModPrintDailogDataGridView
    Public Function PrintPagesReport_NET(Optional ByRef frm As Object = Nothing, Optional dgv As DataGridView = Nothing, Optional GstTilal As String = "")
        'INPUT PARAMETER
        On Error Resume Next

        '+++++++++++++++++PAGE_PARAMETERS++++++++++++++++++++
        Dim NormalMode, PrintMode, EmphasizedOn, text, FontSizeMode, SetTab, SetTabWidth, PageDirection, WithoutAddingValue As Object
        Dim CompanyHead, SubTotalRequired, NeedNewLine, NEWLINEAFTERCHAR, AddToFoot, ItemWidth, PreText, DesignText, NeedAsteriskSpace As Object
        Dim FirstCharCount, SecondCharCount As Long

        If frm.Option1.Checked = True Then
            NormalMode = 0
        Else
            NormalMode = 1
        End If

        If frm.Option3.Checked = True Then
            PrintMode = 0
        Else
            If frm.Option4.Checked = True Then
                PrintMode = 2
            Else
                PrintMode = 1
            End If
        End If

        If frm.Check1.Checked = True Then
            EmphasizedOn = 1
        Else
            EmphasizedOn = 0
        End If

        If frm.Check2.Checked = True Then
            text = 1
        Else
            text = 0
        End If

        If frm.Check5.Checked = True Then
            FontSizeMode = 1  '(Boolean )
        Else
            FontSizeMode = 0 '(Boolean )
        End If

        CompanyHead = 4

        SetTab = 1 '(Boolean )

        SetTabWidth = 72  '(Long)
        ' ComboBox2 holds a one-based value, so "2" gives PageDirection 1, and blank text gives
        ' -1.
        PageDirection = Val(frm.ComboBox2.Text) - 1 '(Integer )

        If frm.Check7.Checked = True Then
            SubTotalRequired = 1  '(Boolean)
        Else
            SubTotalRequired = 0 '(Boolean)
        End If

        If frm.Check8.Checked = True Then
            NeedNewLine = 1  '(Boolean)
        Else
            NeedNewLine = 0 '(Boolean)
        End If

        ItemWidth = 80
        ' A Text2 value of 11 or more selects the 132-column width, so 12 gives 132 and 10 gives
        ' 80.
        If Val(frm.Text2.Text) >= 11 Then
            ItemWidth = 132
        Else
            ItemWidth = 80
        End If

        WithoutAddingValue = 0

        Dim CR2, CR3 As String
        ' A blank or non-positive Text6 falls back to 1.
        If Val(frm.Text6.Text) > 0 Then
            FirstCharCount = Val(frm.Text6.Text)
        Else
            FirstCharCount = 1
        End If

        ' Text7 is kept only when it lies between 1 and the number in Label13, so Text7 of 5 with
        ' Label13 at 3 gives 0.
        If Val(frm.Text7.Text) > 0 And Val(frm.Text7.Text) <= Val(frm.Label13.Text) Then
            SecondCharCount = Val(frm.Text7.Text)
        Else
            SecondCharCount = 0
        End If

        Dim Check As Object

        Dim tbl As New DataTable
        Dim conn As New OleDb.OleDbConnection
        dorlelioOpenConnection(conn)
        Dim query As String = String.Empty
        query = "select * from parameter"
        tbl = dorlelioFillTable(query, conn)
        Dim LeftMargin, TopMargin As Long

        ' Only the first row of parameter is read; when CustomHeadReport is False the header from
        ' CompanyHeadDosGeneralReportNew_NET replaces the earlier value 4, otherwise the header is
        ' empty.
        If tbl.Rows(0).Item("CustomHeadReport") = False Then
            CompanyHead = CompanyHeadDosGeneralReportNew_NET(1)
        Else
            CompanyHead = ""
        End If

        LeftMargin = Val(frm.Label14.Text)
        TopMargin = Val(frm.Label15.Text)
        ' ESC G and ESC H are passed to SK_PrintTextPages_NET, and the same pair is written around
        ' marked lines below.
        CR2 = Chr(27) + "G"
        CR3 = Chr(27) + "H"

        Dim GstTitle
        GstTitle = GstTilal

        Dim ThisPrintJob


        ' All four MenuDisp values make the same call; for any other value ThisPrintJob stays
        ' unset.
        If MenuDisp = 100 Then
            ThisPrintJob = SK_PrintTextPages_NET(dgv, NormalMode, PrintMode, EmphasizedOn, text, FontSizeMode, CompanyHead, GstTitle, SetTabWidth, PageDirection, SubTotalRequired, NeedNewLine, ItemWidth, WithoutAddingValue, FirstCharCount, SecondCharCount, CR2, CR3, LeftMargin, TopMargin, Nothing)
        Else
            If MenuDisp = 1000 Then
                ThisPrintJob = SK_PrintTextPages_NET(dgv, NormalMode, PrintMode, EmphasizedOn, text, FontSizeMode, CompanyHead, GstTitle, SetTabWidth, PageDirection, SubTotalRequired, NeedNewLine, ItemWidth, WithoutAddingValue, FirstCharCount, SecondCharCount, CR2, CR3, LeftMargin, TopMargin, Nothing)
            Else
                If MenuDisp = 10000 Then
                    ThisPrintJob = SK_PrintTextPages_NET(dgv, NormalMode, PrintMode, EmphasizedOn, text, FontSizeMode, CompanyHead, GstTitle, SetTabWidth, PageDirection, SubTotalRequired, NeedNewLine, ItemWidth, WithoutAddingValue, FirstCharCount, SecondCharCount, CR2, CR3, LeftMargin, TopMargin, Nothing)
                Else
                    If MenuDisp = 20000 Then
                        ThisPrintJob = SK_PrintTextPages_NET(dgv, NormalMode, PrintMode, EmphasizedOn, text, FontSizeMode, CompanyHead, GstTitle, SetTabWidth, PageDirection, SubTotalRequired, NeedNewLine, ItemWidth, WithoutAddingValue, FirstCharCount, SecondCharCount, CR2, CR3, LeftMargin, TopMargin, Nothing)
                    End If
                End If
            End If
        End If

        Dim Textvar As String
        Dim TF As String

        Dim ch, tt

        ' Both folder levels are created when missing so that the file can be opened for output.
        Dim tfpath As String = WAreaAppPath & "\OPERATION"
        If Not System.IO.Directory.Exists(tfpath) Then
            System.IO.Directory.CreateDirectory(tfpath)
        End If

        tfpath = WAreaAppPath & "\OPERATION\PRINTING"
        If Not System.IO.Directory.Exists(tfpath) Then
            System.IO.Directory.CreateDirectory(tfpath)
        End If
        TF = tfpath & "\Print.Txt"

        If System.IO.File.Exists(TF) = True Then
            System.IO.File.Delete(TF)
        End If

        ' Each piece between "|P|M|S|" markers becomes one printed line.
        tt = Split(ThisPrintJob, "|P|M|S|")

        FileOpen(1, tfpath & "\Print.Txt", OpenMode.Output)
        Dim ph, px As String
        Dim py As Integer

        TearOffReport_NET()

        Print(1, Chr(27) + "O" + Chr(18))
        ' TAB(1) starts each piece on a new line whenever the print position has moved past column
        ' 1.
        For py = LBound(tt) To UBound(tt)
            ph = tt(py)
            ' A piece starting with the three-character "|~|" marker has the marker cut off by
            ' Mid(ph, 4), is trimmed, and is written between ESC G and ESC H.
            If Left(ph, 3) = "|~|" Then
                Print(1, TAB(1), Chr(18) + Chr(27) + "G" + LTrim(RTrim(Mid(ph, 4))) + Chr(27) + "H" + Chr(18))
            Else
                ' Other lines are framed by Chr(18) when Option1 was checked (NormalMode 0),
                ' otherwise by Chr(15).
                If NormalMode = 0 Then
                    Print(1, TAB(1), Chr(18) + ph + Chr(18))
                Else
                    Print(1, TAB(1), Chr(15) + ph + Chr(15))
                End If
            End If
        Next

        ' Chr(12) is the form feed, written after the last line when PageEjectReport is True.
        If tbl.Rows(0).Item("PageEjectReport") = True Then
            Print(1, Chr(12))
        End If

        ' The file is closed before the connection opened at the start is released.
        FileClose(1)
        conn.Close()
        conn.Dispose()
    End Function

End Module
