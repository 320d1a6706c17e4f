' Picks the printer a report goes to and prints report text files to it, working from settings
' stored in the Parameter and Parameter2 tables. JK_LoadPrinter_NET fills a printer list, asks
' SetDOSnWinPrinter_NET for the stored printer name, and passes the result on to
' JK_SetTempPrinter_NET. WindowsPrinting_NET first rewrites the text file in place through
' K_Change_Text_File_NET, then sends it line by line to the printer. TearOffReport_NET writes
' escape sequences to file number 1, so the caller must already have that file open.
Option Strict Off
Option Explicit On
Imports System.Drawing.Printing
Imports System.IO
Imports System.Data.OleDb
Partial Module ModPrintDailogDataGridView

    Public Sub TearOffReport_NET()

        ' With Resume Next, a failed query or a missing column does not stop the sub; the
        ' statements that follow still run.
        On Error Resume Next
        'TEAR OFF
        Dim RsExe As New DataTable
        Dim cnExe As New OleDb.OleDbConnection
        Call pmsOpenConnection(cnExe)
        Dim Query As String = String.Empty
        Query = "select * from parameter"
        RsExe = pmsFillTable(Query, cnExe)
        cnExe.Close()


        ' The tear-off flag and the tearspaceReport value are both read from the first row of
        ' Parameter only.
        If CBool(RsExe.Rows(0).Item("tearoffreport").ToString) = True Then
            '1st LINE OF THE REPORT
            Select Case RsExe.Rows(0).Item("tearspaceReport").ToString
                Case 0
                    'DEFAULT PRINTER
                    Print(1, Chr(27) & "j"
                          )
                ' Cases 1 to 5 add one more character after ESC "j"; case 0 sends ESC "j" alone.
                Case 1
                    '72/06
                    Print(1, Chr(27) & "j" & "$"
                          )
                Case 2
                    '72/09
                    Print(1, Chr(27) & "j" & "H"
                          )
                Case 3
                    '72/08/72
                    Print(1, Chr(27) & "j" & "l"
                          )
                Case 4
                    Print(1, Chr(27) & "j" & Chr(Val("144"))
                          )
                Case 5
                    '06/06
                    Print(1, Chr(27) & "j" & Chr(Val("180"))
                          )
                ' From here on, each case puts one or more ESC "j" Chr(216) groups in front of a
                ' lower case's sequence. For example, case 7 is one such group followed by case
                ' 1's sequence, and case 12 is two groups followed by case 0's sequence.
                Case 6
                    '06/72/06
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j"
                          )
                Case 7
                    '06/72/06/06
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & "$"
                          )
                Case 8
                    '06/72/09
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & "H"
                          )
                Case 9
                    '06/72/08/72
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & "l"
                          )
                Case 10
                    '06/72/06/120
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("144"))
                          )
                Case 11
                    '06/72/06/06/06
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("180"))
                          )
                Case 12
                    '06/72/06/06/72/06
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j"
                          )
                Case 13
                    '06/72/06/06/72/06/06
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & "$"
                          )
                Case 14
                    '06/72/06/06/72/09
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & "H"
                          )
                Case 15
                    '06/72/06/06/72/08/72
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & "l"
                          )
                Case 16
                    '06/72/06/06/72/06/120
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("144"))
                          )
                Case 17
                    '06/72/06/06/72/06/06/06
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("180"))
                          )
                ' Cases 18 to 23 use three Chr(216) groups followed by the endings of cases 0 to
                ' 5.
                Case 18
                    '06/72/06/06/72/06/06/72/06
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j"
                          )
                Case 19
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & "$"
                          )
                Case 20
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & "H"
                          )
                Case 21
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & "l"
                          )
                Case 22
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("144"))
                          )
                Case 23
                    Print(1, Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("216")) & Chr(27) & "j" & Chr(Val("180"))
                          )
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Option14 picks which stored column supplies the printer name: CShort(True) gives -1, which
    ''' selects the Windows column, and False gives 0, which selects the other one.
    ''' </summary>
    Public Sub JK_LoadPrinter_NET(ByRef rControl As Windows.Forms.ComboBox, ByVal PrintDialog As pmsFrmPrintDialogDataGridView)
        On Error Resume Next
        'how many printers are there?
        Dim i As Integer, strname As String

        'Start looking through the printers list
        For i = 0 To PrinterSettings.InstalledPrinters.Count - 1

            'Set a temp string variable to the printers name
            strname = ""
            strname = PrinterSettings.InstalledPrinters.Item(i)

            'Check if the printer name is valid, if it is show it in list box.
            If strname.Trim.Length > 0 Then
                'ADD printers here
                rControl.Items.Add(strname)
            End If
        Next


        'Get the current default printer
        Dim pSysPrinters As New PrinterSettings
        rControl.Text = ""
        rControl.Text = SetDOSnWinPrinter_NET(CShort(PrintDialog.Option14.Checked), "")
        ' If no printer name is stored, the combo falls back to the system default printer name.
        If rControl.Text.Trim = "" Then
            rControl.Text = pSysPrinters.PrinterName
        Else
            pSysPrinters.PrinterName = rControl.Text
        End If
        JK_SetTempPrinter_NET(rControl.Text)
    End Sub
    ''' <summary>
    ''' Returns Nothing when no matching Parameter2 row exists, and also in save mode. A caller that
    ''' assigns the result to a Text property then gets an empty string.
    ''' </summary>
    Public Function SetDOSnWinPrinter_NET(ByVal windows As Short, Optional ByVal PrinterName As String = "", Optional ByVal save As Boolean = False) As Object
        On Error Resume Next
        Dim Rs As New DataTable
        Dim cn As New OleDb.OleDbConnection
        pmsOpenConnection(cn)
        Dim Query As String = String.Empty
        Dim cnt As Integer = 0
        If save = False Then
            ' Matches rows whose FieldName1, once trimmed and upper-cased, is PRINTERSETTING and
            ' whose FieldValue1 is numerically 1; only the first such row is read.
            Query = "select * from Parameter2 where ltrim(rtrim(ucase(FieldName1)))='PRINTERSETTING' AND VAL(FieldValue1)=1"
            Rs = pmsFillTable(Query, cn)
            cnt = Val(Rs.Rows.Count)
            If cnt > 0 Then
                If windows = -1 Then
                    SetDOSnWinPrinter_NET = Rs.Rows(0).Item("FiledValue2").ToString
                Else
                    SetDOSnWinPrinter_NET = Rs.Rows(0).Item("FiledUsedName").ToString
                End If
            End If
        Else
            Query = "select * from Parameter2 where ltrim(rtrim(ucase(FieldName1)))='PRINTERSETTING' AND VAL(FieldValue1)=1"
            Rs = pmsFillTable(Query, cn)
            cnt = Val(Rs.Rows.Count)
            ' An update happens only when a matching row already exists; no row is ever inserted.
            If cnt > 0 Then
                If windows = -1 Then
                    'FOR WINDOWS
                    Query = "update Parameter2 Set FiledValue2='" & Replace(PrinterName, "'", "''") & "' where ltrim(rtrim(ucase(FieldName1)))='PRINTERSETTING' AND VAL(FieldValue1)=1 "
                Else
                    'FOR DOS
                    Query = "update Parameter2 Set FiledUsedName='" & Replace(PrinterName, "'", "''") & "' where ltrim(rtrim(ucase(FieldName1)))='PRINTERSETTING' AND VAL(FieldValue1)=1 "
                End If
                pmsRunQuery(Query, cn)
            End If
        End If
        cn.Close()
    End Function
    ''' <summary>
    ''' The DeviceName passed in is applied only when DefPrinterName already holds a value. On a
    ''' call where DefPrinterName is empty, the system default name is stored in DefPrinterName
    ''' instead and passed on to jkPrinterSetting.
    ''' </summary>
    Public Sub JK_SetTempPrinter_NET(ByVal DeviceName As String)
        On Error Resume Next
        'Get the current default printer
        Dim pSysPrinters As New PrinterSettings
        'When not specified, set the default printer
        If DefPrinterName = "" Then
            DefPrinterName = pSysPrinters.PrinterName
        ElseIf DeviceName <> "" Then
            pSysPrinters.PrinterName = DeviceName
        Else
            DeviceName = pSysPrinters.PrinterName
        End If
        ' jkPrinterSetting receives whatever name pSysPrinters ends up with: either the default,
        ' or DeviceName once it has been assigned.
        jkPrinterSetting.PrinterName = pSysPrinters.PrinterName
        pSysPrinters = Nothing
    End Sub
    Public Function WindowsPrinting_NET(ByVal PFRM As pmsFrmPrintDialogDataGridView, ByVal Txfile As String) As Object
        On Error Resume Next
        ' If the dialog is cancelled, the function returns Nothing and nothing is printed.
        If PFRM.CommonDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Function

        Dim cntr As Object
        Dim Wline As Object

        Dim fullpath As String
        ' Txfile is appended straight after "PRINTING" with no separator added, so it has to
        ' supply its own leading backslash if it names a file inside that folder.
        fullpath = WAreaAppPath & "\OPERATION\PRINTING" & Txfile
        ' This must run before the file is opened below, because it replaces the file on disk with
        ' a filtered copy.
        K_Change_Text_File_NET(fullpath)


        '10 CPI PRINTING
        Printer.KillDoc()
        Printer.FontSize = 10

        Printer.FontName = "Courier New"

        ' Clearing Err here means the check after FileOpen sees only an error from opening the
        ' file.
        Err.Clear()
        FileOpen(4, WAreaAppPath & "\OPERATION\PRINTING" & Txfile, OpenMode.Input)
        If Err.Number <> 0 Then Exit Function
        cntr = 1

        Dim Rs As New DataTable
        Dim cn As New OleDb.OleDbConnection
        Call pmsOpenConnection(cn)
        Dim Query As String = String.Empty
        Query = "select tearoff from Parameter"
        Rs = pmsFillTable(Query, cn)
        cn.Close()
        Do While EOF(4) = False
            Wline = LineInput(4)
            If cntr = 1 Then
                If CBool(Rs.Rows(0).Item("tearoff").ToString) = True Then
                    cntr = cntr + 1
                Else
                    Printer.Print(Wline)
                End If
            Else
                Printer.Print(Wline)
            End If
        Loop
        FileClose(4)
        ' The page is ended and the document closed only after the whole file has been read.
        Call Printer.NewPage()
        Call Printer.EndDoc()


    End Function


    Public Sub K_Change_Text_File_NET(ByRef fname As String)
        On Error Resume Next
        Err.Clear()
        Dim Str1 As String 'readline storage variable
        Dim Str2 As String 'string value returned by function (after removing invchar)
        Dim new_file_name As Object 'new temp file name
        Dim fp As Object 'filesystem object
        Dim f1 As Object 'actual old file param
        Dim f0 As Object 'temp new file param
        ' The temporary file sits in the same folder as fname. For example, C:\A\r.txt gives
        ' C:\A\kk1.txt, and an existing kk1.txt there is overwritten.
        new_file_name = Mid$(fname, 1, InStrRev(fname, "\") - 1) & "\kk1.txt"
        fp = CreateObject("Scripting.FileSystemObject")
        ' Mode 1 opens the file for reading, and 0 means it is not created when it is missing. A
        ' failure to open leaves the original file untouched.
        f1 = fp.OpenTextFile(fname, 1, 0)
        If Err.Number <> 0 Then Exit Sub
        f0 = fp.createTextFile(new_file_name, True)
        Do While f1.AtEndOfStream <> True
            Str1 = f1.readline
            ' Each line passes through K_Check_Invalid_Char1_NET before it is written to the
            ' temporary file.
            Str2 = K_Check_Invalid_Char1_NET(Str1, "")
            f0.writeline(Str2)
            Str1 = ""
        Loop
        f1.Close()
        ' Err has not been cleared since the open, so any error raised while copying keeps the
        ' original file and abandons the copy.
        If Err.Number <> 0 Then
            f0.Close()
            Exit Sub
        End If
        ' The original is deleted and the copy closed before the rename, so the filtered copy
        ' takes over the original name.
        fp.deletefile(fname, True)
        f0.Close()
        Rename(new_file_name, fname)
        fp = Nothing
    End Sub
End Module
