' Turns the rows and columns of a DataGridView into fixed-width text pages for printing, returned
' as one string whose lines are joined by the separator |P|M|S|. The single function first reads a
' parameter table to choose between a normal title width and a custom one. It then works out which
' rows and columns to print and splits the columns into bands that each fit one line. Each band is
' printed over as many pages as it needs, and every page holds title and row-header lines, the
' grid's header rows with a dash rule, the body rows, a page label and two blank lines. Cell
' colours drive the layout: row 0 cells mark columns red, magenta or yellow, and column 0 cells
' mark rows cyan or blue. Page numbers keep rising from band to band, and only pages inside the
' requested range go into the result.
Option Strict Off
Option Explicit On
Partial Friend Class dorlelioFrmPrintDialogDataGridView
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Returns the page text built from frm.P_Tgt, the grid read throughout, with every line of
    ''' every kept page joined by |P|M|S|. P_NormalCon and P_Papersize pick the line width, and
    ''' P_AllColSel picks the row and column range. P_CHeader, P_RHeader and P_PageNo switch on the
    ''' title, row-header and page-label lines. P_VLine and P_Hline add vertical bars and dash
    ''' rules, P_LineSpacing adds blank lines after each row, and P_FromPage to P_ToPage filters
    ''' pages by number.
    ''' </summary>
    Public Function SK_PrintTextPages(P_Tgt As System.Windows.Forms.DataGridView,
                                     P_NormalCon As Integer, P_AllColSel As Integer, P_CHeader As Integer, P_RHeader As Integer, P_PageNo As Integer, P_CHeaderText As Object, P_RHeaderText As Object,
                            P_PageLength As Integer, P_LineSpacing As Integer, P_VLine As Integer, P_Hline As Integer, P_Papersize As Integer, P_Collate As Integer, Optional ByVal P_FromPage As Long = Nothing, Optional ByVal P_ToPage As Long = Nothing,
                            Optional ByVal P_YellowTxt1 As String = "", Optional ByVal P_YellowTxt2 As String = "", Optional ByVal P_CURROW As Long = 1, Optional ByVal P_Rowsel As Long = 1, Optional ByVal frm As Object = Nothing)
        Dim CurCelVal As Object
        Dim Linesizeperpage As Object
        Dim i, j As Integer
        Dim RecordName As Object
        Dim strsql As String
        Dim RsPrint As New DataTable
        Dim cn1 As New OleDb.OleDbConnection
        Dim CurVal As Object
        Dim rowsizeTemp As Object
        Dim RowSize As Object
        Dim tC, tRR As Integer
        Dim tR, TCC, TCC1, tocol As Object
        ' Body lines placed on the page being filled; the page is closed and stored when this
        ' count reaches Totpagenumline.
        Dim Totlinpr As Object
        Dim Coltxt, Coltxt1 As Object
        Dim cmpline, pagenumlines As Object
        ' dupColtxt gathers the title, row-header and blank lines repeated at the top of every
        ' page. TmpToPage keeps the caller's P_ToPage so that a zero value can still be recognised
        ' after P_ToPage has been rewritten.
        Dim dupColtxt, TmpToPage As Object
        Dim Rowtxt As Object
        Dim CmpColTxt As Object
        Dim FrmRow, ToRow, dupRowtxt As Object
        ' Cline holds the current band's header rows and their dash rule, and Cline1 the page
        ' being filled. Bline is a row of bars and spaces used for spacing lines when vertical
        ' lines are on, and Blineout is the current page number.
        Dim Bline, Blineout, Cline, ClineOut, HeaderText As Object
        Dim Totpagenumline As Object
        ' PrnBuffer2 accumulates each finished page whose number lies in the requested range and
        ' becomes the return value.
        Dim Contdheight, PrnBuffer2 As Object
        Dim Rowcount As Object
        Dim LastRowSpace As Object
        Dim Cline1 As Object
        Dim a, part1, NewCline As Object
        Dim RowcountNo As Object
        Dim Btxt, Btxt1 As Object
        Dim Lefttxt, Righttxt, TotDashgrid As Object
        Dim TotDash, FirstRowSpace, titleTAb As Object
        Dim fraccolwid, fraccolwid1, noBlankRowSp As Object
        Dim PrntTxt, header1col As Object
        Dim contdTxt, IntPt, TmpNumoflin As Object
        Dim spcfortitle As Object
        Dim Beginrow, Endrow As Object
        ' Linelength holds the column bands as from-to pairs. tori is 0 when every column in range
        ' prints, 5 when some row-0 cell in range is red, and 6 when none is red but some column
        ' in range has zero width.
        Dim Linelength, fromcols, tori, CurLen, prntglnmwcol As Object
        Dim tempRowtxt, leftTxtwid, tempCharactor, tempLeftTxt, tempRightTxt, rightways As Object
        Dim ContDText As Object
        Dim strColVal, strColWid As String
        ' An omitted P_FromPage arrives as 0, so printing then starts from page 1.
        If P_FromPage = Nothing Then
            P_FromPage = 1
        End If
        ' Characters per printed line: 120 or 190 when P_NormalCon is above zero, otherwise 80 or
        ' 132, with the larger value taken when P_Papersize is above 80.
        If Val(P_NormalCon) > 0 Then
            If P_Papersize <= 80 Then Linesizeperpage = 120
            If P_Papersize > 80 Then Linesizeperpage = 190
        Else
            If P_Papersize <= 80 Then Linesizeperpage = 80
            If P_Papersize > 80 Then Linesizeperpage = 132
        End If
        ' The connection serves only the two settings reads below and is disposed before any grid
        ' work starts.
        dorlelioOpenConnection(cn1)
        strsql = String.Empty
        strsql = "select * from parameter"
        ' Rows(0) is read next without a count check, so the parameter table must hold at least
        ' one row.
        RsPrint = dorlelioFillTable(strsql, cn1)
        titleTAb = 0
        spcfortitle = 0
        ' With CustomHeadReport set, titleTAb becomes 1 and the title and row-header width comes
        ' from HeaderSize in the first distributionparameter row returned, instead of the line
        ' width.
        If RsPrint.Rows(0)("CustomHeadReport") = True Then
            RsPrint = New DataTable
            strsql = "select * from distributionparameter where recordname='" & RecordName & "'"
            RsPrint = dorlelioFillTable(strsql, cn1)
            titleTAb = 1
            spcfortitle = RsPrint.Rows(0)("HeaderSize")
        End If
        cn1.Dispose()
        '*******Find from and to row if All Rowselected
        If Val(P_AllColSel) = 2 Then
            ' With P_AllColSel at 2 the range follows the selection. Rows run from P_CURROW to
            ' P_Rowsel, and columns run from the current cell's column to the highest selected
            ' column index. FrmRow and ToRow hold column indexes here and in the band loops, not
            ' row numbers.
            Beginrow = P_CURROW
            Endrow = P_Rowsel
            FrmRow = frm.P_Tgt.CurrentCell.ColumnIndex
            ToRow = FrmRow
            For Each selCol As DataGridViewColumn In frm.P_Tgt.SelectedColumns
                If selCol.Index > ToRow Then ToRow = selCol.Index
            Next
            tori = 0
            ' A selection spanning a single row widens to every row from 1 to the last, so row 0
            ' stays out of the body. A single column likewise widens to all columns.
            If Val(Beginrow) = Val(Endrow) Then
                Beginrow = 1
                Endrow = frm.P_Tgt.Rows.Count - 1
            End If
            '*******Find from and to Column if All Rowselected
            If Val(FrmRow) = Val(ToRow) Then
                FrmRow = 0
                ToRow = frm.P_Tgt.Columns.Count - 1
            End If
        Else
            ' Any other P_AllColSel prints rows 1 to the last and every column.
            tori = 0
            Beginrow = 1
            Endrow = frm.P_Tgt.Rows.Count - 1

            FrmRow = 0
            ToRow = frm.P_Tgt.Columns.Count - 1

        End If
        '***** To check whether Redcells set
        If Val(P_AllColSel) = 1 Or Val(P_AllColSel) = 2 Then
            ' Row 0 acts as a marker row. A red cell in it among the range's columns switches to
            ' printing only red columns (tori 5). Only P_AllColSel values of 1 or 2 run this
            ' check.
            For tC = FrmRow To ToRow
                If frm.P_Tgt(tC, 0).Style.BackColor = Color.Red Then
                    tori = 5
                    Exit For
                End If
            Next
            '**If no redcell in the column width is shifted to liveColumn value to identify 
            If tori = 0 Then
                ' Without a red marker, a zero-width column in range switches to printing only
                ' columns with positive width (tori 6).
                For tC = FrmRow To ToRow
                    If frm.P_Tgt.Columns(tC).Width = 0 Then
                        tori = 6
                        Exit For
                    End If
                Next
            End If
        End If
        '***Find Number of cols per line
        TotDashgrid = 0
        ' Columns before FrmRow get DEFAULT tags so that position N in the tag list matches column
        ' index N.
        For tC = 0 To FrmRow - 1
            If Coltxt1 = "" Then
                Coltxt1 = "DEFAULT"
            Else
                Coltxt1 = Coltxt1 & ",DEFAULT"
            End If
        Next
        ' Splits the columns into bands that fit Linesizeperpage characters. The bands are kept in
        ' Linelength as "from-to" pairs joined by commas. Each column counts Int(Width/135)+1
        ' characters, as printed. Example: 80 characters per line and four columns of width 2565
        ' (20 each): the fourth column makes exactly 80, so "0-3" closes and the next band starts
        ' at column 4.
        ' Had the total passed 80, the band would end at the previous column and the current
        ' column would start the next total.
        For tC = FrmRow To ToRow
            ' A column joins a band when every column prints, when its row-0 cell is red, or when
            ' tori is 6 and it has width. Each such column is tagged RED below, so RED means
            ' counted in a band, not coloured red.
            If tori = 0 Or frm.P_Tgt(tC, 0).Style.BackColor = Color.Red Or (frm.P_Tgt.Columns(tC).Width > 0 And tori = 6) Then
                CurCelVal = frm.P_Tgt.Columns(tC).Width
                ' A width of -1 or less counts as 1000, which gives Int(1000/135)+1 = 8
                ' characters.
                If CurCelVal <= -1 Then CurCelVal = 1000
                rowsizeTemp = CurCelVal / 135
                RowSize = Int(Val(rowsizeTemp)) + 1
                TotDash = Val(TotDash) + Val(RowSize)
                If Val(TotDash) = Val(Linesizeperpage) Then
                    fraccolwid = tC
                    Lefttxt = Val(fromcols) & "-" & Val(fraccolwid)
                    fromcols = tC + 1
                    TotDash = 0
                    Righttxt = 0
                    If Linelength = "" Then
                        Linelength = Lefttxt
                    Else
                        Linelength = Linelength & "," & Lefttxt
                    End If
                Else
                    If Val(TotDash) > Val(Linesizeperpage) Then
                        fraccolwid = (tC - 1)
                        Lefttxt = Val(fromcols) & "-" & Val(fraccolwid)
                        fromcols = tC
                        TotDash = Val(RowSize)
                        Righttxt = 0
                        If Linelength = "" Then
                            Linelength = Lefttxt
                        Else
                            Linelength = Linelength & "," & Lefttxt
                        End If
                    End If

                End If

                ' After the first check TotDash is either below the width, 0, or just the current
                ' column's own count. This repeat can therefore close a band only when a single
                ' column on its own reaches or passes the line width.
                If Val(P_VLine) > 0 Then
                    If Val(TotDash) = Val(Linesizeperpage) Then
                        fraccolwid = tC
                        Lefttxt = Val(fromcols) & "-" & Val(fraccolwid)
                        fromcols = tC + 1
                        TotDash = 0
                        Righttxt = 0
                        If Linelength = "" Then
                            Linelength = Lefttxt
                        Else
                            Linelength = Linelength & "," & Lefttxt
                        End If
                    Else
                        If Val(TotDash) > Val(Linesizeperpage) Then
                            fraccolwid = (tC - 1)
                            Lefttxt = Val(fromcols) & "-" & Val(fraccolwid)
                            fromcols = tC
                            TotDash = Val(RowSize)
                            Righttxt = 0
                            If Linelength = "" Then
                                Linelength = Lefttxt
                            Else
                                Linelength = Linelength & "," & Lefttxt
                            End If
                        End If
                    End If
                End If
                '***if red then set colstatus as Red
                Coltxt = "RED"
            Else
                '***find weather previous had red so write define fromand to
                If frm.P_Tgt(tC, 0).Style.BackColor = Color.Magenta Then
                    ' Columns left out of the bands are tagged MAGENTA when their row-0 cell is
                    ' magenta, otherwise DEFAULT. With tori above 0, a magenta column prints on
                    ' its own extra line under each body row.
                    Coltxt = "MAGENTA"
                Else
                    Coltxt = "DEFAULT"
                End If
            End If

            ' Coltxt1 holds one tag per column from 0 to ToRow, in order, with columns before
            ' FrmRow tagged DEFAULT. It is split into Btxt1, which the print loops index by column
            ' index.
            If Coltxt1 = "" Then
                Coltxt1 = Coltxt
            Else
                Coltxt1 = Coltxt1 & "," & Coltxt
            End If
            Righttxt = Righttxt + 1
        Next
        ' After the loop tC is ToRow + 1, so the last open band runs from fromcols to ToRow. It is
        ' added only when it holds at least one column, which is not the case when a band closed
        ' exactly at ToRow.
        fraccolwid = (tC - 1)
        Lefttxt = Val(fromcols) & "-" & Val(fraccolwid)
        TotDash = 0
        Righttxt = 0
        If Val(fromcols) <= Val(fraccolwid) Then
            If Linelength = "" Then
                Linelength = Lefttxt
            Else
                Linelength = Linelength & "," & Lefttxt
            End If
        End If

        '*********** 
        'To find if you have red rowtext searching from which Col to which 
        '        'ex:1to5,6to10 ,1to5 red non others 6 to 10
        '***********
        'To find number of pages in report without page No
        cmpline = 0
        ' cmpline counts the lines the page headers take, so that the body capacity per page can
        ' be derived further down.
        pagenumlines = 0
        If Val(P_PageNo) > 0 And Val(header1col) > 0 Then
            cmpline = Val(cmpline) + 1
        End If
        If titleTAb = 1 Then            'customized report
            '******Header if required
            If Val(P_CHeader) > 0 Then
                ' Custom title lines lose every space and are centred in HeaderSize characters.
                ' With 40 and an 11-character line, Fix((40 - 11) / 2) = 14 spaces go in front.
                ' Blank lines are skipped, and a rule of HeaderSize dashes follows the titles.
                HeaderText = Microsoft.VisualBasic.Split(P_CHeaderText, vbCr)
                For i = LBound(HeaderText) To UBound(HeaderText)
                    TmpNumoflin = Replace(HeaderText(i), " ", "")
                    If Len(TmpNumoflin) > 0 Then
                        HeaderText(i) = TmpNumoflin
                        LastRowSpace = 0
                        noBlankRowSp = 0
                        LastRowSpace = Val(spcfortitle) - Val(Len(Trim(HeaderText(i))))
                        noBlankRowSp = Val(LastRowSpace) / 2
                        noBlankRowSp = Fix(Val(noBlankRowSp))
                        If dupColtxt = "" Then
                            dupColtxt = Space(Val(noBlankRowSp)) & HeaderText(i)
                        Else
                            dupColtxt = dupColtxt & "|P|M|S|" & Space(Val(noBlankRowSp)) & HeaderText(i)
                        End If
                        cmpline = Val(cmpline) + 1
                    End If
                Next
                If dupColtxt = "" Then
                    dupColtxt = New String("-", Val(spcfortitle))
                Else
                    dupColtxt = dupColtxt & "|P|M|S|" & New String("-", Val(spcfortitle))
                End If
                cmpline = Val(cmpline) + 1
            End If
        Else            'normal report
            If Val(P_CHeader) > 0 Then
                ' Normal title lines are trimmed and centred in the line width. An 80-character
                ' line and an 11-character title give Fix(69 / 2) = 34 leading spaces, and a
                ' full-width dash rule follows.
                HeaderText = Microsoft.VisualBasic.Split(P_CHeaderText, vbCr)
                For i = LBound(HeaderText) To UBound(HeaderText)
                    If LTrim(RTrim(LTrim(RTrim(HeaderText(i))))) <> "" Then
                        HeaderText(i) = LTrim(RTrim(HeaderText(i)))
                        LastRowSpace = 0
                        noBlankRowSp = 0
                        LastRowSpace = Val(Linesizeperpage) - Val(Len(Trim(HeaderText(i))))
                        noBlankRowSp = Val(LastRowSpace) / 2
                        noBlankRowSp = Fix(Val(noBlankRowSp))
                        If dupColtxt = "" Then
                            dupColtxt = Space(Val(noBlankRowSp)) & HeaderText(i)
                        Else
                            dupColtxt = dupColtxt & "|P|M|S|" & Space(Val(noBlankRowSp)) & HeaderText(i)
                        End If
                        cmpline = Val(cmpline) + 1
                    End If
                Next
                If dupColtxt = "" Then
                    dupColtxt = New String("-", Val(Linesizeperpage))
                Else
                    dupColtxt = dupColtxt & "|P|M|S|" & New String("-", Val(Linesizeperpage))
                End If
                cmpline = Val(cmpline) + 1
            End If
        End If
        If titleTAb = 1 Then            'customized report
            '***Printing RowHeader
            If Val(P_RHeader) > 0 Then
                ' A custom row header longer than HeaderSize takes two lines of HeaderSize
                ' characters each. With 40 and a 95-character header, characters 1 to 40 and 41 to
                ' 80 print and the rest does not.
                If Len(P_RHeaderText) > Val(spcfortitle) Then
                    fraccolwid = Mid(P_RHeaderText, 1, Val(spcfortitle))
                    dupColtxt = dupColtxt & "|P|M|S|" & fraccolwid
                    fraccolwid1 = Mid(P_RHeaderText, (Val(spcfortitle) + 1), Val(spcfortitle))
                    dupColtxt = dupColtxt & "|P|M|S|" & fraccolwid1
                    cmpline = Val(cmpline) + 2
                Else
                    dupColtxt = dupColtxt & "|P|M|S|" & P_RHeaderText
                    cmpline = Val(cmpline) + 1
                End If
            End If
        Else
            'Rowheader
            '***Printing RowHeader

            If Val(P_RHeader) > 0 Then
                ' A normal row header wider than a line is cut at the last space within its first
                ' 80 characters. Mid returns empty past the 80-character copy, so the backward
                ' scan can only stop inside it. Both halves are trimmed and centred. When there is
                ' no such space, both lines hold only the |~| prefix.
                If Len(P_RHeaderText) > Val(Linesizeperpage) Then
                    '  take 80 chars search no of spc and arrange
                    tempRowtxt = Strings.Left(P_RHeaderText, 80)
                    leftTxtwid = Len(tempRowtxt)
                    leftTxtwid = Len(P_RHeaderText)
                    For j = leftTxtwid To 1 Step -1
                        tempCharactor = Mid(tempRowtxt, j, 1)
                        If tempCharactor = " " Then
                            tempLeftTxt = Strings.Left(P_RHeaderText, j)
                            tempLeftTxt = LTrim(RTrim(tempLeftTxt))
                            LastRowSpace = 0
                            noBlankRowSp = 0
                            rightways = 0
                            LastRowSpace = Val(Linesizeperpage) - Val(Len(tempLeftTxt))
                            noBlankRowSp = Val(LastRowSpace) / 2
                            noBlankRowSp = Fix(Val(noBlankRowSp))
                            rightways = Val(LastRowSpace) - Val(noBlankRowSp)
                            tempLeftTxt = Space(Val(noBlankRowSp)) & tempLeftTxt
                            tempRightTxt = Strings.Right(P_RHeaderText, Len(P_RHeaderText) - j)
                            tempRightTxt = LTrim(RTrim(tempRightTxt))
                            LastRowSpace = 0
                            noBlankRowSp = 0
                            rightways = 0
                            LastRowSpace = Val(Linesizeperpage) - Val(Len(tempRightTxt))
                            noBlankRowSp = Val(LastRowSpace) / 2
                            noBlankRowSp = Fix(Val(noBlankRowSp))
                            rightways = Val(LastRowSpace) - Val(noBlankRowSp)
                            tempRightTxt = Space(Val(noBlankRowSp)) & tempRightTxt
                            Exit For
                        End If
                    Next
                    tempLeftTxt = "|~|" & tempLeftTxt
                    tempRightTxt = "|~|" & tempRightTxt
                    dupRowtxt = LTrim(RTrim(tempLeftTxt)) & "|P|M|S|" & LTrim(RTrim(tempRightTxt))
                    cmpline = Val(cmpline) + 2
                Else
                    ' A row header that fits is centred the same way, takes one line and gets the
                    ' same |~| prefix.
                    LastRowSpace = 0
                    noBlankRowSp = 0
                    rightways = 0
                    LastRowSpace = Val(Linesizeperpage) - Val(Len(P_RHeaderText))
                    noBlankRowSp = Val(LastRowSpace) / 2
                    noBlankRowSp = Fix(Val(noBlankRowSp))
                    rightways = Val(LastRowSpace) - Val(noBlankRowSp)
                    P_RHeaderText = Space(Val(noBlankRowSp)) & P_RHeaderText
                    P_RHeaderText = "|~|" & P_RHeaderText
                    dupRowtxt = P_RHeaderText
                    cmpline = Val(cmpline) + 1
                End If
                If dupColtxt = "" Then
                    dupColtxt = dupRowtxt
                Else
                    dupColtxt = dupColtxt & "|P|M|S|" & dupRowtxt
                End If
            End If
        End If
        ' One blank line of ten spaces closes the header block and is counted in cmpline.
        If dupColtxt = "" Then
            dupColtxt = Space(10)
        Else
            dupColtxt = dupColtxt & "|P|M|S|" & Space(10)
        End If

        cmpline = Val(cmpline) + 1
        'prepare first line ro next page...printing
        IntPt = 0
        ' The first row after row 0 whose column-0 cell is cyan ends the grid's header rows. Rows
        ' 0 to that index print as column headings on every page, and body rows start that many
        ' rows later.
        For tR = 1 To frm.P_Tgt.Rows.Count - 1
            If frm.P_Tgt(0, tR).Style.BackColor = Color.Cyan Then
                IntPt = tR
                Exit For
            End If
        Next
        If IntPt > 0 Then
            cmpline = Val(cmpline) + IntPt
        End If
        If Val(P_PageNo) > 0 Then pagenumlines = Val(pagenumlines) + 1
        ' Body lines per page are the page length less the header lines, the page-label line and 4
        ' more. With P_PageLength 66, cmpline 6 and page numbers on, that gives 66 - 6 - 1 - 4 =
        ' 55.
        Totpagenumline = Val(P_PageLength) - Val(cmpline) - Val(pagenumlines) - 4        'for pagenumber
        i = 0
        ' ClineOut starts as P_LineSpacing blank lines and is added after each row when vertical
        ' lines are off.
        Do Until i >= Val(P_LineSpacing)
            If ClineOut = "" Then
                ClineOut = Space(10)
            Else
                ClineOut = ClineOut & "|P|M|S|" & Space(10)
            End If
            i = i + 1
        Loop
        'To Store the page lines in each page
        'First deciding no Of pagenotice lines in each layout
        'Then
        'when lines reach max page then it prints printbuffer containing all
        'array lines(actual page)printing...
        Btxt = Microsoft.VisualBasic.Split(Linelength, ",")
        Blineout = 0
        ContDText = 0
        ' A zero P_ToPage, the default, means no upper limit. P_ToPage is then kept one above the
        ' current page number, so every page passes the range test and carries Contd... until the
        ' last band ends.
        TmpToPage = P_ToPage
        'when print from page1 to 1...colmpgno>topage by itself changes print cond
        Btxt1 = Microsoft.VisualBasic.Split(Coltxt1, ",")


        ' Each band starts a fresh page, and Blineout moves on by one, so page numbers keep rising
        ' across bands.
        For header1col = LBound(Btxt) To UBound(Btxt)
            a = Microsoft.VisualBasic.Split(Btxt(header1col), "-")
            ' FrmRow and ToRow are reused as the first and last column of this band.
            FrmRow = Val(a(0))
            ToRow = Val(a(1))
            Totlinpr = 0
            Cline1 = ""
            Blineout = Val(Blineout) + 1
            Cline = ""
            Bline = ""
            prntglnmwcol = ""
            PrntTxt = ""


            If Val(TmpToPage) = 0 Then
                P_ToPage = Val(Blineout) + 1
            End If
            'for findnout IntPt
            IntPt = 0
            For tR = 1 To frm.P_Tgt.Rows.Count - 1
                If frm.P_Tgt(0, tR).Style.BackColor = Color.Cyan Then
                    IntPt = tR
                    Exit For
                End If
            Next
            ' Builds Cline from header rows 0 to IntPt, padding each cell like a body cell and
            ' ending each row with the separator. prntglnmwcol becomes a dash rule as wide as the
            ' included columns and is added after the last header row.
            For tR = 0 To IntPt
                prntglnmwcol = ""
                For tC = FrmRow To ToRow
                    ' When tori is 0 every band column prints; otherwise only the columns the band
                    ' split counted do.
                    If tori = 0 Or Btxt1(tC) = "RED" Then
                        CurCelVal = frm.P_Tgt.Columns(tC).Width
                        If CurCelVal <= -1 Then CurCelVal = 1000
                        rowsizeTemp = CurCelVal / 135
                        ' Each printed column takes Int(Width/135)+1 characters; a width of 1350
                        ' gives 11. The band split above counts the same widths.
                        RowSize = Int(Val(rowsizeTemp))
                        RowSize = RowSize + 1
                        TCC = Val(RowSize)
                        ' TCC1 keeps the last included column's full character count, and magenta
                        ' lines below are indented by it.
                        TCC1 = TCC
                        CurVal = LTrim(RTrim(frm.P_Tgt(tC, tR).Value))
                        CurLen = Len(CurVal)
                        If prntglnmwcol = "" Then
                            prntglnmwcol = New String("-", Val(TCC))
                        Else
                            prntglnmwcol = prntglnmwcol & New String("-", Val(TCC))
                        End If
                        If Val(P_VLine) > 0 Then
                            TCC = TCC - 1
                        End If
                        ' Right-aligned columns pad on the left and keep one trailing space, while
                        ' other columns pad on the right. Text at least as long as the cell is cut
                        ' to one less than the cell, so a space always separates columns. With TCC
                        ' 11, "12345" right-aligned becomes 5 spaces, the digits and 1 space.
                        If frm.P_Tgt.Columns(tC).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                            If CurLen >= TCC Then
                                PrntTxt = Strings.Left(CurVal, TCC - 1) & Space(1)
                            Else
                                PrntTxt = Space(TCC - CurLen - 1) & CurVal & Space(1)
                            End If
                        Else
                            If CurLen >= TCC Then
                                PrntTxt = Strings.Left(CurVal, TCC - 1) & Space(1)
                            Else
                                PrntTxt = CurVal & Space(TCC - CurLen)
                            End If
                        End If
                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            ' Header cells are wrapped in the two yellow texts when row 0 of their
                            ' column is yellow. The wrapping is not counted in the column's width.
                            If frm.P_Tgt(tC, 0).Style.BackColor = Color.Yellow Then
                                PrntTxt = P_YellowTxt1 & PrntTxt & P_YellowTxt2
                            End If
                        End If
                        ' With vertical lines each cell has already given up one character, and
                        ' that character goes to the leading bar, so the cell still takes TCC + 1
                        ' positions in all.
                        If Val(P_VLine) > 0 Then
                            PrntTxt = "|" & PrntTxt
                        End If
                        If Val(P_VLine) > 0 Then
                            If Bline = "" Then
                                Bline = "|" & Space(TCC)
                            Else
                                Bline = Bline & "|" & Space(TCC)
                            End If
                        End If
                        If Cline = "" Then
                            Cline = PrntTxt
                        Else
                            Cline = Cline & PrntTxt
                        End If
                    End If
                Next
                Cline = Cline & "|P|M|S|"
            Next

            Cline = Cline & prntglnmwcol
            ' Body rows begin IntPt rows after Beginrow, so the header rows are not repeated in
            ' the body.
            For tRR = Beginrow + IntPt To Endrow
                contdTxt = 0
                ' A row whose column-0 cell is blue gets a blank line in front of it. That line
                ' counts toward the page and can close it.
                If frm.P_Tgt(0, tRR).Style.BackColor = Color.Blue Then
                    If Cline1 = "" Then
                        Cline1 = Space(10)
                    Else
                        Cline1 = Cline1 & "|P|M|S|" & Space(10)
                    End If
                    Totlinpr = Totlinpr + 1
                    ' Closing a page assembles, from top to bottom, the Contd... line (when it is
                    ' on), the title lines, the header rows, the body, the page label and two
                    ' blank lines. The page is kept only when its number is inside P_FromPage to
                    ' P_ToPage, but numbering advances either way.
                    If Val(Totlinpr) = Val(Totpagenumline) Then
                        Cline1 = Cline & "|P|M|S|" & Cline1
                        If dupColtxt <> "" Then Cline1 = dupColtxt & "|P|M|S|" & Cline1
                        If Val(ContDText) > 0 Then
                            contdTxt = "Contd..."
                            Contdheight = Len(contdTxt) + 5
                            ' Labels are right-aligned to end five characters short of the line.
                            ' "Contd..." is 8 long, so on an 80-character line it follows 80 - 13
                            ' = 67 spaces.
                            contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                            Cline1 = contdTxt & "|P|M|S|" & Cline1
                        End If
                        If Val(P_PageNo) > 0 Then
                            contdTxt = "Page " & Val(Blineout)
                            ' "Page 3  Contd..." is 16 characters long, so on an 80-character line
                            ' it follows 80 - 21 = 59 spaces.
                            If Val(Blineout) < Val(P_ToPage) Then
                                contdTxt = contdTxt & "  Contd..."
                            End If
                            Contdheight = Len(contdTxt) + 5
                            contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                            Cline1 = Cline1 & "|P|M|S|" & contdTxt
                            ' The first page label sets ContDText, which adds the Contd... line to
                            ' every later page. The body capacity drops by one to make room for
                            ' it.
                            If Val(ContDText) = 0 Then
                                ContDText = 5
                                Totpagenumline = Val(Totpagenumline) - 1
                            End If
                        End If
                        Cline1 = Cline1 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(Blineout) >= Val(P_FromPage) And Val(Blineout) <= Val(P_ToPage) Then
                            If PrnBuffer2 = "" Then
                                PrnBuffer2 = Cline1
                            Else
                                PrnBuffer2 = PrnBuffer2 & "|P|M|S|" & Cline1
                            End If
                        End If
                        Totlinpr = 0
                        Blineout = Val(Blineout) + 1
                        Cline1 = ""
                        If Val(TmpToPage) = 0 Then
                            P_ToPage = Val(Blineout) + 1
                        End If
                    End If
                End If
                Rowtxt = ""
                CmpColTxt = 0
                NewCline = ""
                TotDash = 0
                ' searching from which Col to which 
                'ex:1to5,6to10 ,1to5 red non others 6 to 10
                For tocol = FrmRow To ToRow
                    strColVal = If(frm.P_Tgt(tocol, 0).value, "").ToString()
                    strColWid = frm.P_Tgt.Columns(tocol).Width.ToString()
                    ' Every column of the band is measured, whether included or not, because the
                    ' magenta text and the red spacing below also use TCC.
                    CurCelVal = frm.P_Tgt.Columns(tocol).Width
                    If CurCelVal <= -1 Then CurCelVal = 1000
                    rowsizeTemp = CurCelVal / 135
                    TCC = Int(Val(rowsizeTemp))
                    TCC = TCC + 1
                    If tori = 0 Or Btxt1(tocol) = "RED" Then
                        ' A Nothing cell value prints as an empty cell.
                        CurVal = LTrim(RTrim(If(frm.P_Tgt(tocol, tRR).Value, "").ToString()))
                        CurLen = Len(Trim(CurVal))
                        If Val(P_VLine) > 0 Then
                            TCC = TCC - 1
                        End If
                        '******Default Text for column 
                        If frm.P_Tgt.Columns(tocol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                            If CurLen >= TCC Then
                                PrntTxt = Strings.Left(CurVal, TCC - 1) & Space(1)
                            Else
                                PrntTxt = Space(TCC - CurLen - 1) & CurVal & Space(1)
                            End If
                        Else
                            If CurLen >= TCC Then
                                PrntTxt = Strings.Left(CurVal, TCC - 1) & Space(1)
                            Else
                                PrntTxt = CurVal & Space(TCC - CurLen)
                            End If
                        End If
                        '******if yellow cells set as yellow add marker
                        If LTrim(RTrim(P_YellowTxt1)) <> "" And LTrim(RTrim(P_YellowTxt2)) <> "" Then
                            ' Body cells are wrapped when the cell itself is yellow, not when the
                            ' column's row-0 marker is yellow.
                            If frm.P_Tgt(tocol, tRR).style.Backcolor = Color.Yellow Then
                                PrntTxt = P_YellowTxt1 & PrntTxt & P_YellowTxt2
                            End If
                        End If

                        If Val(P_VLine) > 0 Then
                            PrntTxt = "|" & PrntTxt
                        End If

                        '******Concatinationg the columnvalues to Rowtext
                        If Rowtxt = "" Then
                            Rowtxt = PrntTxt
                        Else
                            Rowtxt = Rowtxt & PrntTxt
                        End If
                        If Val(P_Hline) > 0 Then
                            TotDash = TCC + 1
                        Else
                            TotDash = TCC
                        End If

                    Else
                        ' A magenta column's value goes on NewCline, indented by TCC1 + 1 spaces.
                        ' It keeps TCC characters when Linesizeperpage - TCC1 + 2 exceeds TCC, and
                        ' TCC - TCC1 - 2 otherwise. With 80 characters, TCC1 11 and TCC 20, 71 >
                        ' 20, so up to 20 characters follow 12 spaces. A later magenta column
                        ' replaces this text.
                        If Btxt1(tocol) = "MAGENTA" Then
                            If tori > 0 Then
                                part1 = TotDash
                                CurVal = LTrim(RTrim(frm.P_Tgt(tocol, tRR).Value))
                                CurLen = Len(Trim(CurVal))
                                If Val(P_VLine) > 0 Then
                                    part1 = part1 - 1
                                End If
                                If Linesizeperpage - TCC1 + 2 > TCC Then
                                    PrntTxt = Space(TCC1 + 1) & Strings.Left(CurVal, TCC) & Space(1)
                                Else
                                    PrntTxt = Space(TCC1 + 1) & Strings.Left(CurVal, TCC - TCC1 - 2) & Space(1)
                                End If
                                If Val(P_VLine) > 0 Then
                                    PrntTxt = "|" & PrntTxt
                                End If
                                NewCline = PrntTxt
                                CmpColTxt = 5
                            End If
                        End If
                    End If
                    ' Each red column adds TCC spaces to NewCline. Spaces added before a magenta
                    ' column are dropped when its text replaces NewCline.
                    If tori > 0 And frm.P_Tgt(tocol, 0).style.backcolor = Color.Red Then
                        If NewCline = "" Then
                            NewCline = Space(TCC)
                        Else
                            NewCline = NewCline & Space(TCC)
                        End If
                    End If
                Next
                ' The row's text becomes one body line, and the page closes the same way when it
                ' is full.
                If Cline1 = "" Then
                    Cline1 = Rowtxt
                Else
                    Cline1 = Cline1 & "|P|M|S|" & Rowtxt
                End If
                Totlinpr = Totlinpr + 1
                If Val(Totlinpr) = Val(Totpagenumline) Then
                    Cline1 = Cline & "|P|M|S|" & Cline1
                    If dupColtxt <> "" Then Cline1 = dupColtxt & "|P|M|S|" & Cline1
                    If Val(ContDText) > 0 Then
                        contdTxt = "Contd..."
                        Contdheight = Len(contdTxt) + 5
                        contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                        Cline1 = contdTxt & "|P|M|S|" & Cline1
                    End If
                    If Val(P_PageNo) > 0 Then
                        contdTxt = "Page " & Val(Blineout)
                        If Val(Blineout) < Val(P_ToPage) Then
                            contdTxt = contdTxt & "  Contd..."
                        End If
                        Contdheight = Len(contdTxt) + 5
                        contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                        Cline1 = Cline1 & "|P|M|S|" & contdTxt
                        If Val(ContDText) = 0 Then
                            ContDText = 5
                            Totpagenumline = Val(Totpagenumline) - 1
                        End If
                    End If
                    Cline1 = Cline1 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                    If Val(Blineout) >= Val(P_FromPage) And Val(Blineout) <= Val(P_ToPage) Then
                        If PrnBuffer2 = "" Then
                            PrnBuffer2 = Cline1
                        Else
                            PrnBuffer2 = PrnBuffer2 & "|P|M|S|" & Cline1
                        End If
                    End If
                    Cline1 = ""
                    Totlinpr = 0
                    Blineout = Val(Blineout) + 1
                    If Val(TmpToPage) = 0 Then
                        P_ToPage = Val(Blineout) + 1
                    End If
                End If
                ' print right header separatley after printing for each poage
                If Val(CmpColTxt) > 0 And tori > 0 Then
                    If Cline1 = "" Then
                        Cline1 = NewCline
                    Else
                        Cline1 = Cline1 & "|P|M|S|" & NewCline
                    End If
                    Totlinpr = Totlinpr + 1
                    If Val(Totlinpr) = Val(Totpagenumline) Then
                        Cline1 = Cline & "|P|M|S|" & Cline1
                        If dupColtxt <> "" Then Cline1 = dupColtxt & "|P|M|S|" & Cline1
                        If Val(ContDText) > 0 Then
                            contdTxt = "Contd..."
                            Contdheight = Len(contdTxt) + 5
                            contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                            Cline1 = contdTxt & "|P|M|S|" & Cline1
                        End If
                        If Val(P_PageNo) > 0 Then
                            contdTxt = "Page " & Val(Blineout)
                            If Val(Blineout) < Val(P_ToPage) Then
                                contdTxt = contdTxt & "  Contd..."
                            End If
                            Contdheight = Len(contdTxt) + 5
                            contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                            Cline1 = Cline1 & "|P|M|S|" & contdTxt
                            If Val(ContDText) = 0 Then
                                ContDText = 5
                                Totpagenumline = Val(Totpagenumline) - 1
                            End If
                        End If
                        Cline1 = Cline1 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(Blineout) >= Val(P_FromPage) And Val(Blineout) <= Val(P_ToPage) Then
                            If PrnBuffer2 = "" Then
                                PrnBuffer2 = Cline1
                            Else
                                PrnBuffer2 = PrnBuffer2 & "|P|M|S|" & Cline1
                            End If
                        End If
                        Cline1 = ""
                        Totlinpr = 0
                        Blineout = Val(Blineout) + 1
                        If Val(TmpToPage) = 0 Then
                            P_ToPage = Val(Blineout) + 1
                        End If
                    End If
                End If
                ' With horizontal lines a dash rule follows each row, unless that row just closed
                ' a page and left Totlinpr at 0.
                If Val(P_Hline) > 0 And Val(Totlinpr) > 0 Then
                    If Cline1 = "" Then
                        Cline1 = prntglnmwcol
                    Else
                        Cline1 = Cline1 & "|P|M|S|" & prntglnmwcol
                    End If
                    Totlinpr = Totlinpr + 1
                    If Val(Totlinpr) = Val(Totpagenumline) Then
                        Cline1 = Cline & "|P|M|S|" & Cline1
                        If dupColtxt <> "" Then Cline1 = dupColtxt & "|P|M|S|" & Cline1
                        If Val(ContDText) > 0 Then
                            contdTxt = "Contd..."
                            Contdheight = Len(contdTxt) + 5
                            contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                            Cline1 = contdTxt & "|P|M|S|" & Cline1
                        End If
                        If Val(P_PageNo) > 0 Then
                            contdTxt = "Page " & Val(Blineout)
                            If Val(Blineout) < Val(P_ToPage) Then
                                contdTxt = contdTxt & "  Contd..."
                            End If
                            Contdheight = Len(contdTxt) + 5
                            contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                            Cline1 = Cline1 & "|P|M|S|" & contdTxt
                            If Val(ContDText) = 0 Then
                                ContDText = 5
                                Totpagenumline = Val(Totpagenumline) - 1
                            End If
                        End If
                        Cline1 = Cline1 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(Blineout) >= Val(P_FromPage) And Val(Blineout) <= Val(P_ToPage) Then
                            If PrnBuffer2 = "" Then
                                PrnBuffer2 = Cline1
                            Else
                                PrnBuffer2 = PrnBuffer2 & "|P|M|S|" & Cline1
                            End If
                        End If
                        Cline1 = ""
                        Totlinpr = 0
                        Blineout = Val(Blineout) + 1
                        If Val(TmpToPage) = 0 Then
                            P_ToPage = Val(Blineout) + 1
                        End If
                    End If
                End If
                'Lastrowtotal of lines
                If Val(P_LineSpacing) > 0 And Val(Totlinpr) > 0 Then
                    'for remaining lines in the page
                    If Val(P_VLine) > 0 Then
                        'concatinate each extra after lastrow
                        ClineOut = ""
                        ' With vertical lines the spacing lines are rebuilt from Bline, so the
                        ' bars carry on through the gaps.
                        Rowcount = 0
                        Do Until Rowcount >= Val(P_LineSpacing)
                            If ClineOut = "" Then
                                ClineOut = Bline
                            Else
                                ClineOut = ClineOut & "|P|M|S|" & Bline
                            End If
                            Rowcount = Rowcount + 1
                        Loop
                        If ClineOut <> "" Then
                            Cline1 = Cline1 & "|P|M|S|" & ClineOut
                        End If
                    Else
                        If ClineOut <> "" Then
                            Cline1 = Cline1 & "|P|M|S|" & ClineOut
                        End If
                    End If
                    ' Spacing adds several lines at once, so the test below uses >= and a page can
                    ' run past its capacity. With a capacity of 55, 54 lines used and spacing of
                    ' 2, the count reaches 56 and the page closes one line over.
                    Totlinpr = Totlinpr + Val(P_LineSpacing)

                    If Val(Totlinpr) >= Val(Totpagenumline) Then
                        Cline1 = Cline & "|P|M|S|" & Cline1
                        If dupColtxt <> "" Then Cline1 = dupColtxt & "|P|M|S|" & Cline1
                        If Val(ContDText) > 0 Then
                            contdTxt = "Contd..."
                            Contdheight = Len(contdTxt) + 5
                            contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                            Cline1 = contdTxt & "|P|M|S|" & Cline1
                        End If
                        If Val(P_PageNo) > 0 Then
                            contdTxt = "Page " & Val(Blineout)
                            If Val(Blineout) < Val(P_ToPage) Then
                                contdTxt = contdTxt & "  Contd..."
                            End If
                            Contdheight = Len(contdTxt) + 5
                            contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                            Cline1 = Cline1 & "|P|M|S|" & contdTxt
                            If Val(ContDText) = 0 Then
                                ContDText = 5
                                Totpagenumline = Val(Totpagenumline) - 1
                            End If
                        End If
                        Cline1 = Cline1 & "|P|M|S|" & Space(10) & "|P|M|S|" & Space(10)
                        If Val(Blineout) >= Val(P_FromPage) And Val(Blineout) <= Val(P_ToPage) Then
                            If PrnBuffer2 = "" Then
                                PrnBuffer2 = Cline1
                            Else
                                PrnBuffer2 = PrnBuffer2 & "|P|M|S|" & Cline1
                            End If
                        End If
                        Cline1 = ""
                        Totlinpr = 0
                        Blineout = Val(Blineout) + 1
                        If Val(TmpToPage) = 0 Then
                            P_ToPage = Val(Blineout) + 1
                        End If
                    End If
                End If
            Next
            '*****end of  all remaining records
            If Val(Totlinpr) > 0 Then
                ' At the end of a band the last page gets a closing rule of HeaderSize or of full
                ' line width and is then assembled like any other page.
                If titleTAb = 1 Then
                    Cline1 = Cline1 & "|P|M|S|" & New String("-", Val(spcfortitle))
                Else
                    Cline1 = Cline1 & "|P|M|S|" & New String("-", Val(Linesizeperpage))
                End If
                Cline1 = Cline & "|P|M|S|" & Cline1
                If dupColtxt <> "" Then Cline1 = dupColtxt & "|P|M|S|" & Cline1
                If Val(ContDText) > 0 Then
                    contdTxt = "Contd..."
                    Contdheight = Len(contdTxt) + 5
                    contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                    Cline1 = contdTxt & "|P|M|S|" & Cline1
                End If
                If Val(P_PageNo) > 0 Then
                    ' The last band's final label omits Contd..., while earlier bands keep it as
                    ' long as the page is below P_ToPage.
                    contdTxt = "Page " & Val(Blineout)
                    If Val(Blineout) < Val(P_ToPage) Then
                        If header1col = UBound(Btxt) Then
                            contdTxt = contdTxt
                        Else
                            contdTxt = contdTxt & "  Contd..."
                        End If
                    Else
                        contdTxt = contdTxt
                    End If
                    Contdheight = Len(contdTxt) + 5
                    contdTxt = Space(Val(Linesizeperpage) - Val(Contdheight)) & contdTxt
                    Cline1 = Cline1 & "|P|M|S|" & contdTxt
                    If Val(ContDText) = 0 Then
                        ContDText = 5
                        Totpagenumline = Val(Totpagenumline) - 1
                    End If

                End If
                'For D2s in last page so print loop starts from 
                If header1col < UBound(Btxt) Then
                    ' For every band but the last, ten-space lines pad the final page up to the
                    ' body capacity. With a capacity of 55 and 20 lines used, 35 are added.
                    If Val(Totpagenumline) > Val(Totlinpr) Then

                        RowcountNo = Val(Totpagenumline) - Val(Totlinpr)

                        j = 0
                        Do Until j >= Val(RowcountNo)
                            Cline1 = Cline1 & "|P|M|S|" & (Space(10))
                            j = j + 1

                        Loop
                    End If
                End If
                Cline1 = Cline1 & "|P|M|S|" & Space(10)

                ' The page number is not advanced here, because the next band's start does that.
                If Val(Blineout) >= Val(P_FromPage) And Val(Blineout) <= Val(P_ToPage) Then
                    If PrnBuffer2 = "" Then
                        PrnBuffer2 = Cline1
                    Else
                        PrnBuffer2 = PrnBuffer2 & "|P|M|S|" & Cline1
                    End If
                End If
                Cline1 = ""
                Totlinpr = 0
            End If
        Next
        '**********End of all  record of final screen**********

        SK_PrintTextPages = PrnBuffer2
        ' Stops normal flow from running into the error handler below.
        Exit Function

Err_Print_Grid: '****ERROR HANDLING BY GOTO METHOD
        ' Shows the error text, then resumes at the statement after the one that failed.
        MsgBox(Err.Description)
        Resume Next
    End Function
End Class
