Imports System.IO
Imports System.Runtime.InteropServices

Partial Module mdlCommon
    ''' <summary>
    ''' The MDI parent that opened forms are handed to (x.MdiParent = MdiForm). pmsFrmMDI sets it
    ''' to itself in its Load.
    ''' </summary>
    Public MdiForm As Form
    ''' <summary>
    ''' The program's work folders: WAreaAppPath holds OPERATION\PRINTING, WArea the files the
    ''' print dialog looks for. Both are the program folder.
    ''' </summary>
    Public WAreaAppPath As String = Application.StartupPath
    Public WArea As String = Application.StartupPath
    ''' <summary>
    ''' Name of the print file, with a leading "\" so it can be appended to a folder.
    ''' </summary>
    Public PFile As String = ""
    ''' <summary>
    ''' The print layout of the grid print dialog: 100, 1000, 10000 and 20000 give the full
    ''' layout and print; 100 is the one that passes the calling form on.
    ''' </summary>
    Public MenuDisp As Integer = 100

    ''' <summary>
    ''' Appends a line to the program log (GSTLOG.txt in the program folder). Mode 0 appends; any
    ''' other value starts the file afresh.
    ''' </summary>
    Public Sub asCreateLog(ByVal LogText As String, ByVal Mode As Integer)
        Try
            Dim logFile As String = Path.Combine(Application.StartupPath, "GSTLOG.txt")
            Using sw As New StreamWriter(logFile, Mode = 0)
                sw.WriteLine(LogText)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends a timed "START/END/PHASE ..." line to the GSTR-1 auto-mode performance log
    ''' (GSTR1AUTO_PERF_LOG.txt in the program folder).
    ''' </summary>
    Public Sub Gstr1AutoPerfLog(ByVal Message As String)
        Try
            Dim logFile As String = Path.Combine(Application.StartupPath, "GSTR1AUTO_PERF_LOG.txt")
            Using sw As New StreamWriter(logFile, True)
                sw.WriteLine(Format(Now, "yyyy-MM-dd HH:mm:ss.fff") & " " & Message)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gives the first and last day of the month of DateText.
    ''' </summary>
    Public Sub ReturnDate(ByVal DateText As String, ByRef FirstDay As Date, ByRef LastDay As Date)
        Dim d As Date = CDate(DateText)
        FirstDay = DateSerial(d.Year, d.Month, 1)
        LastDay = FirstDay.AddMonths(1).AddDays(-1)
    End Sub

    ''' <summary>
    ''' Releases a COM object (Excel) so its process can end.
    ''' </summary>
    Public Sub dmReleaseObjects(ByVal obj As Object)
        Try
            If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then
                While Marshal.ReleaseComObject(obj) > 0
                End While
            End If
        Catch ex As Exception
        Finally
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
End Module

''' <summary>
''' Hides the "Printing" progress windows that printing from Excel or a report shows, so an
''' export runs without them. Only Windows has them.
''' </summary>
Public Class WindowSuppressor
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function
    Private Const SW_HIDE As Integer = 0

    Public Shared Sub SuppressPrinterDialogs()
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Exit Sub
        Try
            Dim hWnd As IntPtr = FindWindow("#32770", "Printing")
            If hWnd <> IntPtr.Zero Then ShowWindow(hWnd, SW_HIDE)
        Catch ex As Exception
        End Try
    End Sub
End Class
