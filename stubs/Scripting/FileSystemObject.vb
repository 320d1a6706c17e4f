' Stand-in for the Windows Scripting Runtime's FileSystemObject (ProgId "Scripting.FileSystemObject",
' late-bound by the print code): FileExists, OpenTextFile, CreateTextFile, DeleteFile and the
' TextStream members AtEndOfStream, ReadLine, WriteLine and Close, over System.IO.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Global.Scripting

    <ComVisible(True), ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject

        Private Shared Function LocalPath(path As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c Then Return path.Replace("\"c, "/"c)
            Return path
        End Function

        Public Function FileExists(FileSpec As String) As Boolean
            Return File.Exists(LocalPath(FileSpec))
        End Function

        ''' <summary>IOMode 1 reads, 2 writes, 8 appends; Format 0 is ASCII (read here as the
        ''' system's default encoding), -1 Unicode.</summary>
        Public Function OpenTextFile(FileName As String, Optional IOMode As Integer = 1, Optional Create As Boolean = False,
                                     Optional Format As Integer = 0) As TextStream
            Dim path As String = LocalPath(FileName)
            Dim enc As Text.Encoding = If(Format = -1, Text.Encoding.Unicode, Text.Encoding.Default)
            If IOMode = 1 Then Return New TextStream(New StreamReader(path, enc))
            If Not Create AndAlso Not File.Exists(path) Then Throw New FileNotFoundException("File not found", path)
            Return New TextStream(New StreamWriter(path, IOMode = 8, enc))
        End Function

        Public Function CreateTextFile(FileName As String, Optional Overwrite As Boolean = True, Optional Unicode As Boolean = False) As TextStream
            Dim path As String = LocalPath(FileName)
            If Not Overwrite AndAlso File.Exists(path) Then Throw New IOException("File already exists: " & path)
            Return New TextStream(New StreamWriter(path, False, If(Unicode, Text.Encoding.Unicode, Text.Encoding.Default)))
        End Function

        Public Sub DeleteFile(FileSpec As String, Optional Force As Boolean = False)
            Dim path As String = LocalPath(FileSpec)
            If Force AndAlso File.Exists(path) Then File.SetAttributes(path, FileAttributes.Normal)
            ' A missing file passes silently here, as File.Delete does, whereas the Scripting
            ' Runtime raises a file-not-found error; a wildcard name is not expanded either.
            File.Delete(path)
        End Sub
    End Class

    Public Class TextStream
        Private ReadOnly _reader As StreamReader
        Private ReadOnly _writer As StreamWriter

        Friend Sub New(reader As StreamReader)
            _reader = reader
        End Sub

        Friend Sub New(writer As StreamWriter)
            _writer = writer
        End Sub

        Public ReadOnly Property AtEndOfStream As Boolean
            Get
                ' A stream opened for writing gives True here; the Scripting Runtime raises an
                ' error instead.
                Return _reader Is Nothing OrElse _reader.Peek() < 0
            End Get
        End Property

        Public Function ReadLine() As String
            Return _reader.ReadLine()
        End Function

        Public Sub WriteLine(Optional Text As String = "")
            _writer.Write(Text & vbCrLf)
        End Sub

        Public Sub Close()
            If _reader IsNot Nothing Then _reader.Close()
            If _writer IsNot Nothing Then _writer.Close()
        End Sub
    End Class

End Namespace
