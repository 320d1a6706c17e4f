Imports System.Globalization
Imports System.IO
Imports System.Data.OleDb

''' <summary>
''' The sheet writers of the "Generate Excel" jobs. The job copies a template workbook, opens it in
''' Excel (CreateObject("Excel.Application")) and then calls a writer once per sheet; the sheet is
''' the one at the given position in the template. Only the last call passes True and the file
''' path: it saves the workbook there and closes Excel. Rows go in from sheet row 2: row 1 holds
''' the template's own heading, which the JSON step reads as column names.
''' The GSTR-1 2.x job may pass the program's own xlsx writer (Gstr1OpenXmlWorkbook) instead of
''' Excel when Excel could not be opened; asCopyToExcelMultiSheet writes through either.
''' </summary>
Partial Module mdlCommon

    ''' <summary>
    ''' A GSTR-1 section sheet. The grid holds the section as the builders lay it out: a label row,
    ''' a totals row, the heading row, then the rows. With dataInGrid False (the _MAIN builders with
    ''' no layout) the grid has only the first three rows and the rows are the section's "... DETAIL"
    ''' table in dsDetail (gsthsn), written below them. colHeads, when given, is a comma list that
    ''' replaces the template's row 1. The last call saves (and, with generateJson, makes the JSON
    ''' of the saved workbook through pmsClsGstrJSON for the given template version).
    ''' </summary>
    Public Sub asCopyToExcelMultiSheet(ByVal dg As DataGridView, ByVal sheetName As String, Optional ByVal extraLbl As String = "",
                                       Optional ByVal excelApp As Object = Nothing, Optional ByVal isLast As Boolean = False,
                                       Optional ByVal sheetPos As Integer = 0, Optional ByVal colHeads As String = "",
                                       Optional ByVal filePath As String = "", Optional ByVal dsDetail As DataSet = Nothing,
                                       Optional ByVal dataInGrid As Boolean = True, Optional ByVal frm As Object = Nothing,
                                       Optional ByVal lessCredit As Boolean = False, Optional ByVal version As String = "",
                                       Optional ByVal autoMode As Boolean = False, Optional ByVal generateJson As Boolean = False)
        Try
            asXlWriteSection(excelApp, sheetPos, sheetName, dg, colHeads, If(dataInGrid, Nothing, asXlDetailTable(dsDetail, sheetName)))
            If isLast Then
                If Not asXlSaveAndClose(excelApp, filePath, frm, autoMode) Then Exit Sub
                If generateJson Then
                    Dim js As New pmsClsGstrJSON
                    ' The callers name the template "v2_1"; the JSON builder knows it as "2_1".
                    js.pmsGenerateGstr1Json(filePath, version.TrimStart("v"c, "V"c))
                End If
            End If
        Catch ex As Exception
            asXlFailed("asCopyToExcelMultiSheet", sheetName, ex, autoMode)
        End Try
    End Sub

    ''' <summary>The same writer for the Vr1.5 template and its builders.</summary>
    Public Sub asCopyToExcelMultiSheet_Vr1_5(ByVal dg As DataGridView, ByVal sheetName As String, Optional ByVal extraLbl As String = "",
                                             Optional ByVal excelApp As Object = Nothing, Optional ByVal isLast As Boolean = False,
                                             Optional ByVal sheetPos As Integer = 0, Optional ByVal colHeads As String = "",
                                             Optional ByVal filePath As String = "", Optional ByVal dsDetail As DataSet = Nothing,
                                             Optional ByVal dataInGrid As Boolean = True, Optional ByVal frm As Object = Nothing,
                                             Optional ByVal lessCredit As Boolean = False)
        asCopyToExcelMultiSheet(dg, sheetName, extraLbl, excelApp, isLast, sheetPos, colHeads, filePath, dsDetail, dataInGrid, frm, lessCredit)
    End Sub

    ''' <summary>
    ''' A GSTR-2 offline-utility sheet (GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx): as the GSTR-1
    ''' writer; b2bur takes the rows of "B2CS DETAIL" and hsnsum those of "HSN DETAIL".
    ''' </summary>
    Public Sub asCopyToExcelGST2(ByVal dg As DataGridView, ByVal sheetName As String, Optional ByVal extraLbl As String = "",
                                 Optional ByVal excelApp As Object = Nothing, Optional ByVal isLast As Boolean = False,
                                 Optional ByVal sheetPos As Integer = 0, Optional ByVal colHeads As String = "",
                                 Optional ByVal filePath As String = "", Optional ByVal dsDetail As DataSet = Nothing,
                                 Optional ByVal dataInGrid As Boolean = True, Optional ByVal frm As Object = Nothing,
                                 Optional ByVal lessCredit As Boolean = False)
        asCopyToExcelMultiSheet(dg, sheetName, extraLbl, excelApp, isLast, sheetPos, colHeads, filePath, dsDetail, dataInGrid, frm, lessCredit)
    End Sub

    ''' <summary>
    ''' A GSTR-4 offline-utility sheet (GSTR_4_Offline_Utility_v3.3.xls): dt is the section as its
    ''' builder laid it out (label, totals and heading rows, then the rows); a sheet given Nothing
    ''' keeps the template's content.
    ''' </summary>
    Public Sub MR_CopyToExcelGST4(ByVal dg As DataGridView, ByVal sheetName As String, Optional ByVal extraLbl As String = "",
                                  Optional ByVal excelApp As Object = Nothing, Optional ByVal isLast As Boolean = False,
                                  Optional ByVal sheetPos As Integer = 0, Optional ByVal dt As DataTable = Nothing,
                                  Optional ByVal colHeads As String = "", Optional ByVal filePath As String = "")
        Try
            Dim ws As Object = asXlSheet(excelApp, sheetPos, sheetName)
            If colHeads <> "" Then asXlPutRow(ws, 1, colHeads.Split(","c))
            If dt IsNot Nothing Then asXlPutTable(ws, dt, 2, False)
            If isLast Then asXlSaveAndClose(excelApp, filePath, Nothing, False)
        Catch ex As Exception
            asXlFailed("MR_CopyToExcelGST4", sheetName, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' A sheet of the e-way bill preparation tools (CEWB/EWB_Preparation_Tool.xlsm,
    ''' Masters_Preparation_Tool.xlsm): the rows of dt under the template's heading row; with no
    ''' table, a non-blank sql fills the sheet from the database instead. toolName names the tool in
    ''' the closing message.
    ''' </summary>
    Public Sub MR_CopyToeWayBill(ByVal dg As DataGridView, ByVal sheetName As String, Optional ByVal extraLbl As String = "",
                                 Optional ByVal excelApp As Object = Nothing, Optional ByVal isLast As Boolean = False,
                                 Optional ByVal sheetPos As Integer = 0, Optional ByVal dt As DataTable = Nothing,
                                 Optional ByVal sql As String = "", Optional ByVal filePath As String = "",
                                 Optional ByVal toolName As String = "")
        Try
            Dim ws As Object = asXlSheet(excelApp, sheetPos, sheetName)
            If dt Is Nothing AndAlso sql IsNot Nothing AndAlso sql.Trim <> "" Then
                Dim cn As New OleDbConnection
                pmsOpenConnection(cn)
                dt = pmsFillTable(sql, cn)
                cn.Close()
            End If
            If dt IsNot Nothing Then asXlPutTable(ws, dt, 2, False)
            If isLast Then asXlSaveAndClose(excelApp, filePath, Nothing, False)
        Catch ex As Exception
            asXlFailed("MR_CopyToeWayBill " & toolName, sheetName, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The GSTR-3B sheet of GSTR3B_Excel_Utility_V4.x.xlsm: the two tables the 3B builder returns,
    ''' each as a heading row and its rows, the second after a blank row. In auto mode no message
    ''' is shown and openAfter opens the saved file.
    ''' </summary>
    Public Sub MR_CopyToExcelGST3B(ByVal dg As DataGridView, ByVal dt1 As DataTable, ByVal dt2 As DataTable, ByVal sheetName As String,
                                   Optional ByVal extraLbl As String = "", Optional ByVal excelApp As Object = Nothing,
                                   Optional ByVal isLast As Boolean = False, Optional ByVal sheetPos As Integer = 0,
                                   Optional ByVal colHeads As String = "", Optional ByVal filePath As String = "",
                                   Optional ByVal frm As Object = Nothing, Optional ByVal autoMode As Boolean = False,
                                   Optional ByVal openAfter As Boolean = False)
        Try
            Dim ws As Object = asXlSheet(excelApp, sheetPos, sheetName)
            Dim nextRow As Integer = 1
            If dt1 IsNot Nothing Then nextRow = asXlPutTable(ws, dt1, nextRow, True) + 1
            If dt2 IsNot Nothing Then asXlPutTable(ws, dt2, nextRow, True)
            If isLast AndAlso asXlSaveAndClose(excelApp, filePath, frm, autoMode) AndAlso openAfter Then
                Try
                    Process.Start(filePath)
                Catch ex As Exception
                    asCreateLog(vbCrLf & Now.ToString & " MR_CopyToExcelGST3B: cannot open " & filePath & ": " & ex.Message, 0)
                End Try
            End If
        Catch ex As Exception
            asXlFailed("MR_CopyToExcelGST3B", sheetName, ex, autoMode)
        End Try
    End Sub

    ''' <summary>
    ''' A sheet of PMSGstr9: "17 HSN Outward" takes dtHSN, "18 HSN Inward" dtHSN12, a sheet whose
    ''' name starts with a table number ("4 Outward", "9 Tax Paid") the rows of dtSummary whose
    ''' first column is a row of that table ("4A", "4B"...), and the single "GSTR-9" sheet of the
    ''' old tool all three tables, one after the other.
    ''' </summary>
    Public Sub MR_CopyToExcelGST9(ByVal dg As DataGridView, ByVal dtSummary As DataTable, ByVal dtHSN As DataTable, ByVal dtHSN12 As DataTable,
                                  ByVal sheetName As String, Optional ByVal extraLbl As String = "", Optional ByVal excelApp As Object = Nothing,
                                  Optional ByVal isLast As Boolean = False, Optional ByVal sheetPos As Integer = 0,
                                  Optional ByVal colHeads As String = "", Optional ByVal filePath As String = "")
        MR_CopyToExcelGST9v1_2(dg, dtSummary, dtHSN, dtHSN12, sheetName, extraLbl, excelApp, isLast, sheetPos, colHeads, filePath, Nothing)
    End Sub

    ''' <summary>The same for the GSTR-9 Offline Tool (v1.2).</summary>
    Public Sub MR_CopyToExcelGST9v1_2(ByVal dg As DataGridView, ByVal dtSummary As DataTable, ByVal dtHSN As DataTable, ByVal dtHSN12 As DataTable,
                                      ByVal sheetName As String, Optional ByVal extraLbl As String = "", Optional ByVal excelApp As Object = Nothing,
                                      Optional ByVal isLast As Boolean = False, Optional ByVal sheetPos As Integer = 0,
                                      Optional ByVal colHeads As String = "", Optional ByVal filePath As String = "",
                                      Optional ByVal frm As Object = Nothing)
        Try
            Dim ws As Object = asXlSheet(excelApp, sheetPos, sheetName)
            If colHeads <> "" Then asXlPutRow(ws, 1, colHeads.Split(","c))
            Dim tableNo As String = asXlLeadingDigits(sheetName)
            If sheetName.ToUpper.Contains("HSN OUTWARD") Then
                If dtHSN IsNot Nothing Then asXlPutTable(ws, dtHSN, 2, False)
            ElseIf sheetName.ToUpper.Contains("HSN INWARD") Then
                If dtHSN12 IsNot Nothing Then asXlPutTable(ws, dtHSN12, 2, False)
            ElseIf tableNo <> "" Then
                If dtSummary IsNot Nothing Then
                    Dim part As DataTable = dtSummary.Clone()
                    For Each r As DataRow In dtSummary.Rows
                        If asXlLeadingDigits(Convert.ToString(r(0))) = tableNo Then part.ImportRow(r)
                    Next
                    asXlPutTable(ws, part, 2, False)
                End If
            ElseIf sheetName.ToUpper = "GSTR-9" Then
                Dim nextRow As Integer = 1
                For Each t As DataTable In {dtSummary, dtHSN, dtHSN12}
                    If t IsNot Nothing Then nextRow = asXlPutTable(ws, t, nextRow, True) + 1
                Next
            End If
            If isLast Then asXlSaveAndClose(excelApp, filePath, frm, False)
        Catch ex As Exception
            asXlFailed("MR_CopyToExcelGST9", sheetName, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The grid's Export to Excel: the grid goes into the sheet sheetName of the workbook filePath
    ''' (the workbook is made when missing; a sheet of that name is replaced), under the title in
    ''' row 1 and the column headings in row 2. pBar follows the rows.
    ''' </summary>
    Public Sub asCopyToExcel(ByVal grid As DataGridView, ByVal sheetName As String, ByVal title As String, ByVal filePath As String,
                             Optional ByVal pBar As ProgressBar = Nothing)
        Dim xlApp As Object = Nothing
        Try
            Dim table As DataTable = asXlGridTable(grid, False)
            xlApp = CreateObject("Excel.Application")
            xlApp.DisplayAlerts = False
            Dim isNew As Boolean = Not File.Exists(filePath)
            Dim wb As Object = If(isNew, xlApp.Workbooks.Add(), xlApp.Workbooks.Open(filePath))
            ' Excel allows 31 characters and none of : \ / ? * [ ] in a sheet name.
            Dim name As String = sheetName
            For Each ch As Char In ":\/?*[]"
                name = name.Replace(ch, "_"c)
            Next
            If name.Trim = "" Then name = "Sheet1"
            If name.Length > 31 Then name = name.Substring(0, 31)
            Dim ws As Object
            If isNew Then
                ws = wb.Worksheets(1)
            Else
                ws = Nothing
                For i As Integer = 1 To wb.Worksheets.Count
                    If String.Equals(CStr(wb.Worksheets(i).Name), name, StringComparison.OrdinalIgnoreCase) Then ws = wb.Worksheets(i)
                Next
                If ws IsNot Nothing Then ws.Delete()
                ws = wb.Worksheets.Add()
            End If
            ws.Name = name
            If title <> "" Then ws.Cells(1, 1).Value = title
            asXlPutRow(ws, 2, table.Columns.Cast(Of DataColumn).Select(Function(c) CObj(c.Caption)).ToArray())
            If pBar IsNot Nothing Then
                pBar.Minimum = 0
                pBar.Maximum = Math.Max(1, table.Rows.Count)
                pBar.Value = 0
            End If
            For i As Integer = 0 To table.Rows.Count - 1
                asXlPutRow(ws, i + 3, table.Rows(i).ItemArray)
                If pBar IsNot Nothing Then pBar.Value = i + 1 : Application.DoEvents()
            Next
            ' The name says .xls, so a new workbook is saved in that format (56 = xlExcel8).
            If isNew Then wb.SaveAs(filePath, 56) Else wb.Save()
            wb.Close(False)
            xlApp.Quit()
            dmReleaseObjects(xlApp)
            MessageBox.Show("Exported to sheet """ & name & """ of" & vbCrLf & filePath, "Export To Excel", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            Try
                If xlApp IsNot Nothing Then xlApp.Quit()
            Catch
            End Try
            asXlFailed("asCopyToExcel", sheetName, ex, False)
        End Try
    End Sub

    ' ---- shared by the writers ----

    ''' <summary>
    ''' The "... DETAIL" table of gsthsn that holds a section's rows, or Nothing. hsn(b2b) takes
    ''' only the HSN rows of registered buyers (Isbstn 1), hsn(b2c) the others, without the flag.
    ''' </summary>
    Private Function asXlDetailTable(ByVal ds As DataSet, ByVal sheetName As String) As DataTable
        If ds Is Nothing Then Return Nothing
        Dim section As String = sheetName.Split("("c)(0).Trim.ToUpper
        Select Case section
            Case "B2BUR" : section = "B2CS"
            Case "HSNSUM" : section = "HSN"
        End Select
        If ds.Tables.Contains(section & " DETAIL") AndAlso sheetName.ToUpper.StartsWith("HSN(B2") Then
            Dim rows As DataTable = New DataView(ds.Tables(section & " DETAIL"), "Isbstn" & If(sheetName.ToUpper = "HSN(B2B)", "=1", "<>1"), "", DataViewRowState.CurrentRows).ToTable()
            rows.Columns.Remove("Isbstn")
            Return rows
        End If
        If ds.Tables.Contains(section & " DETAIL") Then Return ds.Tables(section & " DETAIL")
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the grid (its DataTable, else its rows) from row 2 and the detail rows below it,
    ''' into Excel's sheet or, for Gstr1OpenXmlWorkbook, into its pending cells.
    ''' </summary>
    Private Sub asXlWriteSection(ByVal target As Object, ByVal sheetPos As Integer, ByVal sheetName As String, ByVal dg As DataGridView,
                                 ByVal colHeads As String, ByVal detail As DataTable)
        Dim gridTable As DataTable = asXlGridTable(dg, True)
        Dim xmlBook As Gstr1OpenXmlWorkbook = TryCast(target, Gstr1OpenXmlWorkbook)
        If xmlBook IsNot Nothing Then
            If colHeads <> "" Then
                xmlBook.WriteGrid(sheetPos, dg, colHeads)
                Exit Sub
            End If
            For i As Integer = 0 To gridTable.Rows.Count - 1
                If asXlHasValue(gridTable.Rows(i).ItemArray) Then
                    Dim one As DataTable = gridTable.Clone()
                    one.ImportRow(gridTable.Rows(i))
                    xmlBook.WriteDataTable(sheetPos, one, i + 2, 1, 0, True)
                End If
            Next
            If detail IsNot Nothing Then xmlBook.WriteDataTable(sheetPos, detail, gridTable.Rows.Count + 2, 1, 0, True)
            Exit Sub
        End If
        Dim ws As Object = asXlSheet(target, sheetPos, sheetName)
        If colHeads <> "" Then asXlPutRow(ws, 1, colHeads.Split(","c))
        Dim nextRow As Integer = asXlPutTable(ws, gridTable, 2, False)
        If detail IsNot Nothing Then asXlPutTable(ws, detail, nextRow, False)
    End Sub

    ''' <summary>
    ''' The sheet at sheetPos of the open workbook (excelApp is Excel, or a workbook), by name when
    ''' the position is outside the workbook.
    ''' </summary>
    Private Function asXlSheet(ByVal excelApp As Object, ByVal sheetPos As Integer, ByVal sheetName As String) As Object
        If excelApp Is Nothing Then Throw New ArgumentNullException("excelApp", "No Excel workbook is open for sheet " & sheetName & ".")
        Dim wb As Object = If(TypeOf excelApp Is Microsoft.Office.Interop.Excel.Workbook, excelApp, excelApp.Workbooks(1))
        If sheetPos >= 1 AndAlso sheetPos <= wb.Worksheets.Count Then Return wb.Worksheets(sheetPos)
        Return wb.Worksheets(sheetName)
    End Function

    ''' <summary>
    ''' Writes the rows of table from startRow (with its column names first when withHeads) and
    ''' returns the row after the last one. Rows with no value are skipped, so template cells there
    ''' (such as a totals formula) stay.
    ''' </summary>
    Private Function asXlPutTable(ByVal ws As Object, ByVal table As DataTable, ByVal startRow As Integer, ByVal withHeads As Boolean) As Integer
        Dim r As Integer = startRow
        If withHeads Then
            asXlPutRow(ws, r, table.Columns.Cast(Of DataColumn).Select(Function(c) CObj(c.ColumnName)).ToArray())
            r += 1
        End If
        For Each row As DataRow In table.Rows
            If asXlHasValue(row.ItemArray) Then asXlPutRow(ws, r, row.ItemArray)
            r += 1
        Next
        Return r
    End Function

    ''' <summary>One row of cells from column A, in one assignment, as text like the xlsx writer's.</summary>
    Private Sub asXlPutRow(ByVal ws As Object, ByVal rowNo As Integer, ByVal values() As Object)
        If values.Length = 0 Then Exit Sub
        Dim cells(0, values.Length - 1) As Object
        For c As Integer = 0 To values.Length - 1
            Dim v As Object = values(c)
            If v Is Nothing OrElse Convert.IsDBNull(v) OrElse Convert.ToString(v) = "" Then
                cells(0, c) = Nothing
            Else
                cells(0, c) = Gstr1OpenXmlWorkbook.FormatLikeLegacyCell(v, v.GetType())
            End If
        Next
        ws.Range(ws.Cells(rowNo, 1), ws.Cells(rowNo, values.Length)).Value = cells
    End Sub

    Private Function asXlHasValue(ByVal values() As Object) As Boolean
        For Each v As Object In values
            If v IsNot Nothing AndAlso Not Convert.IsDBNull(v) AndAlso Convert.ToString(v) <> "" Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The grid's content as a table: the bound DataTable when fromSource (a builder's grid may be
    ''' on no form, where no rows are made), else the rows shown, with the column headings as captions.
    ''' </summary>
    Private Function asXlGridTable(ByVal dg As DataGridView, ByVal fromSource As Boolean) As DataTable
        Dim bound As DataTable = TryCast(dg.DataSource, DataTable)
        If bound Is Nothing AndAlso TypeOf dg.DataSource Is DataView Then bound = DirectCast(dg.DataSource, DataView).ToTable()
        Dim shown As Integer = dg.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow)
        If bound IsNot Nothing AndAlso (fromSource OrElse shown = 0) Then Return bound
        Dim table As New DataTable
        For Each col As DataGridViewColumn In dg.Columns
            table.Columns.Add("C" & col.Index, GetType(Object)).Caption = col.HeaderText
        Next
        For Each row As DataGridViewRow In dg.Rows
            If Not row.IsNewRow Then
                table.Rows.Add(row.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value).ToArray())
            End If
        Next
        Return table
    End Function

    ''' <summary>
    ''' Saves the workbook (to filePath when given) and closes Excel, or saves the xlsx writer's
    ''' cells; tells the user where the file is unless in auto mode. False when saving failed.
    ''' </summary>
    Private Function asXlSaveAndClose(ByVal excelApp As Object, ByVal filePath As String, ByVal frm As Object, ByVal autoMode As Boolean) As Boolean
        Dim xmlBook As Gstr1OpenXmlWorkbook = TryCast(excelApp, Gstr1OpenXmlWorkbook)
        If xmlBook IsNot Nothing Then
            Dim saveError As String = ""
            If Not xmlBook.SaveAndValidate(saveError) Then
                asXlFailed("asCopyToExcelMultiSheet", Path.GetFileName(xmlBook.WorkbookPath), New IOException(saveError), autoMode)
                Return False
            End If
            If filePath = "" Then filePath = xmlBook.WorkbookPath
        Else
            Dim wb As Object = If(TypeOf excelApp Is Microsoft.Office.Interop.Excel.Workbook, excelApp, excelApp.Workbooks(1))
            excelApp.DisplayAlerts = False
            If filePath <> "" Then wb.SaveAs(filePath) Else wb.Save()
            If filePath = "" Then filePath = CStr(wb.FullName)
            wb.Close(False)
            If Not TypeOf excelApp Is Microsoft.Office.Interop.Excel.Workbook Then excelApp.Quit()
        End If
        If Not autoMode Then
            MessageBox.Show(TryCast(frm, IWin32Window), "Excel file created:" & vbCrLf & filePath, "PMS", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return True
    End Function

    Private Sub asXlFailed(ByVal writer As String, ByVal sheetName As String, ByVal ex As Exception, ByVal autoMode As Boolean)
        asCreateLog(vbCrLf & Now.ToString & " " & writer & ": sheet " & sheetName & ": " & ex.Message, 0)
        If Not autoMode Then MessageBox.Show("Excel sheet " & sheetName & " could not be written." & vbCrLf & ex.Message, "PMS", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Function asXlLeadingDigits(ByVal text As String) As String
        Dim n As Integer = 0
        Do While n < text.Length AndAlso Char.IsDigit(text(n))
            n += 1
        Loop
        Return text.Substring(0, n)
    End Function

End Module
