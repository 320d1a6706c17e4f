''' <summary>
''' Under the test host, Application.StartupPath is the host's folder, not the program's, so the
''' templates the jobs copy from StartupPath\OPERATION are put there before a job runs.
''' </summary>
Friend Module TestFolder
    Friend Sub CopyOperationFiles()
        Dim target As String = Path.Combine(Application.StartupPath, "OPERATION")
        Directory.CreateDirectory(target)
        For Each tpl In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OPERATION"))
            File.Copy(tpl, Path.Combine(target, Path.GetFileName(tpl)), True)
        Next
    End Sub

    ''' <summary>A written workbook's sheet, one "|"-joined line a row.</summary>
    Friend Function Sheet(file As String, name As String) As List(Of String)
        Return Microsoft.Office.Interop.Excel.ExcelStandInReader.ReadSheetAsTable(file, name).Rows.Cast(Of DataRow)() _
            .Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) v.ToString()))).ToList()
    End Function
End Module
