' Writes queued cell values into an existing XLSX workbook by editing the worksheet XML parts
' inside its zip package directly. TryCreate checks the package and maps each sheet's 1-based
' position to its worksheet part path. WriteDataTable and WriteGrid only queue cells per sheet.
' SaveAndValidate applies the queued cells to a temporary copy, checks that copy, swaps it over
' the original and rolls back from a backup on failure. A failure message is sticky: once set by
' MarkFailed or a failed save, further writes are skipped and SaveAndValidate returns that
' message.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq
Imports System.Windows.Forms

''' <summary>
'''   Direct XLSX writer for the generated GSTR1 workbook.
''' </summary>
Friend NotInheritable Class Gstr1OpenXmlWorkbook

    ''' <summary>
    ''' These namespace strings must match the template's XML exactly, or element lookups such as
    ''' sheetData, row and c find nothing.
    ''' </summary>
    Private Const SpreadsheetNamespace As String = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
    Private Const OfficeRelationshipNamespace As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
    Private Const PackageRelationshipNamespace As String = "http://schemas.openxmlformats.org/package/2006/relationships"

    ''' <summary>
    ''' Holds the workbook file that is edited in place when SaveAndValidate succeeds.
    ''' </summary>
    Private ReadOnly _workbookPath As String
    ''' <summary>
    ''' Maps the 1-based sheet position, in workbook.xml order, to the zip entry path of its
    ''' worksheet part, for example 3 to "xl/worksheets/sheet3.xml".
    ''' </summary>
    Private ReadOnly _sheetEntries As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Holds queued cells per sheet index, keyed by A1 reference ignoring case, so a later write to
    ''' the same cell replaces the earlier one.
    ''' </summary>
    Private ReadOnly _pendingCells As New Dictionary(Of Integer, Dictionary(Of String, PendingCell))

    ''' <summary>
    ''' The constructor is private, so instances exist only after TryCreate has validated the
    ''' package and built the sheet map.
    ''' </summary>
    Private Sub New(workbookPath As String, sheetEntries As Dictionary(Of Integer, String))
        _workbookPath = workbookPath
        _sheetEntries = sheetEntries
    End Sub

    Public ReadOnly Property WorkbookPath As String
        Get
            Return _workbookPath
        End Get
    End Property

    ''' <summary>
    ''' Starts empty and is set through its backing field _FailureMessage; an empty value means no
    ''' failure has been recorded.
    ''' </summary>
    Public ReadOnly Property FailureMessage As String = ""

    ''' <summary>
    ''' Reports problems through errorMessage and a False result instead of throwing. It requires an
    ''' existing, non-empty file whose package passes ReadAndValidateSheetEntries. The zip is opened
    ''' read-only and closed before returning, so no file handle stays open between creation and
    ''' saving.
    ''' </summary>
    Public Shared Function TryCreate(workbookPath As String,
                                     ByRef workbook As Gstr1OpenXmlWorkbook,
                                     ByRef errorMessage As String) As Boolean
        workbook = Nothing
        errorMessage = ""

        Try
            If String.IsNullOrWhiteSpace(workbookPath) OrElse Not File.Exists(workbookPath) Then
                Throw New FileNotFoundException("GSTR1 workbook template copy was not found.", workbookPath)
            End If

            Dim info As New FileInfo(workbookPath)
            If info.Length = 0 Then
                Throw New InvalidDataException("GSTR1 workbook template copy is empty.")
            End If

            Dim entries As Dictionary(Of Integer, String)
            Using package As ZipArchive = ZipFile.OpenRead(workbookPath)
                entries = ReadAndValidateSheetEntries(package)
            End Using

            workbook = New Gstr1OpenXmlWorkbook(workbookPath, entries)
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the first message; later calls are ignored, so the earliest cause is the one
    ''' SaveAndValidate reports.
    ''' </summary>
    Public Sub MarkFailed(messageText As String)
        If _FailureMessage = "" Then
            _FailureMessage = messageText
        End If
    End Sub

    ''' <summary>
    ''' Queues table rows from firstDataRow onward, placing table row firstDataRow at startRow. For
    ''' example, with startRow 5, startColumn 1 and firstDataRow 2, table row 2 lands in A5 and
    ''' table row 3 lands in A6. An unknown sheet index throws, and so do positions below 1; neither
    ''' is turned into a failure message.
    ''' </summary>
    Public Sub WriteDataTable(sheetIndex As Integer,
                              table As DataTable,
                              startRow As Integer,
                              startColumn As Integer,
                              Optional firstDataRow As Integer = 0,
                              Optional formatLikeOldCellLoop As Boolean = False)
        If _FailureMessage <> "" OrElse table Is Nothing OrElse table.Columns.Count = 0 Then
            Return
        End If
        ' If no rows remain at or after firstDataRow, nothing is queued and the sheet check is
        ' skipped.
        If table.Rows.Count <= firstDataRow Then
            Return
        End If

        EnsureSheetExists(sheetIndex)

        For rowOffset As Integer = firstDataRow To table.Rows.Count - 1
            For columnOffset As Integer = 0 To table.Columns.Count - 1
                Dim value As Object = table.Rows(rowOffset)(columnOffset)
                Dim valueType As Type = table.Columns(columnOffset).DataType
                ' In this mode every value becomes text, so the cell is written as an inline
                ' string rather than as a typed number or date.
                If formatLikeOldCellLoop Then
                    value = FormatLikeLegacyCell(value, valueType)
                    valueType = GetType(String)
                End If
                AddPendingCell(sheetIndex,
                               startRow + rowOffset - firstDataRow,
                               startColumn + columnOffset,
                               value,
                               valueType)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes headers to row 1 and grid rows from row 2, always starting at column A. Every data
    ''' value is converted to text by FormatLikeLegacyCell and written as a string. Headers come
    ''' from blankColumns when it is given, and otherwise from the column header texts. Data is
    ''' still written for every grid column even when blankColumns lists a different number of
    ''' names.
    ''' </summary>
    Public Sub WriteGrid(sheetIndex As Integer,
                         grid As DataGridView,
                         blankColumns As String)
        If _FailureMessage <> "" OrElse grid Is Nothing Then
            Return
        End If

        EnsureSheetExists(sheetIndex)

        If Not String.IsNullOrWhiteSpace(blankColumns) Then
            ' Names are split on commas without trimming. "A, B" writes " B" to B1, which
            ' SetCellValue then marks to preserve its leading space.
            Dim columnNames() As String = blankColumns.Split(","c)
            For columnIndex As Integer = 0 To columnNames.Length - 1
                AddPendingCell(sheetIndex, 1, columnIndex + 1, columnNames(columnIndex), GetType(String))
            Next
        Else
            For columnIndex As Integer = 0 To grid.ColumnCount - 1
                AddPendingCell(sheetIndex, 1, columnIndex + 1, grid.Columns(columnIndex).HeaderText, GetType(String))
            Next
        End If

        For rowIndex As Integer = 0 To grid.RowCount - 1
            ' The placeholder new row is skipped. Each data row still goes to row rowIndex + 2, so
            ' the grid's row positions match the sheet's row numbers.
            If grid.Rows(rowIndex).IsNewRow Then
                Continue For
            End If

            For columnIndex As Integer = 0 To grid.ColumnCount - 1
                Dim value As Object = grid(columnIndex, rowIndex).Value
                Dim valueType As Type = grid.Columns(columnIndex).ValueType
                AddPendingCell(sheetIndex,
                               rowIndex + 2,
                               columnIndex + 1,
                               FormatLikeLegacyCell(value, valueType),
                               GetType(String))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns False with the stored failure message before doing any file work if a failure was
    ''' already recorded.
    ''' </summary>
    Public Function SaveAndValidate(ByRef errorMessage As String) As Boolean
        errorMessage = _FailureMessage
        If errorMessage <> "" Then
            Return False
        End If

        Dim directory As String = Path.GetDirectoryName(_workbookPath)
        ' The temporary copy sits in the workbook's own directory under a unique dot-prefixed
        ' name. Keeping it beside the original lets File.Replace work, since it needs both files
        ' on the same volume.
        Dim temporaryPath As String = Path.Combine(
            directory,
            "." & Path.GetFileName(_workbookPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Dim backupPath As String = temporaryPath & ".bak"
        Dim keepRestoreBackup As Boolean = False

        Try
            ' All edits go into the copy, so the original stays untouched until the copy has
            ' passed validation.
            File.Copy(_workbookPath, temporaryPath, True)

            ' Disposing the archive at the end of this block flushes the rewritten parts to disk
            ' before ValidateSavedPackage reopens the file.
            Using package As ZipArchive = ZipFile.Open(temporaryPath, ZipArchiveMode.Update)
                For Each sheet In _pendingCells
                    WriteWorksheet(package, _sheetEntries(sheet.Key), sheet.Value.Values)
                Next
            End Using

            ' Checks the edited copy before it can overwrite the original.
            ValidateSavedPackage(temporaryPath)

            Try
                ' File.Replace moves the copy over the original and keeps the original as
                ' backupPath. If it throws one of the two caught exceptions, the same result is
                ' built with explicit copies.
                File.Replace(temporaryPath, _workbookPath, backupPath, True)
            Catch ex As IOException
                File.Copy(_workbookPath, backupPath, True)
                File.Copy(temporaryPath, _workbookPath, True)
                File.Delete(temporaryPath)
            Catch ex As PlatformNotSupportedException
                File.Copy(_workbookPath, backupPath, True)
                File.Copy(temporaryPath, _workbookPath, True)
                File.Delete(temporaryPath)
            End Try

            ' Checks the file actually in place. If this throws, the catch block restores the
            ' original from the backup.
            ValidateSavedPackage(_workbookPath)
            If File.Exists(backupPath) Then
                File.Delete(backupPath)
            End If
            Return True
        Catch ex As Exception
            errorMessage = ex.Message
            _FailureMessage = errorMessage
            Try
                If File.Exists(backupPath) Then
                    File.Copy(backupPath, _workbookPath, True)
                End If
            Catch restoreException As Exception
                keepRestoreBackup = True
                errorMessage &= " Original workbook backup was preserved at: " & backupPath &
                    ". Restore error: " & restoreException.Message
                _FailureMessage = errorMessage
            End Try
            Return False
        Finally
            Try
                If File.Exists(temporaryPath) Then
                    File.Delete(temporaryPath)
                End If
            Catch
            End Try

            Try
                If Not keepRestoreBackup AndAlso File.Exists(backupPath) Then
                    File.Delete(backupPath)
                End If
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Chooses the format from the declared column type, not from the runtime value. Null and
    ''' DBNull become "". Date becomes day-month-year with dashes. Only Long, not Integer or
    ''' Decimal, gets two decimals, so 1234 becomes "1234.00". All other types use the current
    ''' culture.
    ''' </summary>
    Friend Shared Function FormatLikeLegacyCell(value As Object,
                                                 valueType As Type) As String
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Return ""
        ElseIf valueType Is GetType(Date) Then
            Return CDate(value).ToString("dd-MM-yyyy", CultureInfo.InvariantCulture)
        ElseIf valueType Is GetType(Long) Then
            Return Convert.ToDecimal(value, CultureInfo.InvariantCulture).ToString("0.00", CultureInfo.InvariantCulture)
        Else
            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End If
    End Function

    ''' <summary>
    ''' Sheet indices are the 1-based positions built by ReadAndValidateSheetEntries; any other
    ''' index throws.
    ''' </summary>
    Private Sub EnsureSheetExists(sheetIndex As Integer)
        If Not _sheetEntries.ContainsKey(sheetIndex) Then
            Throw New InvalidDataException("GSTR1 template does not contain worksheet number " & sheetIndex.ToString(CultureInfo.InvariantCulture) & ".")
        End If
    End Sub

    ''' <summary>
    ''' Creates the sheet's cell map on first use and stores the cell under its A1 reference. For
    ''' example, column 28, row 3 gives "AB3". A null type is stored as String, so the value is
    ''' written as text.
    ''' </summary>
    Private Sub AddPendingCell(sheetIndex As Integer,
                               rowNumber As Integer,
                               columnNumber As Integer,
                               value As Object,
                               valueType As Type)
        If rowNumber < 1 OrElse columnNumber < 1 Then
            Throw New ArgumentOutOfRangeException("GSTR1 cell row and column numbers must be positive.")
        End If

        Dim cells As Dictionary(Of String, PendingCell) = Nothing
        If Not _pendingCells.TryGetValue(sheetIndex, cells) Then
            cells = New Dictionary(Of String, PendingCell)(StringComparer.OrdinalIgnoreCase)
            _pendingCells.Add(sheetIndex, cells)
        End If

        Dim cellReference As String = ColumnName(columnNumber) & rowNumber.ToString(CultureInfo.InvariantCulture)
        cells(cellReference) = New PendingCell With {
            .RowNumber = rowNumber,
            .ColumnNumber = columnNumber,
            .Value = value,
            .ValueType = If(valueType, GetType(String))
        }
    End Sub

    ''' <summary>
    ''' Keeps the row and column as numbers so WriteWorksheet can sort the cells and find insertion
    ''' points without parsing references.
    ''' </summary>
    Private NotInheritable Class PendingCell
        Public RowNumber As Integer
        Public ColumnNumber As Integer
        Public Value As Object
        Public ValueType As Type
    End Class

    ''' <summary>
    ''' Loads the worksheet part with whitespace preserved and indexes its rows by their r
    ''' attribute. It then updates or creates a c element for each queued cell, in row-then-column
    ''' order. Finally it replaces the zip entry with a new entry of the same name holding the saved
    ''' document.
    ''' </summary>
    Private Shared Sub WriteWorksheet(package As ZipArchive,
                                      entryName As String,
                                      pendingCells As IEnumerable(Of PendingCell))
        Dim sourceEntry As ZipArchiveEntry = package.GetEntry(entryName)
        If sourceEntry Is Nothing Then
            Throw New InvalidDataException("GSTR1 worksheet part is missing: " & entryName)
        End If

        Dim document As XDocument
        Using stream As Stream = sourceEntry.Open()
            document = XDocument.Load(stream, LoadOptions.PreserveWhitespace)
        End Using

        Dim spreadsheet As XNamespace = SpreadsheetNamespace
        Dim sheetData As XElement = document.Root.Element(spreadsheet + "sheetData")
        If sheetData Is Nothing Then
            Throw New InvalidDataException("GSTR1 worksheet has no sheetData section: " & entryName)
        End If

        Dim rows As New Dictionary(Of Integer, XElement)
        For Each row As XElement In sheetData.Elements(spreadsheet + "row")
            Dim rowNumber As Integer
            ' Rows whose r attribute does not parse are left out of the index. A duplicate row
            ' number keeps the last element seen.
            If Integer.TryParse(CStr(row.Attribute("r")), NumberStyles.Integer, CultureInfo.InvariantCulture, rowNumber) Then
                rows(rowNumber) = row
            End If
        Next

        ' Sorting makes newly created rows and cells arrive in ascending order. The insertion
        ' helpers still place them among existing elements.
        For Each item As PendingCell In pendingCells.OrderBy(Function(pending) pending.RowNumber).ThenBy(Function(pending) pending.ColumnNumber)
            Dim rowNumber As Integer = item.RowNumber
            Dim columnNumber As Integer = item.ColumnNumber
            Dim targetRow As XElement = Nothing
            If Not rows.TryGetValue(rowNumber, targetRow) Then
                targetRow = New XElement(spreadsheet + "row",
                                         New XAttribute("r", rowNumber.ToString(CultureInfo.InvariantCulture)))
                InsertRowInOrder(sheetData, targetRow, rowNumber)
                rows.Add(rowNumber, targetRow)
            End If

            Dim cellReference As String = ColumnName(columnNumber) & rowNumber.ToString(CultureInfo.InvariantCulture)
            ' An existing cell is matched by reference ignoring case and reused, so its other
            ' attributes, such as a style, are kept.
            Dim cellElement As XElement = targetRow.Elements(spreadsheet + "c").FirstOrDefault(Function(cell) String.Equals(CStr(cell.Attribute("r")), cellReference, StringComparison.OrdinalIgnoreCase))
            If cellElement Is Nothing Then
                cellElement = New XElement(spreadsheet + "c", New XAttribute("r", cellReference))
                InsertCellInOrder(targetRow, cellElement, columnNumber)
            End If
            SetCellValue(cellElement, item.Value, item.ValueType)
        Next

        sourceEntry.Delete()
        Dim replacement As ZipArchiveEntry = package.CreateEntry(entryName, CompressionLevel.Optimal)
        Using stream As Stream = replacement.Open()
            ' Writes UTF-8 without a byte-order mark. CloseOutput is False because the entry
            ' stream is closed by its own Using block.
            Dim settings As New XmlWriterSettings() With {
                .Encoding = New UTF8Encoding(False),
                .Indent = False,
                .CloseOutput = False
            }
            Using writer As XmlWriter = XmlWriter.Create(stream, settings)
                document.Save(writer)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Clears any formula, value or inline string in the cell, then writes the new content by type.
    ''' Only the t attribute and child elements change, so a formula from the template is replaced
    ''' by a plain value. Null leaves an empty cell with no t. A Date is stored as an OLE Automation
    ''' serial number in round-trip form. A Boolean is written as t="b" with 1 or 0. Numeric types
    ''' use invariant text with no t. Anything else becomes an inline string.
    ''' </summary>
    Private Shared Sub SetCellValue(cellElement As XElement,
                                    value As Object,
                                    valueType As Type)
        Dim spreadsheet As XNamespace = SpreadsheetNamespace
        Call cellElement.Elements(spreadsheet + "f").Remove()
        Call cellElement.Elements(spreadsheet + "v").Remove()
        Call cellElement.Elements(spreadsheet + "is").Remove()

        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            ' Setting an attribute to Nothing removes it in LINQ to XML, so an old t such as "s"
            ' cannot misdescribe the new content.
            cellElement.SetAttributeValue("t", Nothing)
        ElseIf valueType Is GetType(Date) Then
            cellElement.SetAttributeValue("t", Nothing)
            cellElement.Add(New XElement(spreadsheet + "v", CDate(value).ToOADate().ToString("R", CultureInfo.InvariantCulture)))
        ElseIf valueType Is GetType(Boolean) Then
            cellElement.SetAttributeValue("t", "b")
            cellElement.Add(New XElement(spreadsheet + "v", If(CBool(value), "1", "0")))
        ElseIf IsNumericType(valueType) Then
            cellElement.SetAttributeValue("t", Nothing)
            cellElement.Add(New XElement(spreadsheet + "v", Convert.ToString(value, CultureInfo.InvariantCulture)))
        Else
            Dim textValue As String = Convert.ToString(value, CultureInfo.CurrentCulture)
            ' Text longer than 32767 characters throws, which makes SaveAndValidate fail rather
            ' than write the cell.
            If textValue.Length > 32767 Then
                Throw New InvalidDataException("A GSTR1 cell contains more than Excel's 32,767 character limit.")
            End If

            cellElement.SetAttributeValue("t", "inlineStr")
            Dim textElement As New XElement(spreadsheet + "t", textValue)
            ' Leading or trailing whitespace needs xml:space="preserve", or it may be dropped when
            ' the text is read back.
            If textValue.Length > 0 AndAlso (Char.IsWhiteSpace(textValue(0)) OrElse Char.IsWhiteSpace(textValue.Chars(textValue.Length - 1))) Then
                textElement.SetAttributeValue(XNamespace.Xml + "space", "preserve")
            End If
            cellElement.Add(New XElement(spreadsheet + "is", textElement))
        End If
    End Sub

    ''' <summary>
    ''' Matches exact types only. A nullable number or any type not listed falls through to the text
    ''' branch of SetCellValue.
    ''' </summary>
    Private Shared Function IsNumericType(valueType As Type) As Boolean
        Return valueType Is GetType(Byte) OrElse
               valueType Is GetType(SByte) OrElse
               valueType Is GetType(Short) OrElse
               valueType Is GetType(UShort) OrElse
               valueType Is GetType(Integer) OrElse
               valueType Is GetType(UInteger) OrElse
               valueType Is GetType(Long) OrElse
               valueType Is GetType(ULong) OrElse
               valueType Is GetType(Single) OrElse
               valueType Is GetType(Double) OrElse
               valueType Is GetType(Decimal)
    End Function

    ''' <summary>
    ''' Inserts before the first child whose r is greater than rowNumber, and appends when there is
    ''' none. For example, with rows 1, 2 and 5, row 3 goes before row 5.
    ''' </summary>
    Private Shared Sub InsertRowInOrder(sheetData As XElement,
                                        newRow As XElement,
                                        rowNumber As Integer)
        Dim insertionPoint As XElement = sheetData.Elements().FirstOrDefault(Function(row)
                                                                                 Dim existingRowNumber As Integer
                                                                                 Return Integer.TryParse(CStr(row.Attribute("r")), existingRowNumber) AndAlso
                                                                                        existingRowNumber > rowNumber
                                                                             End Function)
        If insertionPoint Is Nothing Then
            sheetData.Add(newRow)
        Else
            insertionPoint.AddBeforeSelf(newRow)
        End If
    End Sub

    ''' <summary>
    ''' Orders by the letters of each r attribute. A cell without r scores 0, so it is never chosen
    ''' as the insertion point.
    ''' </summary>
    Private Shared Sub InsertCellInOrder(rowElement As XElement,
                                         newCell As XElement,
                                         columnNumber As Integer)
        Dim insertionPoint As XElement = rowElement.Elements().FirstOrDefault(Function(cell) CellColumnNumber(CStr(cell.Attribute("r"))) > columnNumber)
        If insertionPoint Is Nothing Then
            rowElement.Add(newCell)
        Else
            insertionPoint.AddBeforeSelf(newCell)
        End If
    End Sub

    ''' <summary>
    ''' Converts a column number to bijective base-26 letters. For 28: 27 Mod 26 = 1 gives "B" and
    ''' 27 \ 26 = 1; then 0 gives "A", so the result is "AB". For 26 the result is "Z", and 0 or
    ''' less gives "".
    ''' </summary>
    Private Shared Function ColumnName(columnNumber As Integer) As String
        Dim text As String = ""
        Dim value As Integer = columnNumber
        Do While value > 0
            value -= 1
            text = ChrW(Asc("A"c) + value Mod 26) & text
            value \= 26
        Loop
        Return text
    End Function

    ''' <summary>
    ''' Reads only the leading letters, so "AB12" gives 1 * 26 + 2 = 28. Null or a reference with no
    ''' letters gives 0.
    ''' </summary>
    Private Shared Function CellColumnNumber(cellReference As String) As Integer
        Dim result As Integer = 0
        If cellReference Is Nothing Then
            Return result
        End If

        For Each character As Char In cellReference
            If Not Char.IsLetter(character) Then
                Exit For
            End If
            result = result * 26 + (AscW(Char.ToUpperInvariant(character)) - Asc("A"c) + 1)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Requires workbook.xml, its relationships part and [Content_Types].xml. It maps worksheet
    ''' relationship Ids to targets, then numbers the sheet elements 1, 2, ... in document order.
    ''' The same function checks both the template and each saved package.
    ''' </summary>
    Private Shared Function ReadAndValidateSheetEntries(package As ZipArchive) As Dictionary(Of Integer, String)
        Dim workbookEntry As ZipArchiveEntry = package.GetEntry("xl/workbook.xml")
        Dim relationshipEntry As ZipArchiveEntry = package.GetEntry("xl/_rels/workbook.xml.rels")
        If workbookEntry Is Nothing OrElse relationshipEntry Is Nothing OrElse package.GetEntry("[Content_Types].xml") Is Nothing Then
            Throw New InvalidDataException("The GSTR1 template is not a complete XLSX package.")
        End If

        Dim workbook As XDocument
        Using stream As Stream = workbookEntry.Open()
            workbook = XDocument.Load(stream)
        End Using

        Dim relationshipsDocument As XDocument
        Using stream As Stream = relationshipEntry.Open()
            relationshipsDocument = XDocument.Load(stream)
        End Using

        Dim spreadsheet As XNamespace = SpreadsheetNamespace
        Dim officeRelationships As XNamespace = OfficeRelationshipNamespace
        Dim packageRelationships As XNamespace = PackageRelationshipNamespace
        ' Only relationships whose type ends in "/worksheet" are kept. Duplicate Ids make
        ' ToDictionary throw.
        Dim relationships As Dictionary(Of String, String) =
            relationshipsDocument.Root.Elements(packageRelationships + "Relationship").
                Where(Function(item) CStr(item.Attribute("Type")).EndsWith("/worksheet", StringComparison.OrdinalIgnoreCase)).
                ToDictionary(Function(item) CStr(item.Attribute("Id")),
                             Function(item) CStr(item.Attribute("Target")),
                             StringComparer.OrdinalIgnoreCase)

        Dim result As New Dictionary(Of Integer, String)
        Dim sheetNumber As Integer = 0
        For Each sheet As XElement In workbook.Root.Element(spreadsheet + "sheets").Elements(spreadsheet + "sheet")
            sheetNumber += 1
            Dim relationshipId As String = CStr(sheet.Attribute(officeRelationships + "id"))
            Dim target As String = Nothing
            ' A sheet whose relationship is not a worksheet type, such as a chartsheet, is missing
            ' from the map and also fails here.
            If Not relationships.TryGetValue(relationshipId, target) Then
                Throw New InvalidDataException("The GSTR1 template has an unresolved worksheet relationship: " & relationshipId)
            End If

            ' A leading slash makes the target absolute from the package root; otherwise it is
            ' relative to xl/. For example, "worksheets/sheet3.xml" becomes
            ' "xl/worksheets/sheet3.xml".
            target = target.Replace("\", "/")
            If target.StartsWith("/", StringComparison.Ordinal) Then
                target = target.TrimStart("/"c)
            Else
                target = "xl/" & target.TrimStart("/"c)
            End If

            If package.GetEntry(target) Is Nothing Then
                Throw New InvalidDataException("The GSTR1 template is missing worksheet part: " & target)
            End If
            result.Add(sheetNumber, target)
        Next

        ' Fewer than 21 worksheets is rejected for both the template and every saved copy.
        If result.Count < 21 Then
            Throw New InvalidDataException("The GSTR1 template contains only " & result.Count.ToString(CultureInfo.InvariantCulture) &
                                           " worksheets; at least 21 are required.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Rereads the saved package and checks each sheet that had queued cells. The sheet must still
    ''' parse, must have sheetData and must contain a c element for every queued reference. It
    ''' checks presence only, not the written values.
    ''' </summary>
    Private Sub ValidateSavedPackage(workbookPath As String)
        Dim entryNames As Dictionary(Of Integer, String)
        Using package As ZipArchive = ZipFile.OpenRead(workbookPath)
            entryNames = ReadAndValidateSheetEntries(package)
            For Each sheetIndex As Integer In _pendingCells.Keys
                Dim entry As ZipArchiveEntry = package.GetEntry(entryNames(sheetIndex))
                Using stream As Stream = entry.Open()
                    Dim worksheet As XDocument = XDocument.Load(stream)
                    If worksheet.Root Is Nothing OrElse worksheet.Root.Element(XNamespace.Get(Gstr1OpenXmlWorkbook.SpreadsheetNamespace) + "sheetData") Is Nothing Then
                        Throw New InvalidDataException("Generated GSTR1 worksheet is invalid: " & entryNames(sheetIndex))
                    End If

                    ' Each reference found is removed from the set, and the scan stops early once
                    ' every reference has been found. Whatever is left names the first missing
                    ' cell in the error.
                    Dim writtenReferences As New HashSet(Of String)(_pendingCells(sheetIndex).Keys, StringComparer.OrdinalIgnoreCase)
                    For Each cell As XElement In worksheet.Descendants(XNamespace.Get(Gstr1OpenXmlWorkbook.SpreadsheetNamespace) + "c")
                        writtenReferences.Remove(CStr(cell.Attribute("r")))
                        If writtenReferences.Count = 0 Then
                            Exit For
                        End If
                    Next

                    If writtenReferences.Count > 0 Then
                        Throw New InvalidDataException("Generated GSTR1 worksheet is missing written cell " & writtenReferences.First() & ": " & entryNames(sheetIndex))
                    End If
                End Using
            Next
        End Using
    End Sub
End Class
