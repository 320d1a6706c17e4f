' Turns a DataGridView into a Crystal Reports preview. The grid is rendered as fixed-width text
' lines, stored one record per grid row in the GridData table, and then read back through ADODB as
' the report's data source. Cell colours in row 0 act as markers: red columns are the ones
' printed, and a magenta column prints on a second line inside the slot of the printed column
' before it. A blue cell in column 0 turns that row into a dashed separator, and yellow cells come
' out bold. Columns are first split into groups that fit the page width, and each group repeats
' all rows under its own header line. GridData is emptied, filled and closed on the OleDb
' connection before the ADODB pass opens it for the report.
Imports ADODB
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Partial Module ModPrintDailogDataGridView

    ''' <summary>
    ''' Each Long flag counts as on when it is nonzero. A P_Font of 0 falls back to size 8.
    ''' P_Orientation 2 gives a landscape page, the wider 210-unit group limit and 120-dash
    ''' separators. P_Orientation 1 gives 80 dashes, and any other value gives 50 dashes on a
    ''' portrait page. P_RptName is a report file name resolved against the startup folder.
    ''' </summary>
    Public Sub RG_FormattedGridPrintPreview_Net(ByVal P_RptName As String, ByVal P_Tgt As DataGridView, ByVal P_ReportTitle As String, Optional ByVal P_CompanyHeader As Long = False, Optional ByVal P_ReportHeader As Long = False, Optional ByVal P_PageFooter As Long = False, Optional ByVal P_NoofPages As Long = False, Optional ByVal P_ReportDateTime As Long = False, Optional ByVal P_ReportDatetimeLocation As String = "", Optional ByVal P_Font As Long = False, Optional ByVal P_Orientation As Long = 0)
        ' A failing statement is skipped and the next one runs. A missing column, report file or
        ' text object therefore does not stop the preview, and later steps work with whatever
        ' values were left.
        On Error Resume Next
        Dim FormatCellFontSize, FormatCellLen, FormatGridWidth, TempPrintString, PrintStart, FormatColumnLen, ColumnVal, NewPrintString, ArrPrintString, strPrintString As Object
        Dim i, x, r As Integer
        ' Delete GridData From the Memtable
        Dim FormatColName, FormatColVal, PrintRowNo, PrintFinalString, PrintStartCol, PrintDotsString, PrintPart, TotalWidth, DotsString, PrintEndCol As Object
        Dim CurrentDotsString As String
        Dim PrintTotalWidth, FormatTotalWidth, FormatCellFixedSpace, PrintString, PrintRowString, CellLen, MP, aa, bb, cc As Object
        Dim GridWidth As Long
        Dim Ss, SQLcmd As String
        Dim GridData As New DataTable
        Dim CN As New OleDb.OleDbConnection
        ' GridData is emptied first, so the report shows only the rows written by this call.
        pmsOpenConnection(CN)
        Ss = "Delete * from GridData"
        Dim cmd As OleDbCommand = New OleDbCommand(Ss, CN)
        ' clear table
        cmd.ExecuteNonQuery()
        ' Extra pixels added to every column width before any sizing. Font 10 gives (10-8)*100 =
        ' 200, font 14 gives (14-8)*120 = 720, and any size up to 8 adds nothing.
        If P_Font > 8 Then
            If P_Font > 12 Then
                GridWidth = (P_Font - 8) * 120
            Else
                GridWidth = (P_Font - 8) * 100
            End If
        Else
            GridWidth = 0
        End If

        ' False converts to 0, so an omitted font makes 8 the size used in the column-group
        ' divisor.
        If P_Font = CLng(False) Then
            FormatCellFontSize = 8
        Else
            FormatCellFontSize = P_Font
        End If
        ' Width budget, in the units computed below, for one column group.
        FormatGridWidth = 120
        If P_Orientation = 2 Then
            FormatGridWidth = 210
        End If
        FormatCellLen = Val(FormatGridWidth) * 100.0# / Val(FormatCellFontSize)
        FormatCellLen = Fix(Val(FormatCellLen))
        ' Format cells
        PrintRowNo = P_Tgt.CurrentRow.Index
        FormatColVal = P_Tgt.SelectedRows.Count
        FormatColName = 0
        PrintFinalString = P_Tgt.SelectedColumns.Count
        PrintStartCol = 0
        If Val(PrintRowNo) = Val(FormatColVal) Then
            PrintRowNo = 0
        End If
        FormatColVal = P_Tgt.Rows.Count
        If Val(FormatColName) = Val(PrintFinalString) Then
            FormatColName = 0
        End If
        ' FormatColName stays 0 in both branches above, so the column scans always run from 0 to
        ' Columns.Count - 1, whatever is selected.
        PrintFinalString = P_Tgt.Columns.Count - 1

        ' Mode 5 means at least one column has a red cell in row 0, and only red-marked columns
        ' print.
        For i = FormatColName To PrintFinalString
            If P_Tgt.Item(i, 0).Style.BackColor = Color.Red Then
                PrintStartCol = 5
                Exit For
            End If
        Next

        ' With no red marker, the first iteration sets mode 6, where every column wider than 0
        ' prints, and the loop exits at once. The mode stays 0 only when the grid has no columns.
        If PrintStartCol = 0 Then
            For i = FormatColName To PrintFinalString
                If P_Tgt.Item(i, 0).Style.BackColor = Color.Red Then
                    PrintStartCol = 5
                Else
                    PrintStartCol = 6
                End If
                Exit For
            Next
        End If

        ' Splits printable columns into page-width groups. At font 8, three columns of 5600, 5600
        ' and 2240 pixels count 50, 50 and 20 units. That reaches exactly 120 on the third column,
        ' so the group is "0-2" and the next group starts at 3.
        TotalWidth = 0
        For i = FormatColName To PrintFinalString
            If P_Tgt.Item(i, 0).Style.BackColor = Color.Red Or (P_Tgt.Columns(i).Width > 0 And PrintStartCol = 6) Then
                FormatCellFixedSpace = P_Tgt.Columns(i).Width + GridWidth
                If FormatCellFixedSpace <= -1 Then
                    FormatCellFixedSpace = 100
                End If
                ' Units are (Width + GridWidth) / (font size * 14), truncated. At size 8 a
                ' 1120-pixel column counts 10 units and a 100-pixel column counts 0.
                FormatTotalWidth = FormatCellFixedSpace / (FormatCellFontSize * 14)
                FormatTotalWidth = Fix(Val(FormatTotalWidth))
                TotalWidth = Val(TotalWidth) + Val(FormatTotalWidth)
                If Val(TotalWidth) = Val(FormatGridWidth) Then
                    PrintEndCol = i
                    PrintDotsString = Val(PrintStart) & "-" & Val(PrintEndCol)
                    PrintStart = i + 1
                    TotalWidth = 0
                    PrintPart = 0
                    If PrintString = "" Then
                        PrintString = PrintDotsString
                    Else
                        PrintString = PrintString & "," & PrintDotsString
                    End If
                Else
                    ' On overflow the current column opens the next group. With widths counting
                    ' 50, 50 and 30 units, the third column pushes the total to 130, so "0-1"
                    ' closes, the next group starts at 2 and the running total restarts at 30.
                    If Val(TotalWidth) > Val(FormatGridWidth) Then
                        PrintEndCol = i - 1
                        PrintDotsString = Val(PrintStart) & "-" & Val(PrintEndCol)
                        PrintStart = i
                        TotalWidth = Val(FormatTotalWidth)
                        PrintPart = 0
                        If PrintString = "" Then
                            PrintString = PrintDotsString
                        Else
                            PrintString = PrintString & "," & PrintDotsString
                        End If
                    End If
                End If
            End If
            PrintPart = PrintPart + 1
        Next i
        ' After the loop i is one past the last column, so the final group closes on the last
        ' column, unless every column already belongs to a group.
        PrintEndCol = i - 1
        PrintDotsString = Val(PrintStart) & "-" & Val(PrintEndCol)
        TotalWidth = 0
        PrintPart = 0
        If Val(PrintStart) <= Val(PrintEndCol) Or PrintString = "" Then
            If PrintString = "" Then
                PrintString = PrintDotsString
            Else
                PrintString = PrintString & "," & PrintDotsString
            End If
        End If
        ' PrintString is a comma list of start-end column indexes, such as "0-2,3-5". Each pair is
        ' rendered in full, header and every row, before the next pair.
        ArrPrintString = Split(PrintString, ",")
        For r = LBound(ArrPrintString) To UBound(ArrPrintString)
            NewPrintString = Split(ArrPrintString(r), "-")
            FormatColName = Val(NewPrintString(0))
            PrintFinalString = Val(NewPrintString(1))
            DotsString = ""
            strPrintString = ""
            For i = FormatColName To PrintFinalString
                If P_Tgt.Item(i, 0).Style.BackColor = Color.Red Or (P_Tgt.Columns(i).Width > 0 And PrintStartCol = 6) Then
                    FormatCellFixedSpace = GridWidth + P_Tgt.Columns(i).Width
                    If FormatCellFixedSpace <= -1 Then
                        FormatCellFixedSpace = 100
                    End If
                    ' Character width of a column is (Width + GridWidth) / 10, truncated, so a
                    ' 100-pixel column at size 8 gets 10 characters. This is a different divisor
                    ' from the one used for grouping.
                    FormatTotalWidth = FormatCellFixedSpace / 10
                    FormatTotalWidth = Fix(Val(FormatTotalWidth))
                    ColumnVal = LTrim(RTrim(P_Tgt.Columns(i).HeaderText))

                    FormatColumnLen = Len(Trim(ColumnVal))
                    ' Every piece comes out exactly the column's character width. For
                    ' right-aligned columns, "Amount" in 10 characters becomes 3 spaces, "Amount"
                    ' and 1 space, and an over-long header is cut to width-2 with a space on each
                    ' side. For other alignments, text is padded on the right or cut to width-1
                    ' plus a space.
                    If P_Tgt.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                        If FormatColumnLen >= FormatTotalWidth Then
                            NewPrintString = Space(1) & Left(ColumnVal, FormatTotalWidth - 2) & Space(1)
                        Else
                            NewPrintString = Space((FormatTotalWidth - FormatColumnLen) - 1) & ColumnVal & Space(1)
                        End If
                    Else
                        If FormatColumnLen >= FormatTotalWidth Then
                            NewPrintString = Left(ColumnVal, FormatTotalWidth - 1) & Space(1)
                        Else
                            NewPrintString = ColumnVal & Space(FormatTotalWidth - FormatColumnLen)
                        End If
                    End If
                    If strPrintString = "" Then
                        strPrintString = NewPrintString
                    Else
                        strPrintString = strPrintString & NewPrintString
                    End If
                End If
            Next
            ' Each grid row from the start row onward becomes one GridData record for the current
            ' group. The record holds a separator, a formatted line, or a line followed by a
            ' second line.
            For i = PrintRowNo To FormatColVal - 1
                ' The test reads row i's column-0 cell, so each row takes its own branch: a
                ' separator when it is blue. Bold is decided below by each cell's own yellow.
                If P_Tgt.Item(0, i).Style.BackColor = Color.Blue Then
                    If P_Orientation = 1 Then
                        CurrentDotsString = New String("-"c, 80)
                    ElseIf P_Orientation = 2 Then
                        CurrentDotsString = New String("-"c, 120)
                    Else
                        CurrentDotsString = New String("-"c, 50)
                    End If
                    If DotsString = "" Then
                        DotsString = CurrentDotsString
                    Else
                        DotsString = DotsString & "<BR>" & CurrentDotsString
                    End If
                Else
                    PrintRowString = ""
                    CellLen = 0
                    NewPrintString = ""
                    PrintTotalWidth = 0
                    For x = FormatColName To PrintFinalString
                        FormatCellFixedSpace = GridWidth + P_Tgt.Columns(x).Width
                        If FormatCellFixedSpace <= -1 Then
                            FormatCellFixedSpace = 100
                        End If
                        FormatTotalWidth = FormatCellFixedSpace / 10
                        FormatTotalWidth = Fix(Val(FormatTotalWidth))
                        ' Yellow cells pass the same printable-column test as plain cells and are
                        ' wrapped in <b> tags. Plain cells get no tags.
                        If P_Tgt.Item(x, i).Style.BackColor = Color.Yellow Then
                            If PrintStartCol = 0 Then
                                ColumnVal = LTrim(RTrim(Convert.ToString(P_Tgt.Item(x, i).Value)))
                                FormatColumnLen = Len(Trim(ColumnVal))
                                If P_Tgt.Columns(x).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                                    If FormatColumnLen >= FormatTotalWidth Then
                                        TempPrintString = RG_FillSpace(1) & Left(ColumnVal, FormatTotalWidth - 2) & RG_FillSpace(1)
                                    Else
                                        TempPrintString = RG_FillSpace((FormatTotalWidth - FormatColumnLen) - 1) & ColumnVal & RG_FillSpace(1)
                                    End If
                                Else
                                    If FormatColumnLen >= FormatTotalWidth Then
                                        TempPrintString = Left(ColumnVal, FormatTotalWidth - 1) & RG_FillSpace(1)
                                    Else
                                        TempPrintString = ColumnVal & RG_FillSpace(FormatTotalWidth - FormatColumnLen)
                                    End If
                                End If
                                TempPrintString = "<b>" & TempPrintString & "</b>"
                                If PrintRowString = "" Then
                                    PrintRowString = TempPrintString
                                Else
                                    PrintRowString = PrintRowString & TempPrintString
                                End If
                                ' PrintTotalWidth keeps the character width of the last printed
                                ' cell. A magenta column that follows uses it as its slot width.
                                PrintTotalWidth = FormatTotalWidth
                            Else
                                If (PrintStartCol <> 0 And P_Tgt.Item(x, 0).Style.BackColor = Color.Red) Or (P_Tgt.Columns(x).Width > 0 And PrintStartCol = 6) Then
                                    ColumnVal = LTrim(RTrim(Convert.ToString(P_Tgt.Item(x, i).Value)))
                                    FormatColumnLen = Len(Trim(ColumnVal))
                                    If P_Tgt.Columns(x).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                                        If FormatColumnLen >= FormatTotalWidth Then
                                            TempPrintString = RG_FillSpace(1) & Left(ColumnVal, FormatTotalWidth - 2) & RG_FillSpace(1)
                                        Else
                                            TempPrintString = RG_FillSpace((FormatTotalWidth - FormatColumnLen) - 1) & ColumnVal & RG_FillSpace(1)
                                        End If
                                    Else
                                        If FormatColumnLen >= FormatTotalWidth Then
                                            TempPrintString = Left(ColumnVal, FormatTotalWidth - 1) & RG_FillSpace(1)
                                        Else
                                            TempPrintString = ColumnVal & RG_FillSpace(FormatTotalWidth - FormatColumnLen)
                                        End If
                                    End If
                                    TempPrintString = "<b>" & TempPrintString & "</b>"
                                    If PrintRowString = "" Then
                                        PrintRowString = TempPrintString
                                    Else
                                        PrintRowString = PrintRowString & TempPrintString
                                    End If
                                    PrintTotalWidth = FormatTotalWidth
                                End If
                            End If
                        Else
                            If P_Tgt.Item(x, 0).Style.BackColor = Color.Red Or (P_Tgt.Columns(x).Width > 0 And PrintStartCol = 6) Then
                                ColumnVal = LTrim(RTrim(Convert.ToString(P_Tgt.Item(x, i).Value)))
                                ' Replace shortens each pair of spaces to one. A run of three
                                ' spaces therefore becomes two, not one.
                                If InStr(ColumnVal, Space(2)) > 0 Then
                                    ColumnVal = Replace(ColumnVal, Space(2), Space(1))
                                End If
                                FormatColumnLen = Len(Trim(ColumnVal))
                                If P_Tgt.Columns(x).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight Then
                                    If FormatColumnLen >= FormatTotalWidth Then
                                        TempPrintString = RG_FillSpace(1) & Left(ColumnVal, FormatTotalWidth - 2) & RG_FillSpace(1)
                                    Else
                                        TempPrintString = RG_FillSpace((FormatTotalWidth - FormatColumnLen) - 1) & ColumnVal & RG_FillSpace(1)
                                    End If
                                Else
                                    If FormatColumnLen >= FormatTotalWidth Then
                                        TempPrintString = Left(ColumnVal, FormatTotalWidth - 1) & RG_FillSpace(1)
                                    Else
                                        TempPrintString = ColumnVal & RG_FillSpace(FormatTotalWidth - FormatColumnLen)
                                    End If
                                End If
                                If PrintRowString = "" Then
                                    PrintRowString = TempPrintString
                                Else
                                    PrintRowString = PrintRowString & TempPrintString
                                End If
                                PrintTotalWidth = FormatTotalWidth
                            ElseIf P_Tgt.Item(x, 0).Style.BackColor = Color.Magenta Then
                                If PrintStartCol > 0 Then
                                    MP = PrintTotalWidth
                                    ColumnVal = LTrim(RTrim(Convert.ToString(P_Tgt.Item(x, i).Value)))
                                    FormatColumnLen = Len(Trim(ColumnVal))
                                    ' When MP is 0 the value is kept whole. Otherwise only a value
                                    ' longer than MP is cut, to MP-1 characters plus
                                    ' a space. A value of exactly MP characters fills the slot
                                    ' with no trailing space.
                                    If MP <= 0 Then
                                        TempPrintString = ColumnVal
                                    ElseIf FormatColumnLen > MP Then
                                        TempPrintString = Left(ColumnVal, MP - 1) & RG_FillSpace(1)
                                    Else
                                        TempPrintString = ColumnVal & RG_FillSpace(MP - FormatColumnLen)
                                    End If
                                    ' Overwrites the last MP characters of the second line, the
                                    ' blanks reserved by the preceding red column. For a
                                    ' 15-character red slot followed by "Note text", the line
                                    ' holds 15 spaces, Left keeps 15-15 = 0 characters, and the
                                    ' result is "Note text" plus 6 spaces.
                                    If NewPrintString = "" Then
                                        NewPrintString = TempPrintString
                                    Else
                                        aa = Len(NewPrintString)
                                        bb = aa - MP
                                        cc = Left(NewPrintString, bb)
                                        NewPrintString = cc & TempPrintString
                                    End If
                                    ' CellLen works as a flag: any positive value means this row
                                    ' has a second line to emit.
                                    CellLen = 5
                                End If
                            End If
                            ' Red columns reserve their width as blanks on the second line. This
                            ' keeps magenta values aligned under the main line's columns.
                            If PrintStartCol > 0 And P_Tgt.Item(x, 0).Style.BackColor = Color.Red Then
                                If NewPrintString = "" Then
                                    NewPrintString = RG_FillSpace(FormatTotalWidth)
                                Else
                                    NewPrintString = NewPrintString & RG_FillSpace(FormatTotalWidth)
                                End If
                            End If
                        End If
                    Next x
                    ' DotsString is cleared after each insert, so here it holds only this row. The
                    ' main line comes first and the optional second line follows after <BR>.
                    If DotsString = "" Then
                        DotsString = PrintRowString
                    Else
                        DotsString = DotsString & "<BR>" & PrintRowString
                    End If
                    If Val(CellLen) > 0 And PrintStartCol > 0 Then
                        If DotsString = "" Then
                            DotsString = NewPrintString
                        Else
                            DotsString = DotsString & "<BR>" & NewPrintString
                        End If
                    End If
                End If

                ' Each option becomes 0 or 1 for the GridData columns, 1 whenever its parameter is
                ' nonzero.
                Dim F1, F2, F3, F4, F5 As Integer
                If P_CompanyHeader = CInt(False) Then
                    F1 = 0
                Else
                    F1 = 1
                End If
                If P_ReportHeader = CInt(False) Then
                    F2 = 0
                Else
                    F2 = 1
                End If
                If P_PageFooter = CInt(False) Then
                    F3 = 0
                Else
                    F3 = 1
                End If

                If P_ReportDateTime = CInt(False) Then
                    F4 = 0
                Else
                    F4 = 1
                End If

                If P_NoofPages = CInt(False) Then
                    F5 = 0
                Else
                    F5 = 1
                End If
                Dim ReportDatetimeLocation As String
                If LTrim(RTrim(P_ReportDatetimeLocation)) <> "" Then
                    ReportDatetimeLocation = P_ReportDatetimeLocation
                Else
                    ReportDatetimeLocation = ""
                End If
                ' OleDb binds ? placeholders by position, not by the @ names. The AddWithValue
                ' calls must stay in the same order as the column list.
                SQLcmd = "insert into GridData(Sno,Griddata,Header,CompanyHeader,ReportHeader,PageFooter, Noofpages,ReportdatetimeLocation) values(?,?,?,?,?,?,?,?)"
                cmd = New OleDbCommand(SQLcmd, CN)
                ' Sno is the grid row index. It therefore repeats once per column group, and
                ' records of different groups share the same numbers.
                cmd.Parameters.AddWithValue("@Sno", Val(i))
                cmd.Parameters.AddWithValue("@Griddata", CStr(DotsString))
                cmd.Parameters.AddWithValue("@Header", CStr(strPrintString))
                cmd.Parameters.AddWithValue("@CompanyHeader", F1)
                cmd.Parameters.AddWithValue("@ReportHeader", F2)
                cmd.Parameters.AddWithValue("@PageFooter", F3)
                cmd.Parameters.AddWithValue("@Noofpages", F5)
                ' A space is always prepended, so an empty location is stored as a single space.
                cmd.Parameters.AddWithValue("@ReportdatetimeLocation", " " & ReportDatetimeLocation)
                cmd.ExecuteNonQuery()
                DotsString = ""
            Next i
        Next r
        ' The OleDb connection is closed before ADODB reopens GridData, so the report reads the
        ' finished table.
        CN.Close()
        CN.Dispose()

        Dim Fsql, FQuery() As String
        Dim NewQuery() As Recordset
        Dim CntArrValue As Integer
        Dim CN1 As New ADODB.Connection
        CN1.ConnectionString = pmsConnectionString
        CN1.Open()
        Dim DGDATA, RPHEADER As String
        DGDATA = String.Empty
        RPHEADER = String.Empty

        DGDATA = "Select * From GridData"
        RPHEADER = "Select * FROM company"
        Fsql = ""
        ' The two queries are joined with "::" and split again, giving recordset 0 for GridData
        ' and recordset 1 for company.
        Fsql = DGDATA & "::" & RPHEADER
        FQuery = Split(Fsql, "::")
        CntArrValue = UBound(FQuery)
        ReDim NewQuery(CntArrValue)
        For i = LBound(FQuery) To UBound(FQuery)
            NewQuery(i) = New ADODB.Recordset
            NewQuery(i).Open(FQuery(i), CN1, CursorTypeEnum.adOpenStatic)
        Next
        '///////////////////////////////////
        Dim FPath As String
        ' The report file is looked up beside the executable under the name passed in.
        FPath = Application.StartupPath & "\" & P_RptName
        Dim CR As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        CR.FileName = FPath

        Dim p As TextObject
        ' The title goes into the report's text object named Text6, which the report file must
        ' contain.
        p = CR.ReportDefinition.ReportObjects.Item("Text6")
        p.Text = P_ReportTitle
        ' Report table i receives recordset i. The report's tables must therefore be GridData
        ' first and company second, with no more than two.
        For i = 0 To CR.Database.Tables.Count - 1
            CR.Database.Tables(i).SetDataSource(NewQuery(i))
        Next
        ' Verification and refresh run after every table is bound, so the report reads the new
        ' recordsets.
        CR.VerifyDatabase() 'SRC TO DRIVER
        CR.Refresh()
        Dim FRM As New Sk_FrmReport
        With FRM
            If P_Orientation = 2 Then
                CR.PrintOptions.PaperOrientation = PaperOrientation.Landscape
            Else
                CR.PrintOptions.PaperOrientation = PaperOrientation.Portrait
            End If
            .Sk_CViewer.ReportSource = CR
            .Sk_CViewer.Zoom(100)
            ' ShowDialog blocks until the viewer closes. Only then are the report, the recordsets
            ' and the connection released, because the viewer still reads them while it is shown.
            .ShowDialog()
        End With
        CR.Close()
        CR.Dispose()
        For i = LBound(NewQuery) To UBound(NewQuery)
            NewQuery(i).Close()
        Next
        CN1.Close()
        '///////////////////////////////////
    End Sub


    ' The dialog's RG_FillSpace, for the formatted preview above.
    Function RG_FillSpace(ByVal sp As Integer) As String
        Return pmsFrmPrintDialogDataGridView.RG_FillSpace(sp)
    End Function

End Module
