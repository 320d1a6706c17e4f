Imports System.IO

''' <summary>
''' Logs the runtime errors the report routines trap.
''' </summary>
Public Class clsPmsErrorLog
    ''' <summary>
    ''' Appends the error (number, text, routine, time) to PMSERROR_LOG.txt in the program folder.
    ''' ShowMessage True also tells the user, as the routines that give up after the error ask.
    ''' </summary>
    Public Sub pmsRuntimeExceptionTracker(ByVal err As ErrObject, ByVal ProcName As String, Optional ByVal ShowMessage As Boolean = False)
        Dim errText As String = ""
        Try
            If err IsNot Nothing Then errText = "Error " & err.Number & ": " & err.Description
            Dim logFile As String = Path.Combine(Application.StartupPath, "PMSERROR_LOG.txt")
            Using sw As New StreamWriter(logFile, True)
                sw.WriteLine(Now.ToString & " [" & ProcName & "] " & errText)
            End Using
        Catch ex As Exception
        End Try
        If ShowMessage Then
            MsgBox(errText & vbCrLf & "In: " & ProcName, MsgBoxStyle.Critical, "Error")
        End If
    End Sub
End Class
