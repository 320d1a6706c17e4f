' Opens an Excel workbook through late-bound COM automation so that later report code can work
' with it. dmOpenExcelWorkbookWithRetry checks the file and starts a hidden Excel instance without
' alerts, events or macros. It then calls dmTryOpenExcelWorkbook, which falls back from a normal
' open to a repair open and then to protected view. A failed attempt shuts that Excel instance
' down and waits before the next one, and the combined error text goes back through the ByRef
' message.
Imports System.IO
Imports System.Runtime.InteropServices
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Threading

Partial Module pmsMdlGSTReports

    'excel variables

    Private Function dmGetBestGstr1TemplatePath(ByVal targetPath As String) As String

        ' Returns the path only when it is non-blank and the file exists; otherwise it returns an
        ' empty string, so callers test for "" rather than Nothing.
        If targetPath IsNot Nothing AndAlso targetPath.Trim() <> "" AndAlso IO.File.Exists(targetPath) Then Return targetPath

        Return ""

    End Function

    ''' <summary>
    ''' Returns only a success flag; the opened workbook stays in the Workbooks collection of the
    ''' Excel instance passed in. The error message is overwritten by the first failure and appended
    ''' to by the later ones, so it reads in the order the tries were made.
    ''' </summary>
    Private Function dmTryOpenExcelWorkbook(ByVal oMExcel As Object, ByVal exPath As String, ByRef openErrorMessage As String) As Boolean

        Dim oMExcela As Object = oMExcel
        Dim oMBook As Object = Nothing

        Try
            oMBook = oMExcela.Workbooks.Open(Filename:=exPath, UpdateLinks:=0, ReadOnly:=False, IgnoreReadOnlyRecommended:=True, AddToMru:=False, Local:=True)
            Return True

        Catch exNormal As COMException
            openErrorMessage = "Normal open failed. HResult=" & Hex(exNormal.HResult) & " " & exNormal.Message
            asCreateLog(vbCrLf & Now.ToString & " dmTryOpenExcelWorkbook: " & openErrorMessage & vbCrLf & exPath, 0)
        Catch exNormal As Exception
            openErrorMessage = "Normal open failed. " & exNormal.Message
            asCreateLog(vbCrLf & Now.ToString & " dmTryOpenExcelWorkbook: " & openErrorMessage & vbCrLf & exPath, 0)
        End Try

        ' The repair open runs only after the normal open has thrown, because a successful normal
        ' open returns at once.
        Try
            'CorruptLoad 1 = xlRepairFile
            oMBook = oMExcela.Workbooks.Open(Filename:=exPath, UpdateLinks:=0, ReadOnly:=False, IgnoreReadOnlyRecommended:=True, AddToMru:=False, Local:=True, CorruptLoad:=1)
            Return True
        Catch exRepair As COMException
            openErrorMessage = openErrorMessage & " | Repair open failed. HResult=" & Hex(exRepair.HResult) & " " & exRepair.Message
            asCreateLog(vbCrLf & Now.ToString & " dmTryOpenExcelWorkbook: Repair open failed. " & openErrorMessage & vbCrLf & exPath, 0)
        Catch exRepair As Exception
            openErrorMessage = openErrorMessage & " | Repair open failed. " & exRepair.Message
            asCreateLog(vbCrLf & Now.ToString & " dmTryOpenExcelWorkbook: Repair open failed. " & openErrorMessage & vbCrLf & exPath, 0)
        End Try

        Try
            ' Opening in protected view and then calling Edit switches the window to an editable
            ' workbook; the window wrapper is released because only the workbook is needed
            ' afterwards.
            Dim oMProtectedWindow As Object = oMExcela.ProtectedViewWindows.Open(Filename:=exPath, AddToMru:=False)
            oMProtectedWindow.Edit()
            dmReleaseObjects(oMProtectedWindow)
            Return True
        Catch exProtectedView As COMException
            openErrorMessage = openErrorMessage & " | Protected view open failed. HResult=" & Hex(exProtectedView.HResult) & " " & exProtectedView.Message
            asCreateLog(vbCrLf & Now.ToString & " dmTryOpenExcelWorkbook: Protected view open failed. " & openErrorMessage & vbCrLf & exPath, 0)
        Catch exProtectedView As Exception
            openErrorMessage = openErrorMessage & " | Protected view open failed. " & exProtectedView.Message
            asCreateLog(vbCrLf & Now.ToString & " dmTryOpenExcelWorkbook: Protected view open failed. " & openErrorMessage & vbCrLf & exPath, 0)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Makes up to five attempts, each with a fresh Excel instance. For example, three failures
    ''' followed by a success log attempts 1 to 3 and return True, with oMExcel holding the fourth
    ''' instance.
    ''' </summary>
    Private Function dmOpenExcelWorkbookWithRetry(ByRef oMExcel As Object, ByVal exPath As String, ByRef openErrorMessage As String) As Boolean

        Dim iRetryCount As Integer = 0

        While iRetryCount < 5
            Try
                ' A missing, blank or zero-length file returns False at once without retrying,
                ' because waiting would not change the result.
                If exPath Is Nothing OrElse exPath.Trim() = "" OrElse Not IO.File.Exists(exPath) Then
                    openErrorMessage = "Workbook file does not exist: " & exPath
                    Return False
                End If

                Dim oFInfo As New System.IO.FileInfo(exPath)
                If oFInfo.Length = 0 Then
                    openErrorMessage = "Workbook file is empty: " & exPath
                    Return False
                End If

                ' Clears the read-only attribute so that the ReadOnly:=False open can later save
                ' over the file.
                If (oFInfo.Attributes And System.IO.FileAttributes.ReadOnly) = System.IO.FileAttributes.ReadOnly Then
                    oFInfo.Attributes = oFInfo.Attributes And Not System.IO.FileAttributes.ReadOnly
                End If

                oMExcel = CreateObject("Excel.Application")
                oMExcel.Visible = False
                oMExcel.DisplayAlerts = False
                oMExcel.EnableEvents = False
                oMExcel.AskToUpdateLinks = False
                ' Value 3 is Office's force-disable setting for automation security, so macros in
                ' the workbook do not run while it is opened.
                oMExcel.AutomationSecurity = 3

                If Not dmTryOpenExcelWorkbook(oMExcel, exPath, openErrorMessage) Then
                    asCreateLog(vbCrLf & Now.ToString & " dmOpenExcelWorkbookWithRetry: attempt " & (iRetryCount + 1).ToString & " failed for " & exPath & vbCrLf & openErrorMessage, 0)
                    iRetryCount += 1
                    ' Quit and release are wrapped so that a dead or half-started Excel instance
                    ' cannot stop the loop; oMExcel is then cleared so that the next attempt
                    ' starts from Nothing.
                    Try
                        oMExcel.Quit()
                        dmReleaseObjects(oMExcel)
                    Catch
                    End Try
                    oMExcel = Nothing
                    Thread.Sleep(1000)
                    Continue While
                End If

                ' Excel's main window handle is passed to ShowWindow with 0 before success is
                ' reported, even though Visible was already set to False.
                Dim iHwnd As IntPtr = Convert.ToInt32(oMExcel.Hwnd)
                ShowWindow(iHwnd, 0)
                Return True

            Catch exOpen As COMException
                openErrorMessage = "HResult=" & Hex(exOpen.HResult) & " " & exOpen.Message
                asCreateLog(vbCrLf & Now.ToString & " dmOpenExcelWorkbookWithRetry: attempt " & (iRetryCount + 1).ToString & " failed for " & exPath & vbCrLf & openErrorMessage, 0)
                iRetryCount += 1
                Try
                    If oMExcel IsNot Nothing Then
                        oMExcel.Quit()
                        dmReleaseObjects(oMExcel)
                    End If
                Catch
                End Try
                oMExcel = Nothing
                Thread.Sleep(1000)
            Catch exOpen As Exception
                openErrorMessage = exOpen.Message
                asCreateLog(vbCrLf & Now.ToString & " dmOpenExcelWorkbookWithRetry: attempt " & (iRetryCount + 1).ToString & " failed for " & exPath & vbCrLf & openErrorMessage, 0)
                iRetryCount += 1
                Try
                    If oMExcel IsNot Nothing Then
                        oMExcel.Quit()
                        dmReleaseObjects(oMExcel)
                    End If
                Catch
                End Try
                oMExcel = Nothing
                ' Non-COM failures wait 500 ms before the next attempt, while COM failures wait
                ' 1000 ms.
                Thread.Sleep(500)
            End Try
        End While

        ' Reached only after five failed attempts, with openErrorMessage holding the text from the
        ' last one.
        Return False

    End Function

    ''' <summary>
    ''' Only clears the caller's variable through ByRef; no Quit or COM release call is made here.
    ''' </summary>
    Private Sub dmSafeCleanupExcel(ByRef oMExcel As Object)

        'release excel object instances
        oMExcel = Nothing

    End Sub

End Module
