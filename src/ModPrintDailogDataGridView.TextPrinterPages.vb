' Renders the contents of a DataGridView as fixed-width text report pages and returns them as one
' string in which each printed line is separated from the next by the "|P|M|S|" token. The
' function picks a line width from the orientation and paper-size arguments, optionally reads
' header settings from the parameter tables, and splits the chosen columns into vertical strips
' that each fit that width. It then builds centred title lines, a column-heading block and one
' text line per grid row, counting lines so that a page is closed whenever the body reaches the
' computed page capacity. Back colours in the grid act as formatting flags: red columns set the
' strip widths and, when present, are the only columns printed in full; magenta columns print on a
' second line; yellow cells are wrapped in the caller's marker strings; cyan ends the heading
' rows; blue rows get a blank line before them. Only pages whose numbers fall within the requested
' range are kept in the result.
Imports System.Data.OleDb

Partial Module ModPrintDailogDataGridView
    ''' <summary>
    ''' Returns the accumulated page text, or Nothing when no page number fell inside
    ''' P_FromPage..P_ToPage. P_ToPage = 0 means no upper limit. P_PageLength is the total lines per
    ''' page, P_LineSpacing the blank lines after each row, and P_VLine, P_Hline and P_PageNo switch
    ''' on vertical bars, dash rules between rows and the page-number footer.
    ''' </summary>
    Public Function SK_PrintTextPages_NET(P_Tgt As DataGridView, P_NormalCon As Integer, P_AllColSel As Integer, P_CHeader As Integer, P_RHeader As Integer, P_PageNo As Integer, P_CHeaderText As Object, P_RHeaderText As Object, P_PageLength As Integer, P_LineSpacing As Integer, P_VLine As Integer, P_Hline As Integer, P_Papersize As Integer, P_Collate As Integer, Optional P_FromPage As Long = 0, Optional P_ToPage As Long = 0, Optional P_YellowTxt1 As String = "", Optional P_YellowTxt2 As String = "", Optional P_CURROW As Long = 1, Optional P_Rowsel As Long = 1, Optional frm As Object = Nothing) As Object

        ' Any failing statement, such as reading row 0 of an empty grid or an empty parameter
        ' table, is skipped and execution continues, so bad input produces partial or empty text
        ' instead of an exception.
        On Error Resume Next
        ' Page numbering starts at 1, so a zero start page is treated as printing from the first
        ' page.
        If P_FromPage = 0 Then P_FromPage = 1

        Dim strstr As Object
        ' strstr becomes the line width in characters; centring of titles, the dash rules and the
        ' right-aligned page footer are all measured against it.
        If Val(P_NormalCon) > 0 Then      'Portrait Landscape
            If P_Papersize <= 80 Then strstr = 120
            If P_Papersize > 80 Then strstr = 190
        Else
            If P_Papersize <= 80 Then strstr = 80
            If P_Papersize > 80 Then strstr = 132
        End If

        Dim custheadrpt, headersize, KK As Object
        Dim StartRow, EndRow, StartCol, EndCol, signComp As Object
        Dim k, i, col As Integer
        Dim vtabob As Integer
        Dim Mstr_Rowcount As Object
        Dim RedtxtHold, RedtxtHold1, RedtxtHold2, strchr, Rloop, redtxtH As Object
        Dim Rtxt, temp, fstr, txtcomp As Object
        Dim PrintLineCount, PageNoLines, TotalPrintLine, j As Object
        Dim Mstr_MID, Mstr_SortOrder, Mstr_DDLST, SpaceBefore, TitlelineCnt As Object
        Dim DTitle, GrandTotalPrint As Object
        Dim BlankTxt, RedParts, ColorList, Mstr_ID As Object
        Dim PageNo, Cntto, TotalsignPrint As Object
        Dim Rdata, Rdata1, NewPage, ii, MonStr, HeadCell As Object
        Dim temp1, restr, MonStr12, TxtLen, HLindex As Object
        Dim PageTxt, TxtSpace As Object
        Dim RowTxt, MagentaFlag, MagTxt, ColPos, ColChars, CellTxt, OldPage As Object
        Dim LsCnt, BlankLines, HeadRow As Object

        Dim ParamTable As DataTable = New DataTable
        Dim cn As OleDbConnection = New OleDbConnection
        pmsOpenConnection(cn)
        Dim strsql As String = String.Empty

        ' Only row 0 of the parameter table is consulted. When its CustomHeadReport flag is set,
        ' headersize from the distribution parameter row replaces strstr as the width for centring
        ' the title lines and for the closing dash rule.
        strsql = "select * from parameter"
        ParamTable = pmsFillTable(strsql, cn)
        ' Defaults mean the standard layout, in which every width below comes from strstr.
        custheadrpt = 0 : headersize = 0
        If ParamTable.Rows(0).Item("CustomHeadReport") = True Then
            Dim rsdis As New DataTable
            strsql = "select * from distributionparameter where recordname='" & KK & "'"
            rsdis = pmsFillTable(strsql, cn)

            custheadrpt = 1
            headersize = rsdis.Rows(0).Item("HeaderSize")
        End If

        ' Mode 2 prints the current selection: rows from the current row to P_Rowsel, and columns
        ' from the current cell's column to the count of selected columns.
        If Val(P_AllColSel) = 2 Then
            StartRow = P_CURROW
            EndRow = P_Rowsel
            StartCol = P_Tgt.CurrentCell.ColumnIndex
            EndCol = P_Tgt.SelectedColumns.Count
            signComp = 0
            ' A one-row selection, with start equal to end, is widened to every row from index 1
            ' to the last.
            If Val(StartRow) = Val(EndRow) Then
                StartRow = 1
                EndRow = P_Tgt.Rows.Count - 1
            End If
            ' Likewise, when the column bounds coincide, every column is used.
            If Val(StartCol) = Val(EndCol) Then
                StartCol = 0
                EndCol = P_Tgt.Columns.Count - 1
            End If
        Else
            ' Any other mode prints the whole grid from row 0 and column 0.
            signComp = 0
            StartRow = 0
            EndRow = P_Tgt.Rows.Count - 1
            StartCol = 0
            EndCol = P_Tgt.Columns.Count - 1
        End If

        ' signComp acts as a layout switch: 5 when any column in range has a red first cell,
        ' otherwise 6 when any column has zero width, otherwise 0. A nonzero value restricts full
        ' printing to red columns and enables the magenta second line.
        If Val(P_AllColSel) = 1 Or Val(P_AllColSel) = 2 Then
            For k = StartCol To EndCol
                If P_Tgt.Item(k, 0).Style.BackColor = Color.Red Then
                    signComp = 5
                    Exit For
                End If
            Next

            If signComp = 0 Then
                For k = StartCol To EndCol
                    If P_Tgt.Columns(k).Width = 0 Then
                        signComp = 6
                        Exit For
                    End If
                Next
            End If

        End If

        Mstr_Rowcount = 0

        ' Walks the columns to build RedtxtHold, a comma list of "start-end" column ranges, one
        ' per vertical strip. Only red columns add to the running width Rloop. Example with strstr
        ' 80 and three red 300-pixel columns (30 chars each): Rloop goes 30, 60, 90; at 90 the
        ' range "0-1" is closed, column 2 starts the next strip with Rloop 30, and the final step
        ' after the loop adds "2-2".
        For k = StartCol To EndCol
            'Print of red string
            If P_Tgt.Item(k, 0).Style.BackColor = Color.Red Then
                vtabob = P_Tgt.Columns(k).Width
                If vtabob <= -1 Then vtabob = 100
                ' The pixel width divided by 10 gives the column's character count, so 150 pixels
                ' count as 15 characters; any negative width counts as 100 pixels.
                redtxtH = vtabob / 10
                strchr = redtxtH
                strchr = redtxtH
                Rloop = Val(Rloop) + Val(strchr)

                ' An exact fit closes the strip including this column, and the next strip starts
                ' at the following column with an empty running width.
                If Val(Rloop) = Val(strstr) Then
                    Rtxt = k
                    temp = Val(RedtxtHold1) & "-" & Val(Rtxt)
                    RedtxtHold1 = k + 1
                    Rloop = 0 : RedtxtHold2 = 0
                    If RedtxtHold = "" Then
                        RedtxtHold = temp
                    Else
                        RedtxtHold = RedtxtHold & "," & temp
                    End If
                ElseIf Val(Rloop) > Val(strstr) Then
                    ' An overflow closes the strip at the previous column, and this column opens
                    ' the next strip carrying its own width.
                    Rtxt = k - 1
                    temp = Val(RedtxtHold1) & "-" & Val(Rtxt)
                    RedtxtHold1 = k
                    Rloop = Val(strchr)
                    RedtxtHold2 = 0
                    If RedtxtHold = "" Then
                        RedtxtHold = temp
                    Else
                        RedtxtHold = RedtxtHold & "," & temp
                    End If
                End If

                ' With vertical lines on, the same test runs again on the updated Rloop. After an
                ' exact fit Rloop is 0, so it only closes a further range when the current column
                ' alone reaches the line width.
                If Val(P_VLine) > 0 Then
                    If Val(Rloop) = Val(strstr) Then
                        Rtxt = k
                        temp = Val(RedtxtHold1) & "-" & Val(Rtxt)
                        RedtxtHold1 = k + 1
                        Rloop = 0 : RedtxtHold2 = 0
                        If RedtxtHold = "" Then
                            RedtxtHold = temp
                        Else
                            RedtxtHold = RedtxtHold & "," & temp
                        End If
                    ElseIf Val(Rloop) > Val(strstr) Then
                        Rtxt = k - 1
                        temp = Val(RedtxtHold1) & "-" & Val(Rtxt)
                        RedtxtHold1 = k
                        Rloop = Val(strchr)
                        RedtxtHold2 = 0
                        If RedtxtHold = "" Then
                            RedtxtHold = temp
                        Else
                            RedtxtHold = RedtxtHold & "," & temp
                        End If
                    End If
                End If
                txtcomp = "RED"
            Else
                ' Each column in range gets one colour tag, taken from its row-0 cell; the tags
                ' are later read back by column index through ColorList.
                If P_Tgt.Item(k, 0).Style.BackColor = Color.Magenta Then
                    txtcomp = "MAGENTA"
                Else
                    txtcomp = "DEFAULT"
                End If
            End If
            ' fstr lists the tags in column order from StartCol, comma separated.
            If fstr = "" Then
                fstr = txtcomp
            Else
                fstr = fstr & "," & txtcomp
            End If
            RedtxtHold2 = RedtxtHold2 + 1
        Next
        ' After the loop k is EndCol + 1, so this closes the last open strip at EndCol. With no
        ' earlier break the start is still unset, Val gives 0, and the single range runs from
        ' column 0.
        Rtxt = k - 1
        temp = Val(RedtxtHold1) & "-" & Val(Rtxt)
        Rloop = 0 : RedtxtHold2 = 0
        If RedtxtHold = "" Then
            RedtxtHold = temp
        Else
            RedtxtHold = RedtxtHold & "," & temp
        End If

        ' PrintLineCount tallies the heading lines printed above every page body, and PageNoLines
        ' reserves the footer line.
        PrintLineCount = 0 : PageNoLines = 0
        If Val(P_PageNo) > 0 And Val(j) > 0 Then PrintLineCount = Val(PrintLineCount) + 1
        ' Custom headers centre each title line in headersize characters rather than in the page
        ' width.
        If custheadrpt = 1 Then
            If Val(P_CHeader) > 0 Then
                Mstr_MID = Split(P_CHeaderText, vbCr)
                For k = LBound(Mstr_MID) To UBound(Mstr_MID)
                    ' Every space is removed from the title line, including those between words,
                    ' and blank lines are dropped.
                    Mstr_SortOrder = Replace(Mstr_MID(k), " ", "")
                    If Len(Mstr_SortOrder) > 0 Then
                        Mstr_MID(k) = Mstr_SortOrder
                        SpaceBefore = 0 : TitlelineCnt = 0
                        ' Left padding is half the unused width, truncated: a 12-character title
                        ' in a 40-character header leaves 28, so 14 spaces precede it.
                        SpaceBefore = Val(headersize) - (Val(Len(Trim(Mstr_MID(k)))))
                        TitlelineCnt = Val(SpaceBefore) / 2
                        TitlelineCnt = Fix(Val(TitlelineCnt))
                        If Mstr_DDLST = "" Then
                            Mstr_DDLST = Space(Val(TitlelineCnt)) & Mstr_MID(k)
                        Else
                            Mstr_DDLST = Mstr_DDLST & "|P|M|S|" & Space(Val(TitlelineCnt)) & Mstr_MID(k)
                        End If
                        PrintLineCount = Val(PrintLineCount) + 1
                    End If
                Next
                ' A dash rule of the header width always follows the titles and is counted as one
                ' more heading line.
                If Mstr_DDLST = "" Then
                    Mstr_DDLST = New String("-"c, Val(headersize))
                Else
                    Mstr_DDLST = Mstr_DDLST & "|P|M|S|" & New String("-"c, Val(headersize))
                End If
                PrintLineCount = Val(PrintLineCount) + 1
            End If
        Else
            ' The standard path trims each title line and skips blank ones; inner spaces are kept.
            If Val(P_CHeader) > 0 Then
                Mstr_MID = Split(P_CHeaderText, vbCr)
                For k = LBound(Mstr_MID) To UBound(Mstr_MID)
                    If LTrim(RTrim((LTrim(RTrim(Mstr_MID(k)))))) <> "" Then
                        Mstr_MID(k) = LTrim(RTrim(Mstr_MID(k)))
                        SpaceBefore = 0 : TitlelineCnt = 0
                        ' Example at width 80: a 13-character title leaves 67, half is 33.5, and
                        ' Fix gives 33 leading spaces.
                        SpaceBefore = Val(strstr) - (Val(Len(Trim(Mstr_MID(k)))))
                        TitlelineCnt = Val(SpaceBefore) / 2
                        TitlelineCnt = Fix(Val(TitlelineCnt))
                        If Mstr_DDLST = "" Then
                            Mstr_DDLST = Space(Val(TitlelineCnt)) & Mstr_MID(k)
                        Else
                            Mstr_DDLST = Mstr_DDLST & "|P|M|S|" & Space(Val(TitlelineCnt)) & Mstr_MID(k)
                        End If
                        PrintLineCount = Val(PrintLineCount) + 1
                    End If
                Next
                If Mstr_DDLST = "" Then
                    Mstr_DDLST = New String("-"c, Val(strstr))
                Else
                    Mstr_DDLST = Mstr_DDLST & "|P|M|S|" & New String("-"c, Val(strstr))
                End If
                PrintLineCount = Val(PrintLineCount) + 1
            End If
        End If

        Dim ftit, ftit2 As Object
        Dim leftpa, rightspace, leftspace, temp11, tempch As Object
        Dim RLen, FSpace As Object
        If custheadrpt = 1 Then
            ' In the custom layout a long row header is split into two pieces of up to headersize
            ' characters; these lines are not added to PrintLineCount.
            If Val(P_RHeader) > 0 Then
                If Len(P_RHeaderText) > Val(headersize) Then
                    ftit = Mid(P_RHeaderText, 1, Val(headersize))
                    Mstr_DDLST = Mstr_DDLST & "|P|M|S|" & ftit
                    ' The second piece starts at position headersize, so it begins with the last
                    ' character of the first piece.
                    ftit2 = Mid(P_RHeaderText, Val(headersize), Val(headersize))
                    Mstr_DDLST = Mstr_DDLST & "|P|M|S|" & ftit2
                Else
                    Mstr_DDLST = Mstr_DDLST & "|P|M|S|" & P_RHeaderText
                End If
            End If
        Else
            ' A row header wider than the line is wrapped onto two centred lines, and both count
            ' as heading lines.
            If Val(P_RHeader) > 0 Then
                If Len(P_RHeaderText) > Val(strstr) Then
                    ' The break point is searched only within the first 80 characters of the
                    ' header text.
                    leftspace = Left(P_RHeaderText, 80)
                    RLen = Len(leftspace)
                    RLen = Len(P_RHeaderText)
                    ' Scanning down from the full text length, Mid returns an empty string past
                    ' position 80, so the first space found is the last space in that 80-character
                    ' prefix. If there is no space there, both parts stay unset and each line
                    ' carries only the marker.
                    For k = RLen To 1 Step -1
                        tempch = Mid(leftspace, k, 1)
                        If tempch = " " Then
                            leftpa = Left(P_RHeaderText, k)
                            leftpa = LTrim(RTrim(leftpa))
                            SpaceBefore = 0 : TitlelineCnt = 0 : FSpace = 0
                            SpaceBefore = Val(strstr) - (Val(Len(leftpa)))
                            TitlelineCnt = Val(SpaceBefore) / 2
                            TitlelineCnt = Fix(Val(TitlelineCnt))
                            FSpace = Val(SpaceBefore) - Val(TitlelineCnt)
                            leftpa = Space(Val(TitlelineCnt)) & leftpa
                            ' The text after the chosen space forms the second line, centred with
                            ' the same half-of-remaining-width rule.
                            rightspace = Right(P_RHeaderText, RLen - k)
                            rightspace = LTrim(RTrim(rightspace))
                            SpaceBefore = 0 : TitlelineCnt = 0 : FSpace = 0
                            SpaceBefore = Val(strstr) - (Val(Len(rightspace)))
                            TitlelineCnt = Val(SpaceBefore) / 2
                            TitlelineCnt = Fix(Val(TitlelineCnt))
                            FSpace = Val(SpaceBefore) - Val(TitlelineCnt)
                            rightspace = Space(Val(TitlelineCnt)) & rightspace
                            Exit For
                        End If
                    Next
                    ' Both lines are prefixed with the "|~|" marker, which stays in the output
                    ' text.
                    leftpa = "|~|" & leftpa
                    rightspace = "|~|" & rightspace
                    ' The marker sits in front of the centring spaces, so trimming here removes
                    ' nothing from the padding.
                    temp11 = LTrim(RTrim(leftpa)) & "|P|M|S|" & LTrim(RTrim(rightspace))
                    PrintLineCount = Val(PrintLineCount) + 2
                Else
                    ' A header that fits is centred on a single line, marked, and counted once.
                    SpaceBefore = 0 : TitlelineCnt = 0 : FSpace = 0
                    SpaceBefore = Val(strstr) - (Val(Len(P_RHeaderText)))
                    TitlelineCnt = Val(SpaceBefore) / 2
                    TitlelineCnt = Fix(Val(TitlelineCnt))
                    FSpace = Val(SpaceBefore) - Val(TitlelineCnt)
                    P_RHeaderText = Space(Val(TitlelineCnt)) & P_RHeaderText
                    P_RHeaderText = "|~|" & P_RHeaderText
                    temp11 = P_RHeaderText
                    PrintLineCount = Val(PrintLineCount) + 1
                End If
                If Mstr_DDLST = "" Then
                    Mstr_DDLST = temp11
                Else
                    Mstr_DDLST = Mstr_DDLST & "|P|M|S|" & temp11
                End If
            End If
        End If

        ' A blank line always closes the heading block and is counted with it.
        If Mstr_DDLST = "" Then
            Mstr_DDLST = Space(10)
        Else
            Mstr_DDLST = Mstr_DDLST & "|P|M|S|" & Space(10)
        End If

        PrintLineCount = Val(PrintLineCount) + 1

        ' DTitle is the index of the first row after row 0 whose first cell is cyan; rows up to it
        ' are treated as heading rows, so their count is added to the heading lines.
        DTitle = 0
        For i = 1 To P_Tgt.Rows.Count - 1
            If P_Tgt.Item(0, i).Style.BackColor = Color.Cyan Then
                DTitle = i
                Exit For
            End If
        Next
        If DTitle > 0 Then
            PrintLineCount = Val(PrintLineCount) + DTitle
        End If

        If Val(P_PageNo) > 0 Then PageNoLines = Val(PageNoLines) + 1
        ' Body capacity per page is the page length minus heading lines, footer and four reserved
        ' lines. Example: length 66 with a title, its rule and the blank line (3) plus a footer
        ' (1) gives 66 - 3 - 1 - 4 = 58 body lines.
        TotalPrintLine = Val(P_PageLength) - Val(PrintLineCount) - Val(PageNoLines) - 4

        ' BlankTxt holds P_LineSpacing blank lines, used after each row when vertical lines are
        ' off.
        For k = 0 To Val(P_LineSpacing) - 1
            If BlankTxt = "" Then
                BlankTxt = Space(10)
            Else
                BlankTxt = BlankTxt & "|P|M|S|" & Space(10)
            End If
        Next
        ' One strip per comma-separated range; ColorList gives each column's colour tag.
        RedParts = Split(RedtxtHold, ",")
        PageNo = 0 : Cntto = 0
        ' GrandTotalPrint keeps the caller's end page. When it is 0, P_ToPage is moved to one past
        ' the current page on every page change, so every page passes the range test and carries
        ' "Contd...".
        GrandTotalPrint = P_ToPage
        ColorList = Split(fstr, ",")

        ' Each strip is printed as its own run of pages, covering all selected rows for that
        ' column range.
        For j = LBound(RedParts) To UBound(RedParts)
            Mstr_ID = Split(RedParts(j), "-")
            StartCol = Val(Mstr_ID(0))
            EndCol = Val(Mstr_ID(1))
            TotalsignPrint = 0
            Rdata = ""
            ' Each strip begins on a new page number; page breaks inside the strip add further
            ' numbers.
            PageNo = Val(PageNo) + 1
            NewPage = ""
            ii = ""
            MonStr = ""
            HeadCell = ""
            If Val(GrandTotalPrint) = 0 Then
                P_ToPage = Val(PageNo) + 1
            End If

            ' The cyan heading-row index is found again with the same scan for each strip.
            DTitle = 0
            For i = 1 To P_Tgt.Rows.Count - 1
                If P_Tgt.Item(0, i).Style.BackColor = Color.Cyan Then
                    DTitle = i
                    Exit For
                End If
            Next

            ' Builds NewPage, the column-heading block repeated at the top of every page of this
            ' strip: one line of header captions for each of the DTitle + 1 heading rows.
            For HeadRow = 0 To DTitle
                MonStr = ""
                For k = StartCol To EndCol
                    ' A column is printed when no colour layout is active, or when its tag is RED
                    ' in a colour layout.
                    If signComp = 0 Or ColorList(k) = "RED" Then
                        vtabob = P_Tgt.Columns(k).Width
                        If vtabob <= -1 Then vtabob = 100
                        redtxtH = vtabob / 10
                        ' The printed width is Int(pixels / 10) + 1, computed twice with the same
                        ' result; 150 pixels give 16 characters.
                        strchr = Int(Val(redtxtH))
                        strchr = strchr + 1
                        strchr = Int(Val(redtxtH))
                        strchr = strchr + 1
                        temp1 = Val(strchr)
                        ' restr keeps the width of the last printed column and is later used to
                        ' indent the magenta line.
                        restr = temp1

                        MonStr12 = LTrim(RTrim(P_Tgt.Columns(k).HeaderText))
                        TxtLen = Len(MonStr12)
                        If MonStr = "" Then
                            ' MonStr becomes a dash rule as wide as all printed columns; it closes
                            ' the heading block and serves as the horizontal line between rows.
                            MonStr = New String("-"c, Val(temp1))
                        Else
                            MonStr = MonStr & New String("-"c, Val(temp1))
                        End If
                        ' With vertical lines, one character of each cell is given to the leading
                        ' "|" so the total width is unchanged.
                        If Val(P_VLine) > 0 Then
                            temp1 = temp1 - 1
                        End If
                        ' Right-aligned captions are padded on the left and keep one trailing
                        ' space. Example with 16 characters: "Amount" becomes 9 spaces, the word
                        ' and a space; captions too long are cut to width - 1 plus a space.
                        If P_Tgt.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                            If TxtLen >= temp1 Then
                                HeadCell = Left(MonStr12, temp1 - 1) & Space(1)
                            Else
                                HeadCell = Space(temp1 - TxtLen - 1) & MonStr12 & Space(1)
                            End If
                        Else
                            If TxtLen >= temp1 Then
                                HeadCell = Left(MonStr12, temp1 - 1) & Space(1)
                            Else
                                HeadCell = MonStr12 & Space(temp1 - TxtLen)
                            End If
                        End If

                        ' Captions of columns whose row-0 cell is yellow are wrapped in the two
                        ' caller strings, but only when both are non-blank; the wrappers add to
                        ' the line length.
                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            If P_Tgt.Item(k, 0).Style.BackColor = Color.Yellow Then
                                HeadCell = P_YellowTxt1 & HeadCell & P_YellowTxt2
                            End If
                        End If

                        If Val(P_VLine) > 0 Then HeadCell = "|" & HeadCell
                        ' ii builds a row of "|" separators and spaces matching the column grid,
                        ' used as a blank spacing line when vertical lines are on.
                        If Val(P_VLine) > 0 Then
                            If ii = "" Then
                                ii = "|" & Space(temp1)
                            Else
                                ii = ii & "|" & Space(temp1)
                            End If
                        End If

                        If NewPage = "" Then
                            NewPage = HeadCell
                        Else
                            NewPage = NewPage & HeadCell
                        End If
                    End If
                Next
                ' Each heading line ends with a separator, and the dash rule is added after the
                ' last one.
                NewPage = NewPage & "|P|M|S|"
            Next
            NewPage = NewPage & MonStr

            ' Body rows start DTitle rows past StartRow, so the cyan heading rows are not printed
            ' as data.
            For k = StartRow + DTitle To EndRow
                HLindex = 0
                ' A row whose first cell is blue gets a blank line before it, and that line counts
                ' toward the page capacity.
                If P_Tgt.Item(0, k).Style.BackColor = Color.Blue Then
                    If Rdata = "" Then
                        Rdata = Space(10)
                    Else
                        Rdata = Rdata & "|P|M|S|" & Space(10)
                    End If
                    TotalsignPrint = TotalsignPrint + 1
                    ' Page break when the body is full. The page is assembled as an optional
                    ' "Contd..." line, then the title block, the column headings, the body, the
                    ' optional footer and two blank lines. It is kept only if its number is in
                    ' range; then the counters reset and the page number advances. The same
                    ' sequence follows each kind of line added below.
                    If Val(TotalsignPrint) = Val(TotalPrintLine) Then
                        Rdata = NewPage & "|P|M|S|" & Rdata
                        If Mstr_DDLST <> "" Then
                            Rdata = Mstr_DDLST & "|P|M|S|" & Rdata
                        End If
                        ' Cntto is set once the first page with a footer is emitted, so later
                        ' pages open with a right-aligned "Contd..." line.
                        If Val(Cntto) > 0 Then
                            PageTxt = "Contd..."
                            TxtSpace = Len(PageTxt) + 5
                            PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                            Rdata = PageTxt & "|P|M|S|" & Rdata
                        End If

                        ' The footer is right-aligned so it ends 5 characters before the line
                        ' width. Example at width 80: "Page 3  Contd..." is 16 characters, so 80 -
                        ' 21 = 59 spaces precede it.
                        If Val(P_PageNo) > 0 Then
                            PageTxt = "Page " & Val(PageNo)
                            If Val(PageNo) < Val(P_ToPage) Then
                                PageTxt = PageTxt & "  Contd..."
                            End If
                            TxtSpace = Len(PageTxt) + 5
                            PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                            Rdata = Rdata & "|P|M|S|" & PageTxt
                            ' After the first footer page, capacity shrinks by one line to make
                            ' room for the "Contd..." line on the pages that follow.
                            If Val(Cntto) = 0 Then
                                Cntto = 5
                                TotalPrintLine = Val(TotalPrintLine) - 1
                            End If
                        End If
                        Rdata = Rdata & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        ' Pages outside the requested range are still counted but not added to the
                        ' result.
                        If Val(PageNo) >= Val(P_FromPage) And Val(PageNo) <= Val(P_ToPage) Then
                            If Rdata1 = "" Then
                                Rdata1 = Rdata
                            Else
                                Rdata1 = Rdata1 & "|P|M|S|" & Rdata
                            End If
                        End If
                        TotalsignPrint = 0
                        PageNo = Val(PageNo) + 1
                        Rdata = ""
                        If Val(GrandTotalPrint) = 0 Then
                            P_ToPage = Val(PageNo) + 1
                        End If
                    End If
                End If

                ' RowTxt collects the printed cells of one grid row; MagTxt collects the magenta
                ' second line for the same row.
                RowTxt = ""
                MagentaFlag = 0
                MagTxt = ""
                ColPos = 0
                For col = StartCol To EndCol
                    vtabob = P_Tgt.Columns(col).Width
                    If vtabob <= -1 Then vtabob = 100
                    ColChars = vtabob / 10
                    ' Same width formula as the headings, so cells line up under their captions.
                    temp1 = Int(Val(ColChars))
                    temp1 = temp1 + 1
                    temp1 = Int(Val(ColChars))
                    temp1 = temp1 + 1
                    If signComp = 0 Or ColorList(col) = "RED" Then

                        ' Convert.ToString turns an empty cell value into an empty string, which
                        ' prints as blank padding.
                        MonStr12 = LTrim(RTrim(Convert.ToString(P_Tgt.Item(col, k).Value)))
                        TxtLen = Len(Trim(MonStr12))

                        If Val(P_VLine) > 0 Then
                            temp1 = temp1 - 1
                        End If
                        ' Cells use the same alignment, truncation and vertical-bar rules as the
                        ' header captions.
                        If P_Tgt.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                            If TxtLen >= temp1 Then
                                CellTxt = Left(MonStr12, temp1 - 1) & Space(1)
                            Else
                                CellTxt = Space(temp1 - TxtLen - 1) & MonStr12 & Space(1)
                            End If
                        Else
                            If TxtLen >= temp1 Then
                                CellTxt = Left(MonStr12, temp1 - 1) & Space(1)
                            Else
                                CellTxt = MonStr12 & Space(temp1 - TxtLen)
                            End If
                        End If
                        ' Yellow is tested on the cell's own row here, unlike the headings, which
                        ' test row 0.
                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            If P_Tgt.Item(col, k).Style.BackColor = Color.Yellow Then
                                CellTxt = P_YellowTxt1 & CellTxt & P_YellowTxt2
                            End If
                        End If

                        If Val(P_VLine) > 0 Then CellTxt = "|" & CellTxt
                        If RowTxt = "" Then
                            RowTxt = CellTxt
                        Else
                            RowTxt = RowTxt & CellTxt
                        End If

                        If Val(P_Hline) > 0 Then
                            ColPos = temp1 + 1
                        Else
                            ColPos = temp1
                        End If

                    Else
                        ' In a colour layout a magenta column's value goes to a separate line,
                        ' indented by restr + 1 spaces.
                        If ColorList(col) = "MAGENTA" Then
                            If signComp > 0 Then
                                OldPage = ColPos
                                MonStr12 = LTrim(RTrim(Convert.ToString(P_Tgt.Item(col, k).Value)))
                                TxtLen = Len(Trim(MonStr12))
                                If Val(P_VLine) > 0 Then OldPage = OldPage - 1

                                ' Example: width 80, restr 16 and a 16-character column: 80 - 16 +
                                ' 2 = 66 exceeds 16, so up to 16 characters of the value are kept.
                                ' Otherwise the value is cut to temp1 - restr - 2 characters.
                                If strstr - restr + 2 > temp1 Then
                                    CellTxt = Space(restr + 1) & Left(MonStr12, temp1) & Space(1)
                                Else
                                    CellTxt = Space(restr + 1) & Left(MonStr12, temp1 - restr - 2) & Space(1)
                                End If
                                If Val(P_VLine) > 0 Then
                                    CellTxt = "|" & CellTxt
                                End If
                                ' Each magenta column replaces MagTxt, so the line shows the last
                                ' magenta column reached, followed by padding from any red columns
                                ' after it.
                                MagTxt = CellTxt
                                MagentaFlag = 5
                            End If
                        End If
                    End If

                    ' Each red column adds its width in spaces to the magenta line.
                    If signComp > 0 And P_Tgt.Item(col, 0).Style.BackColor = Color.Red Then
                        If MagTxt = "" Then
                            MagTxt = Space(temp1)
                        Else
                            MagTxt = MagTxt & Space(temp1)
                        End If
                    End If
                Next

                ' The finished row becomes one body line and counts toward the page capacity.
                If Rdata = "" Then
                    Rdata = RowTxt
                Else
                    Rdata = Rdata & "|P|M|S|" & RowTxt
                End If
                TotalsignPrint = TotalsignPrint + 1

                If Val(TotalsignPrint) = Val(TotalPrintLine) Then
                    Rdata = NewPage & "|P|M|S|" & Rdata
                    If Mstr_DDLST <> "" Then
                        Rdata = Mstr_DDLST & "|P|M|S|" & Rdata
                    End If
                    If Val(Cntto) > 0 Then
                        PageTxt = "Contd..."
                        TxtSpace = Len(PageTxt) + 5
                        PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                        Rdata = PageTxt & "|P|M|S|" & Rdata
                    End If

                    If Val(P_PageNo) > 0 Then
                        PageTxt = "Page " & Val(PageNo)
                        If Val(PageNo) < Val(P_ToPage) Then
                            PageTxt = PageTxt & "  Contd..."
                        End If
                        TxtSpace = Len(PageTxt) + 5
                        PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                        Rdata = Rdata & "|P|M|S|" & PageTxt
                        If Val(Cntto) = 0 Then
                            Cntto = 5
                            TotalPrintLine = Val(TotalPrintLine) - 1
                        End If
                    End If
                    Rdata = Rdata & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                    If Val(PageNo) >= Val(P_FromPage) And Val(PageNo) <= Val(P_ToPage) Then
                        If Rdata1 = "" Then
                            Rdata1 = Rdata
                        Else
                            Rdata1 = Rdata1 & "|P|M|S|" & Rdata
                        End If
                    End If
                    Rdata = ""
                    TotalsignPrint = 0
                    PageNo = Val(PageNo) + 1
                    If Val(GrandTotalPrint) = 0 Then
                        P_ToPage = Val(PageNo) + 1
                    End If
                End If

                ' The magenta line is printed directly under its row and counts as its own body
                ' line.
                If Val(MagentaFlag) > 0 And signComp > 0 Then
                    If Rdata = "" Then
                        Rdata = MagTxt
                    Else
                        Rdata = Rdata & "|P|M|S|" & MagTxt
                    End If
                    TotalsignPrint = TotalsignPrint + 1

                    If Val(TotalsignPrint) = Val(TotalPrintLine) Then
                        Rdata = NewPage & "|P|M|S|" & Rdata
                        If Mstr_DDLST <> "" Then
                            Rdata = Mstr_DDLST & "|P|M|S|" & Rdata
                        End If
                        If Val(Cntto) > 0 Then
                            PageTxt = "Contd..."
                            TxtSpace = Len(PageTxt) + 5
                            PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                            Rdata = PageTxt & "|P|M|S|" & Rdata
                        End If

                        If Val(P_PageNo) > 0 Then
                            PageTxt = "Page " & Val(PageNo)
                            If Val(PageNo) < Val(P_ToPage) Then
                                PageTxt = PageTxt & "  Contd..."
                            End If
                            TxtSpace = Len(PageTxt) + 5
                            PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                            Rdata = Rdata & "|P|M|S|" & PageTxt
                            If Val(Cntto) = 0 Then
                                Cntto = 5
                                TotalPrintLine = Val(TotalPrintLine) - 1
                            End If
                        End If
                        Rdata = Rdata & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(PageNo) >= Val(P_FromPage) And Val(PageNo) <= Val(P_ToPage) Then
                            If Rdata1 = "" Then
                                Rdata1 = Rdata
                            Else
                                Rdata1 = Rdata1 & "|P|M|S|" & Rdata
                            End If
                        End If
                        Rdata = ""
                        TotalsignPrint = 0
                        PageNo = Val(PageNo) + 1
                        If Val(GrandTotalPrint) = 0 Then
                            P_ToPage = Val(PageNo) + 1
                        End If
                    End If
                End If

                ' The dash rule between rows is skipped right after a page break, so a page never
                ' opens with a rule.
                If Val(P_Hline) > 0 And Val(TotalsignPrint) > 0 Then
                    If Rdata = "" Then
                        Rdata = MonStr
                    Else
                        Rdata = Rdata & "|P|M|S|" & MonStr
                    End If
                    TotalsignPrint = TotalsignPrint + 1

                    If Val(TotalsignPrint) = Val(TotalPrintLine) Then
                        Rdata = NewPage & "|P|M|S|" & Rdata
                        If Mstr_DDLST <> "" Then
                            Rdata = Mstr_DDLST & "|P|M|S|" & Rdata
                        End If
                        If Val(Cntto) > 0 Then
                            PageTxt = "Contd..."
                            TxtSpace = Len(PageTxt) + 5
                            PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                            Rdata = PageTxt & "|P|M|S|" & Rdata
                        End If

                        If Val(P_PageNo) > 0 Then
                            PageTxt = "Page " & Val(PageNo)
                            If Val(PageNo) < Val(P_ToPage) Then
                                PageTxt = PageTxt & "  Contd..."
                            End If
                            TxtSpace = Len(PageTxt) + 5
                            PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                            Rdata = Rdata & "|P|M|S|" & PageTxt
                            If Val(Cntto) = 0 Then
                                Cntto = 5
                                TotalPrintLine = Val(TotalPrintLine) - 1
                            End If
                        End If
                        Rdata = Rdata & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(PageNo) >= Val(P_FromPage) And Val(PageNo) <= Val(P_ToPage) Then
                            If Rdata1 = "" Then
                                Rdata1 = Rdata
                            Else
                                Rdata1 = Rdata1 & "|P|M|S|" & Rdata
                            End If
                        End If
                        Rdata = ""
                        TotalsignPrint = 0
                        PageNo = Val(PageNo) + 1
                        If Val(GrandTotalPrint) = 0 Then
                            P_ToPage = Val(PageNo) + 1
                        End If
                    End If
                End If

                ' Spacing lines follow each row unless a page break has just happened.
                If Val(P_LineSpacing) > 0 And Val(TotalsignPrint) > 0 Then
                    If Val(P_VLine) > 0 Then
                        BlankTxt = ""
                        LsCnt = 0
                        ' With vertical lines, each spacing line is the ii separator row, so the
                        ' column bars continue through the gap; BlankTxt is rebuilt here for each
                        ' row.
                        Do While Not LsCnt >= Val(P_LineSpacing)
                            If BlankTxt = "" Then
                                BlankTxt = ii
                            Else
                                BlankTxt = BlankTxt & "|P|M|S|" & ii
                            End If
                            LsCnt = LsCnt + 1
                        Loop

                        If BlankTxt <> "" Then
                            Rdata = Rdata & "|P|M|S|" & BlankTxt
                        End If
                    Else
                        ' Without vertical lines the prebuilt space lines are used.
                        If BlankTxt <> "" Then
                            Rdata = Rdata & "|P|M|S|" & BlankTxt
                        End If
                    End If
                    ' All spacing lines count toward the page at once.
                    TotalsignPrint = TotalsignPrint + Val(P_LineSpacing)

                    If Val(TotalsignPrint) = Val(TotalPrintLine) Then
                        Rdata = NewPage & "|P|M|S|" & Rdata
                        If Mstr_DDLST <> "" Then
                            Rdata = Mstr_DDLST & "|P|M|S|" & Rdata
                        End If
                        If Val(Cntto) > 0 Then
                            PageTxt = "Contd..."
                            TxtSpace = Len(PageTxt) + 5
                            PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                            Rdata = PageTxt & "|P|M|S|" & Rdata
                        End If

                        If Val(P_PageNo) > 0 Then
                            PageTxt = "Page " & Val(PageNo)
                            If Val(PageNo) < Val(P_ToPage) Then
                                PageTxt = PageTxt & "  Contd..."
                            End If
                            TxtSpace = Len(PageTxt) + 5
                            PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                            Rdata = Rdata & "|P|M|S|" & PageTxt
                            If Val(Cntto) = 0 Then
                                Cntto = 5
                                TotalPrintLine = Val(TotalPrintLine) - 1
                            End If
                        End If
                        Rdata = Rdata & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(PageNo) >= Val(P_FromPage) And Val(PageNo) <= Val(P_ToPage) Then
                            If Rdata1 = "" Then
                                Rdata1 = Rdata
                            Else
                                Rdata1 = Rdata1 & "|P|M|S|" & Rdata
                            End If
                        End If
                        Rdata = ""
                        TotalsignPrint = 0
                        PageNo = Val(PageNo) + 1
                        If Val(GrandTotalPrint) = 0 Then
                            P_ToPage = Val(PageNo) + 1
                        End If
                    End If
                End If
            Next

            ' Leftover rows of the strip form a last, partly filled page that closes with a dash
            ' rule of the header width in the custom layout, or the line width otherwise.
            If Val(TotalsignPrint) > 0 Then
                If custheadrpt = 1 Then
                    Rdata = Rdata & "|P|M|S|" & New String("-"c, Val(headersize))
                Else
                    Rdata = Rdata & "|P|M|S|" & New String("-"c, Val(strstr))
                End If
                Rdata = NewPage & "|P|M|S|" & Rdata
                If Mstr_DDLST <> "" Then
                    Rdata = Mstr_DDLST & "|P|M|S|" & Rdata
                End If
                If Val(Cntto) > 0 Then
                    PageTxt = "Contd..."
                    TxtSpace = Len(PageTxt) + 5
                    PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                    Rdata = PageTxt & "|P|M|S|" & Rdata
                End If

                If Val(P_PageNo) > 0 Then
                    PageTxt = "Page " & Val(PageNo)
                    If Val(PageNo) < Val(P_ToPage) Then
                        ' The final strip's last page drops "Contd..." from its footer even when
                        ' more pages remain below P_ToPage.
                        If j = UBound(RedParts) Then
                            PageTxt = PageTxt
                        Else
                            PageTxt = PageTxt & "  Contd..."
                        End If
                    Else
                        PageTxt = PageTxt
                    End If
                    TxtSpace = Len(PageTxt) + 5
                    PageTxt = Space(Val(strstr) - Val(TxtSpace)) & PageTxt
                    Rdata = Rdata & "|P|M|S|" & PageTxt
                    If Val(Cntto) = 0 Then
                        Cntto = 5
                        TotalPrintLine = Val(TotalPrintLine) - 1
                    End If
                End If
                ' Pages before the last strip are padded with blank lines up to the capacity, so
                ' the next strip starts on a fresh page. Example: capacity 58 with 40 lines used
                ' adds 18 blank lines.
                If j < UBound(RedParts) Then
                    If Val(TotalPrintLine) > Val(TotalsignPrint) Then
                        BlankLines = Val(TotalPrintLine) - Val(TotalsignPrint)

                        For k = 0 To Val(BlankLines) - 1
                            Rdata = Rdata & "|P|M|S|" & Space(10)
                        Next
                    End If
                End If

                ' One trailing blank line separates the page from the next, and the range test
                ' decides whether the page is kept.
                Rdata = Rdata & "|P|M|S|" & Space(10)
                If Val(PageNo) >= Val(P_FromPage) And Val(PageNo) <= Val(P_ToPage) Then
                    If Rdata1 = "" Then
                        Rdata1 = Rdata
                    Else
                        Rdata1 = Rdata1 & "|P|M|S|" & Rdata
                    End If
                End If
                Rdata = ""
                TotalsignPrint = 0
            End If
        Next

        ' The result joins all kept pages; the caller splits it on "|P|M|S|" to get the individual
        ' lines.
        SK_PrintTextPages_NET = Rdata1
    End Function
End Module
