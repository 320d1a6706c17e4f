' A stand-in for pmsprtwn.exe, the outside report-preview program of the larger product that
' RG_CustomWinPreview starts. It is a separate program built next to brimeRa.exe (a target in
' src/brimeRa.vbproj) and it reuses brimeRa.exe: its Jet stand-in, its report stand-in and its
' pmsReportViewer. Only the " CUST_PREVIEW@REPORT" form is read; the print settings after "@|PMS|"
' are a printout's and a preview does not use them.
Imports System.IO
Imports System.Reflection
Imports CrystalDecisions.CrystalReports.Engine
Imports brimeRa

Module pmsprtwn

    ' Under Mono the program starts this file as "<folder>\pmsprtwn.exe" and the backslash is no
    ' separator there, so the runtime looks in the wrong folder; the folder is taken from that path.
    ReadOnly Folder As String = Path.GetDirectoryName(Environment.GetCommandLineArgs()(0).Replace("\", "/"))

    Sub Main()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(s, e) As Assembly
                Dim f As String = Path.Combine(Folder, New AssemblyName(e.Name).Name)
                If File.Exists(f & ".exe") Then Return Assembly.LoadFrom(f & ".exe")
                If File.Exists(f & ".dll") Then Return Assembly.LoadFrom(f & ".dll")
                Return Nothing
            End Function
        Preview()
    End Sub

    ' The argument is " CUST_PREVIEW@<source>@<queries joined by ::>@<rpt file>@<dt1>@<dt2>@<extra>@|PMS|<print settings>".
    ' The queries come between the first two and the last four fields, so an "@" inside them stays.
    Sub Preview()
        Dim head As String = Command().Trim()
        If head.IndexOf("@|PMS|") >= 0 Then head = head.Substring(0, head.IndexOf("@|PMS|"))
        Dim f As String() = head.Split("@"c)
        Dim queries As String = String.Join("@", f, 2, f.Length - 6)
        Dim rptFile As String = f(f.Length - 4)

        ' The database is the program's: the DatabasePath setting of brimeRa.exe.config in this
        ' folder, a relative path taken from this folder, as the program's start reads it.
        Dim dbPath As String = "Data\GST.db"
        Dim cfg As String = Path.Combine(Folder, "brimeRa.exe.config")
        If File.Exists(cfg) Then
            For Each s In XDocument.Load(cfg).Descendants("setting")
                If s.@name = "DatabasePath" Then dbPath = s.<value>.Value
            Next
        End If
        If Not Path.IsPathRooted(dbPath) Then dbPath = Path.Combine(Folder, dbPath)

        Dim cs As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbPath

        ' The results are bound in order: the first query to table 0, the second to table 1.
        Dim rpt As New ReportDocument
        rpt.FileName = Folder & "\" & rptFile
        rpt.SummaryInfo.ReportTitle = f(f.Length - 3) & " TO " & f(f.Length - 2)
        Dim qs As String() = queries.Split(New String() {"::"}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To qs.Length - 1
            rpt.Database.Tables(i).SetDataSource(mdlCommon.pmsFillTable(qs(i), cs))
        Next
        rpt.Refresh()

        Dim frm As New pmsReportViewer
        With frm
            .CrystalReportViewer1.ShowGroupTreeButton = False
            .CrystalReportViewer1.ReportSource = rpt
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
        End With
    End Sub

End Module
