' Stand-in for Microsoft Excel's automation objects (Microsoft.Office.Interop.Excel and the
' "Excel.Application" ProgId that CreateObject starts): only the members the program and its sheet
' writers call. The workbook files are really read and written, through NPOI (.xlsx/.xlsm and .xls).
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel

Namespace Global.Microsoft.Office.Interop.Excel

    ''' <summary>Excel itself. CreateObject("Excel.Application") finds it by its ProgId.</summary>
    <ComVisible(True), ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly _workbooks As Workbooks

        Public Sub New()
            _workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return _workbooks
            End Get
        End Property

        ''' <summary>
        ''' These settings are only stored and nothing here reads them, so Visible shows no window
        ''' and DisplayAlerts, EnableEvents and ScreenUpdating change nothing, unlike Excel.
        ''' </summary>
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property AskToUpdateLinks As Boolean = True
        Public Property AutomationSecurity As Object = 1
        Public Property ScreenUpdating As Boolean = True

        ''' <summary>There is no window; 0 stands for its handle.</summary>
        Public ReadOnly Property Hwnd As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return _workbooks.Active
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return If(ActiveWorkbook Is Nothing, Nothing, ActiveWorkbook.Worksheets)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return If(ActiveWorkbook Is Nothing, Nothing, ActiveWorkbook.ActiveSheet)
            End Get
        End Property

        ''' <summary>Closes every open workbook without saving, as Excel does with DisplayAlerts off.</summary>
        Public Sub Quit()
            _workbooks.Close()
        End Sub
    End Class

    Public Class Workbooks
        Implements IEnumerable
        Private ReadOnly _app As Application
        Private ReadOnly _list As New List(Of Workbook)

        Friend Sub New(app As Application)
            _app = app
        End Sub

        Friend ReadOnly Property Active As Workbook
            Get
                Return If(_list.Count = 0, Nothing, _list(_list.Count - 1))
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        ''' <summary>By 1-based position or by file name.</summary>
        Default Public ReadOnly Property Item(index As Object) As Workbook
            Get
                If TypeOf index Is String Then
                    ' A missing name throws InvalidOperationException from First, and a bad
                    ' position ArgumentOutOfRangeException, where Excel raises a COMException
                    ' (Subscript out of range).
                    Return _list.First(Function(w) String.Equals(w.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                End If
                Return _list(CInt(index) - 1)
            End Get
        End Property

        ''' <summary>Reads the whole file into memory; the file itself is not held open.</summary>
        Public Function Open(Filename As String, Optional UpdateLinks As Object = Nothing, Optional [ReadOnly] As Object = Nothing,
                             Optional Format As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing,
                             Optional IgnoreReadOnlyRecommended As Object = Nothing, Optional Origin As Object = Nothing, Optional Delimiter As Object = Nothing,
                             Optional Editable As Object = Nothing, Optional Notify As Object = Nothing, Optional Converter As Object = Nothing,
                             Optional AddToMru As Object = Nothing, Optional Local As Object = Nothing, Optional CorruptLoad As Object = Nothing) As Workbook
            ' Every optional argument is ignored, so ReadOnly, Password and UpdateLinks have no
            ' effect, whereas Excel applies them.
            Dim path As String = ExcelFiles.LocalPath(Filename)
            Dim wb As New Workbook(_app, ExcelFiles.Load(path), System.IO.Path.GetFullPath(path))
            _list.Add(wb)
            Return wb
        End Function

        ''' <summary>A new workbook with one sheet, "Sheet1"; SaveAs picks the file format.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            ' Template is ignored; Excel would base the new workbook on it.
            Dim book As IWorkbook = New XSSFWorkbook()
            book.CreateSheet("Sheet1")
            Dim wb As New Workbook(_app, book, "")
            _list.Add(wb)
            Return wb
        End Function

        Public Sub Close()
            _list.Clear()
        End Sub

        Friend Sub Remove(wb As Workbook)
            _list.Remove(wb)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly _app As Application
        Private _book As IWorkbook
        Private _fullName As String
        Private ReadOnly _sheets As Sheets

        Friend Sub New(app As Application, book As IWorkbook, fullName As String)
            _app = app
            _book = book
            _fullName = fullName
            _sheets = New Sheets(Me)
        End Sub

        Friend ReadOnly Property Book As IWorkbook
            Get
                Return _book
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property FullName As String
            Get
                Return _fullName
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                ' Every unsaved workbook is named Book1 here, while Excel numbers them Book1,
                ' Book2 and so on.
                Return If(_fullName = "", "Book1", Path.GetFileName(_fullName))
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return _sheets
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return _sheets
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return New Worksheet(Me, _book.GetSheetAt(_book.ActiveSheetIndex))
            End Get
        End Property

        Public Sub Save()
            ExcelFiles.Store(_book, _fullName)
        End Sub

        ''' <summary>FileFormat 56 (xlExcel8) or an .xls name gives the old binary format.</summary>
        Public Sub SaveAs(Filename As Object, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing,
                          Optional CreateBackup As Object = Nothing, Optional AccessMode As Object = Nothing,
                          Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing)
            Dim path As String = ExcelFiles.LocalPath(CStr(Filename))
            Dim wantXls As Boolean = (FileFormat IsNot Nothing AndAlso Val(FileFormat) = 56) OrElse
                                     System.IO.Path.GetExtension(path).Equals(".xls", StringComparison.OrdinalIgnoreCase)
            ' Switching between .xls and .xlsx keeps only values, so formulas become their results
            ' and formatting is lost, where Excel converts the whole workbook; any FileFormat
            ' other than 56 is ignored, the extension alone deciding, where Excel would write CSV
            ' or another type, and Password and the other options do nothing.
            If wantXls AndAlso TypeOf _book Is XSSFWorkbook Then
                _book = ExcelFiles.CopyValues(_book, New HSSFWorkbook())
            ElseIf Not wantXls AndAlso TypeOf _book Is HSSFWorkbook Then
                _book = ExcelFiles.CopyValues(_book, New XSSFWorkbook())
            End If
            _fullName = System.IO.Path.GetFullPath(path)
            ExcelFiles.Store(_book, _fullName)
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then
                If Filename IsNot Nothing AndAlso CStr(Filename) <> "" Then SaveAs(Filename) Else Save()
            End If
            _app.Workbooks.Remove(Me)
        End Sub
    End Class

    Public Class Sheets
        Implements IEnumerable
        Private ReadOnly _wb As Workbook

        Friend Sub New(wb As Workbook)
            _wb = wb
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _wb.Book.NumberOfSheets
            End Get
        End Property

        ''' <summary>By 1-based position or by sheet name (any case).</summary>
        Default Public ReadOnly Property Item(index As Object) As Worksheet
            Get
                Dim book As IWorkbook = _wb.Book
                If TypeOf index Is String Then
                    For i As Integer = 0 To book.NumberOfSheets - 1
                        If String.Equals(book.GetSheetName(i), CStr(index), StringComparison.OrdinalIgnoreCase) Then
                            Return New Worksheet(_wb, book.GetSheetAt(i))
                        End If
                    Next
                    Throw New COMException("Subscript out of range: no sheet named " & CStr(index) & ".")
                End If
                Dim pos As Integer = CInt(index)
                If pos < 1 OrElse pos > book.NumberOfSheets Then Throw New COMException("Subscript out of range: sheet " & pos & ".")
                Return New Worksheet(_wb, book.GetSheetAt(pos - 1))
            End Get
        End Property

        ''' <summary>A new sheet "SheetN", before or after the given one, else before the active one.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing,
                            Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Worksheet
            ' Count and Type are ignored, so one worksheet is always added, where Excel adds Count
            ' sheets of the given Type.
            Dim book As IWorkbook = _wb.Book
            Dim n As Integer = book.NumberOfSheets + 1
            Do While book.GetSheetIndex("Sheet" & n) >= 0
                n += 1
            Loop
            Dim sheet As ISheet = book.CreateSheet("Sheet" & n)
            Dim pos As Integer
            If TypeOf After Is Worksheet Then
                pos = book.GetSheetIndex(DirectCast(After, Worksheet).Name) + 1
            ElseIf TypeOf Before Is Worksheet Then
                pos = book.GetSheetIndex(DirectCast(Before, Worksheet).Name)
            Else
                pos = book.ActiveSheetIndex
            End If
            book.SetSheetOrder(sheet.SheetName, pos)
            book.SetActiveSheet(pos)
            Return New Worksheet(_wb, sheet)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim all As New List(Of Worksheet)
            For i As Integer = 1 To Count
                all.Add(Item(i))
            Next
            Return all.GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Private ReadOnly _wb As Workbook
        Private ReadOnly _sheet As ISheet

        Friend Sub New(wb As Workbook, sheet As ISheet)
            _wb = wb
            _sheet = sheet
        End Sub

        Friend ReadOnly Property Sheet As ISheet
            Get
                Return _sheet
            End Get
        End Property

        Public Property Name As String
            Get
                Return _sheet.SheetName
            End Get
            Set(value As String)
                _wb.Book.SetSheetName(_wb.Book.GetSheetIndex(_sheet), value)
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return _wb.Book.GetSheetIndex(_sheet) + 1
            End Get
        End Property

        Public ReadOnly Property Parent As Workbook
            Get
                Return _wb
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                ' The .xlsx grid size is used for .xls workbooks too, where Excel's grid there is
                ' 65536 rows by 256 columns.
                Return New Range(_sheet, 1, 1, 1048576, 16384)
            End Get
        End Property

        ''' <summary>"A1", "A1:D9", or two corner cells.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim first As Range = If(TypeOf Cell1 Is Range, DirectCast(Cell1, Range), ExcelFiles.ParseRange(_sheet, CStr(Cell1)))
                If Cell2 Is Nothing Then Return first
                Dim last As Range = If(TypeOf Cell2 Is Range, DirectCast(Cell2, Range), ExcelFiles.ParseRange(_sheet, CStr(Cell2)))
                Return New Range(_sheet, first.Row, first.Column, last.Row + last.Rows.Count - 1, last.Column + last.Columns.Count - 1)
            End Get
        End Property

        ''' <summary>From the first to the last written cell; A1 alone on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Dim r1 As Integer = Integer.MaxValue, c1 As Integer = Integer.MaxValue, r2 As Integer = 0, c2 As Integer = 0
                For Each row As IRow In _sheet
                    If row.LastCellNum > 0 Then
                        r1 = Math.Min(r1, row.RowNum + 1) : r2 = Math.Max(r2, row.RowNum + 1)
                        c1 = Math.Min(c1, row.FirstCellNum + 1) : c2 = Math.Max(c2, CInt(row.LastCellNum))
                    End If
                Next
                If r2 = 0 Then Return New Range(_sheet, 1, 1, 1, 1)
                Return New Range(_sheet, r1, c1, r2, c2)
            End Get
        End Property

        Public Sub Activate()
            _wb.Book.SetActiveSheet(_wb.Book.GetSheetIndex(_sheet))
        End Sub

        Public Sub [Select]()
            Activate()
        End Sub

        Public Sub Delete()
            _wb.Book.RemoveSheetAt(_wb.Book.GetSheetIndex(_sheet))
        End Sub
    End Class

    ''' <summary>A block of cells (1-based, inclusive corners).</summary>
    Public Class Range
        Implements IEnumerable
        Private ReadOnly _sheet As ISheet
        Private ReadOnly _r1, _c1, _r2, _c2 As Integer

        Friend Sub New(sheet As ISheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            _sheet = sheet : _r1 = r1 : _c1 = c1 : _r2 = r2 : _c2 = c2
        End Sub

        Public ReadOnly Property Row As Integer
            Get
                Return _r1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return _c1
            End Get
        End Property

        ''' <summary>Cells; on Rows or Columns, the rows or the columns.</summary>
        Public ReadOnly Property Count As Integer
            Get
                If CountBy = 1 Then Return _r2 - _r1 + 1
                If CountBy = 2 Then Return _c2 - _c1 + 1
                Return (_r2 - _r1 + 1) * (_c2 - _c1 + 1)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(_sheet, _r1, _c1, _r2, _c2) With {.CountBy = 1}
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(_sheet, _r1, _c1, _r2, _c2) With {.CountBy = 2}
            End Get
        End Property

        ' Rows.Count and Columns.Count count rows or columns, as in Excel.
        Private Property CountBy As Integer

        ''' <summary>The cell at (row, column) counted from this range's top-left cell.</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim r As Integer = _r1 + CInt(RowIndex) - 1
                ' With one index this walks down the first column and ignores Rows and Columns, so
                ' Rows(2) gives one cell; Excel there gives a whole row of the range, and on a
                ' plain block counts across each row before moving down.
                Dim c As Integer = _c1 + If(ColumnIndex Is Nothing, 0, CInt(ColumnIndex) - 1)
                Return New Range(_sheet, r, c, r, c)
            End Get
        End Property

        Public ReadOnly Property Cells(Optional RowIndex As Object = Nothing, Optional ColumnIndex As Object = Nothing) As Range
            Get
                If RowIndex Is Nothing Then Return Me
                Return Item(RowIndex, ColumnIndex)
            End Get
        End Property

        ''' <summary>One cell gives its value (Double, String, Boolean, or Nothing when empty); a
        ''' block gives a 1-based 2-D array. Setting a block takes a 2-D array or one value for all.</summary>
        Public Property Value As Object
            Get
                ' Value and Value2 behave alike here: a date cell comes back as its serial Double,
                ' where Excel's Value gives a Date and only Value2 the plain number.
                If _r1 = _r2 AndAlso _c1 = _c2 Then Return ExcelFiles.GetValue(_sheet, _r1, _c1)
                Dim arr As Array = Array.CreateInstance(GetType(Object), New Integer() {_r2 - _r1 + 1, _c2 - _c1 + 1}, New Integer() {1, 1})
                For r As Integer = _r1 To _r2
                    For c As Integer = _c1 To _c2
                        arr.SetValue(ExcelFiles.GetValue(_sheet, r, c), r - _r1 + 1, c - _c1 + 1)
                    Next
                Next
                Return arr
            End Get
            Set(v As Object)
                Dim arr As Array = TryCast(v, Array)
                If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                    Dim lr As Integer = arr.GetLowerBound(0), lc As Integer = arr.GetLowerBound(1)
                    For r As Integer = 0 To Math.Min(_r2 - _r1, arr.GetLength(0) - 1)
                        For c As Integer = 0 To Math.Min(_c2 - _c1, arr.GetLength(1) - 1)
                            ExcelFiles.SetValue(_sheet, _r1 + r, _c1 + c, arr.GetValue(lr + r, lc + c))
                        Next
                    Next
                Else
                    For r As Integer = _r1 To _r2
                        For c As Integer = _c1 To _c2
                            ExcelFiles.SetValue(_sheet, r, c, v)
                        Next
                    Next
                End If
            End Set
        End Property

        Public Property Value2 As Object
            Get
                Return Value
            End Get
            Set(v As Object)
                Value = v
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                ' Only the top-left cell's raw value is converted in the current culture, with no
                ' number format applied, where Excel's Text gives the displayed string, or Null
                ' for a block of differing values.
                Dim v As Object = ExcelFiles.GetValue(_sheet, _r1, _c1)
                Return If(v Is Nothing, "", Convert.ToString(v, CultureInfo.CurrentCulture))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim all As New List(Of Range)
            For r As Integer = _r1 To _r2
                For c As Integer = _c1 To _c2
                    all.Add(New Range(_sheet, r, c, r, c))
                Next
            Next
            Return all.GetEnumerator()
        End Function
    End Class

    ''' <summary>File and cell plumbing shared by the stand-in objects (not part of Excel's model).</summary>
    Friend Module ExcelFiles

        ''' <summary>Windows-style separators are turned into this system's.</summary>
        Friend Function LocalPath(path As String) As String
            If System.IO.Path.DirectorySeparatorChar = "/"c Then Return path.Replace("\"c, "/"c)
            Return path
        End Function

        Friend Function Load(path As String) As IWorkbook
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Return WorkbookFactory.Create(fs)
            End Using
        End Function

        Friend Sub Store(book As IWorkbook, path As String)
            Dim ms As New MemoryStream()
            book.Write(ms, True)
            File.WriteAllBytes(path, ms.ToArray())
        End Sub

        ''' <summary>Values only, sheet by sheet, for a change between .xls and .xlsx.</summary>
        Friend Function CopyValues(src As IWorkbook, dst As IWorkbook) As IWorkbook
            For i As Integer = 0 To src.NumberOfSheets - 1
                Dim s As ISheet = src.GetSheetAt(i)
                Dim d As ISheet = dst.CreateSheet(s.SheetName)
                For Each row As IRow In s
                    For Each cell As ICell In row
                        SetValue(d, row.RowNum + 1, cell.ColumnIndex + 1, GetValue(s, row.RowNum + 1, cell.ColumnIndex + 1))
                    Next
                Next
            Next
            Return dst
        End Function

        Friend Function ParseRange(sheet As ISheet, address As String) As Range
            Dim parts() As String = address.Replace("$", "").Split(":"c)
            Dim a As New CellReference(parts(0))
            Dim b As CellReference = If(parts.Length > 1, New CellReference(parts(1)), a)
            Return New Range(sheet, a.Row + 1, a.Col + 1, b.Row + 1, b.Col + 1)
        End Function

        Friend Function GetValue(sheet As ISheet, r As Integer, c As Integer) As Object
            Dim row As IRow = sheet.GetRow(r - 1)
            If row Is Nothing Then Return Nothing
            Dim cell As ICell = row.GetCell(c - 1)
            If cell Is Nothing Then Return Nothing
            Return CellValue(cell, cell.CellType)
        End Function

        Friend Function CellValue(cell As ICell, kind As CellType) As Object
            Select Case kind
                Case CellType.Numeric : Return cell.NumericCellValue
                Case CellType.String
                    Dim s As String = cell.StringCellValue
                    Return If(s = "", Nothing, s)
                Case CellType.Boolean : Return cell.BooleanCellValue
                Case CellType.Formula
                    Try
                        Dim ev As IFormulaEvaluator = cell.Sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator()
                        Dim cv As NPOI.SS.UserModel.CellValue = ev.Evaluate(cell)
                        Select Case cv.CellType
                            Case CellType.Numeric : Return cv.NumberValue
                            Case CellType.String : Return If(cv.StringValue = "", Nothing, cv.StringValue)
                            Case CellType.Boolean : Return cv.BooleanValue
                        End Select
                    Catch
                        Return CellValue(cell, cell.CachedFormulaResultType)
                    End Try
                    Return Nothing
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>Numbers and dates are stored as numbers, everything else as text.</summary>
        Friend Sub SetValue(sheet As ISheet, r As Integer, c As Integer, v As Object)
            Dim row As IRow = If(sheet.GetRow(r - 1), sheet.CreateRow(r - 1))
            Dim cell As ICell = If(row.GetCell(c - 1), row.CreateCell(c - 1))
            If v Is Nothing OrElse Convert.IsDBNull(v) Then
                row.RemoveCell(cell)
            ElseIf TypeOf v Is Boolean Then
                cell.SetCellValue(CBool(v))
            ElseIf TypeOf v Is Date Then
                ' No date format is set, so Excel shows the cell as a serial number, whereas a
                ' Date assigned in Excel is formatted as a date.
                cell.SetCellValue(CDate(v).ToOADate())
            ElseIf TypeOf v Is String Then
                Dim s As String = CStr(v)
                If s.StartsWith("=") Then cell.SetCellFormula(s.Substring(1)) Else cell.SetCellValue(s)
            ElseIf TypeOf v Is IConvertible AndAlso IsNumeric(v) Then
                cell.SetCellValue(Convert.ToDouble(v, CultureInfo.InvariantCulture))
            Else
                cell.SetCellValue(Convert.ToString(v, CultureInfo.CurrentCulture))
            End If
        End Sub
    End Module

    ''' <summary>
    ''' For the OleDb stand-in's Excel provider ("select * from [sheet$]"): the sheet as a table whose
    ''' first row gives the column names (a blank or repeated name becomes F1, F2... by position, as
    ''' Jet names them); every later row up to the last one used is a row, empty cells are DBNull.
    ''' </summary>
    Public Module ExcelStandInReader
        Public Function ReadSheetAsTable(path As String, sheetName As String) As DataTable
            Dim book As IWorkbook = ExcelFiles.Load(ExcelFiles.LocalPath(path))
            Dim sheet As ISheet = Nothing
            For i As Integer = 0 To book.NumberOfSheets - 1
                If String.Equals(book.GetSheetName(i), sheetName, StringComparison.OrdinalIgnoreCase) Then sheet = book.GetSheetAt(i)
            Next
            If sheet Is Nothing Then Throw New ArgumentException("The sheet '" & sheetName & "' does not exist in " & path & ".")
            Dim table As New DataTable(sheetName)
            Dim lastCol As Integer = 0
            For Each row As IRow In sheet
                lastCol = Math.Max(lastCol, CInt(row.LastCellNum))
            Next
            For c As Integer = 1 To lastCol
                Dim head As Object = ExcelFiles.GetValue(sheet, 1, c)
                Dim name As String = If(head Is Nothing, "", Convert.ToString(head, CultureInfo.InvariantCulture).Trim())
                If name = "" OrElse table.Columns.Contains(name) Then name = "F" & c
                ' Every column is typed String, where Jet guesses each column's type from the
                ' first rows and returns numbers and dates as such.
                table.Columns.Add(name, GetType(String))
            Next
            Dim lastUsed As Integer = 0
            For r As Integer = 2 To sheet.LastRowNum + 1
                Dim values(lastCol - 1) As Object
                Dim any As Boolean = False
                For c As Integer = 1 To lastCol
                    Dim v As Object = ExcelFiles.GetValue(sheet, r, c)
                    If v Is Nothing Then
                        values(c - 1) = DBNull.Value
                    Else
                        values(c - 1) = Convert.ToString(v, CultureInfo.InvariantCulture)
                        any = True
                    End If
                Next
                table.Rows.Add(values)
                If any Then lastUsed = table.Rows.Count
            Next
            ' Empty rows inside the used range stay (Jet returns them as rows of nulls); those after it go.
            Do While table.Rows.Count > lastUsed
                table.Rows.RemoveAt(table.Rows.Count - 1)
            Loop
            Return table
        End Function
    End Module

End Namespace
