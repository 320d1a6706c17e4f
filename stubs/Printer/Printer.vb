' A stand-in for the VB6 Printer object (Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6),
' which can't be had here. Only the members the program calls: Print keeps lines, NewPage starts a
' page, KillDoc drops the job and EndDoc hands the pages on to System.Drawing.Printing (the system's
' default printer). The printer's escape codes in the text are not drawn.
Imports System.Drawing.Printing

Namespace Global.Microsoft.VisualBasic.PowerPacks.Vs
End Namespace

Namespace Global.Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6

    Public Class Printer
        Public Property FontName As String = "Courier New"
        Public Property FontSize As Single = 10

        Private mPages As New List(Of List(Of String)) From {New List(Of String)}
        Private mPrintPage As Integer
        Private mPrintLine As Integer

        ' Like VB6, several items are separated by a tab.
        Public Sub Print(ParamArray args() As Object)
            Dim parts As New List(Of String)
            If args IsNot Nothing Then
                For Each a As Object In args
                    parts.Add(If(a Is Nothing, "", a.ToString()))
                Next
            End If
            Dim text As String = System.Text.RegularExpressions.Regex.Replace(String.Join(vbTab, parts), "\x1B.|[\x00-\x08\x0A-\x1F]", "")
            mPages(mPages.Count - 1).Add(text)
        End Sub

        Public Sub NewPage()
            mPages.Add(New List(Of String))
        End Sub

        Public Sub KillDoc()
            mPages = New List(Of List(Of String)) From {New List(Of String)}
        End Sub

        Public Sub EndDoc()
            Dim pages = mPages
            KillDoc()
            ' A page left empty at the end (NewPage just before EndDoc) is not printed.
            Do While pages.Count > 0 AndAlso pages(pages.Count - 1).Count = 0
                pages.RemoveAt(pages.Count - 1)
            Loop
            If pages.Count = 0 Then Return
            Using doc As New PrintDocument, fnt As New System.Drawing.Font(FontName, FontSize)
                mPrintPage = 0 : mPrintLine = 0
                doc.PrintController = New StandardPrintController
                AddHandler doc.PrintPage,
                    Sub(sender As Object, e As PrintPageEventArgs)
                        ' Lines that do not fit go on to the next sheet, as on a VB6 printer.
                        Dim y As Single = e.MarginBounds.Top
                        Dim h As Single = fnt.GetHeight(e.Graphics)
                        Dim lines = pages(mPrintPage)
                        Do While mPrintLine < lines.Count AndAlso (y + h <= e.MarginBounds.Bottom OrElse y = e.MarginBounds.Top)
                            e.Graphics.DrawString(lines(mPrintLine), fnt, System.Drawing.Brushes.Black, e.MarginBounds.Left, y)
                            y += h
                            mPrintLine += 1
                        Loop
                        If mPrintLine >= lines.Count Then
                            mPrintPage += 1
                            mPrintLine = 0
                        End If
                        e.HasMorePages = mPrintPage < pages.Count
                    End Sub
                doc.Print()
            End Using
        End Sub
    End Class

End Namespace

' The program's global Printer, as in VB6.
Module VB6PrinterObject
    Public Printer As New Global.Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6.Printer
End Module
