Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.VisualBasic.PowerPacks
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Partial Module ModPrintDailogDataGridView

    Public DefPrinterName As String = ""
    Public jkPrinterSetting As New System.Drawing.Printing.PrinterSettings
    ''' <summary>
    ''' Shows the grid print dialog modally, reads the user's choices from its controls and sends
    ''' the report to the option picked: dot printer, saved text file, preview form, append to a
    ''' file, text editor, formatted preview or Windows printing. The function is typed String, so
    ''' the Boolean results become "True" or "False", while the two Exit Function paths return
    ''' Nothing.
    ''' </summary>
    Public Function dorlelioPrintDailog_NET(ByVal parantForm As Object, ByVal FirstGridCurrentRowIndex As Integer, ByVal FirstGridRowCount As Integer _
                                  , ByVal FirstGrid As DataGridView, Optional ByVal SecondGrid As DataGridView = Nothing _
                                  , Optional ByVal SecondGridCurrentRowIndex As Integer = 0, Optional ByVal secondGridRowCount As Integer = 0, Optional ByVal tag As String = "", Optional ByVal title As String = "") As String

        ' Under Resume Next, a failing statement is skipped and the run goes on; the Err.Number
        ' test at the end is the only place where a skipped error turns the result into "False".
        On Error Resume Next

        ' Because MenuDisp is set to 100 here, each later MenuDisp test takes the 100 branch,
        ' which sets fUnderScore to 1 and then PPrnDlgClsV to 1.
        MenuDisp = 100
        Dim F As Object
        Dim PntTitle As Object
        Dim typeCmd As Object
        Dim PNoOfRow As Object
        Dim PRowTitle As Object
        Dim PHdrRow As Short
        Dim PAlign As Object
        Dim PTrailorAlign As Short
        Dim fUnderScore As Object
        Dim shellcmd As Object
        Dim editcmd As Object
        Dim PBreakText As String
        Dim PPrnDlgClsV As Object
        Dim jkOption1 As Short
        Dim jkOption8 As Short

        Dim pf1, pf5, pf2, pf7 As Integer
        ' The dialog gets the caller's row index, row count, tag and title through its labels and
        ' Tag, and the parent form goes into shared module state before the dialog is shown.
        Dim PrintFormf As pmsFrmPrintDialogDataGridView = New pmsFrmPrintDialogDataGridView()
        PrintFormf.Label14.Text = FirstGridCurrentRowIndex
        PrintFormf.Label15.Text = FirstGridRowCount
        PrintFormf.Tag = tag
        PrintFormf.lblTitle.Text = title
        mdlCommon.PTempFormforPrint = parantForm


        ' ShowDialog blocks until the dialog closes, and the dialog reports its choice in
        ' lblPrintOrClose, where "1" means print and any other text means close.
        PrintFormf.ShowDialog(parantForm)
        'Begin Printing if command set to print(i.e. 1).
        If PrintFormf.lblPrintOrClose.Text <> "1" Then
            PrintFormf.Close()
            PrintFormf = Nothing
            Return False
        Else
            ' A leftover DosPrintRecNotFound.txt from an earlier run is removed before this run
            ' starts.
            If System.IO.File.Exists(Application.StartupPath & "\" & "DosPrintRecNotFound.txt") = True Then
                System.IO.File.Delete(Application.StartupPath & "\" & "DosPrintRecNotFound.txt")
            End If

        End If
        Dim PrintReportCount As Integer = 0
        PPrnDlgClsV = 0
        Dim Forwrd As Boolean

        ' CheckState 1 is Checked, and each tick box becomes a Boolean and then a 0/1 flag (pf1,
        ' pf2, pf5, pf7), which the formatted preview call later receives as plain integers.
        If PrintFormf.Check1.CheckState = 1 Then
            Forwrd = True
        Else
            Forwrd = False
        End If
        Dim BF, CF, AF, GF As Boolean
        If PrintFormf.Check7.CheckState = 1 Then
            GF = True
        Else
            GF = False
        End If

        If GF Then
            pf7 = 1
        Else
            pf7 = 0
        End If
        If Forwrd Then
            pf1 = 1
        Else
            pf1 = 0
        End If

        If PrintFormf.Check2.CheckState = 1 Then
            BF = True
        Else
            BF = False
        End If
        If BF Then
            pf2 = 1
        Else
            pf2 = 0
        End If

        If PrintFormf.Check5.CheckState = 1 Then
            AF = True
        Else
            AF = False
        End If
        If AF Then
            pf5 = 1
        Else
            pf5 = 0
        End If
        If PrintFormf.Option1.Checked = True Then
            jkOption1 = 1
        ElseIf PrintFormf.Option2.Checked = True Then
            jkOption1 = 2
        End If
        ' Check3 is made to follow the break text, so any non-blank Text1 ticks it and blank or
        ' all-space text clears it; CF therefore shows whether break text exists.
        If Trim(PrintFormf.Text1.Text) <> "" Then
            PrintFormf.Check3.CheckState = 1
        Else
            PrintFormf.Check3.CheckState = 0
        End If

        If PrintFormf.Check3.CheckState = 1 Then
            CF = True
        Else
            CF = False
        End If

        'Code for Find Out which Option Button has been selected for Fit to Page Size or Referance of Cursor Position.
        If PrintFormf.Option8.Checked = True Then
            jkOption8 = 1
        ElseIf PrintFormf.Option8.Checked = True Then
            jkOption8 = 2
        End If

        'Code for Find Out Text for Page Break from Text Box.
        PBreakText = LTrim(RTrim(PrintFormf.Text1.Text))
        PRowTitle = PrintFormf.Text2.Text
        PAlign = Val(PrintFormf.Text3.Text)
        ' The trailer alignment is six times the Text3 value, cut toward zero, so "2.5" gives 15
        ' and non-numeric text gives Val 0 and so 0.
        PTrailorAlign = CShort(Fix(PAlign * 6))
        ' Val reads only the leading number, so a header-row text of "3 rows" gives 3 and empty
        ' text gives 0.
        PHdrRow = CShort(Val(PrintFormf.ComboBox2.Text))

        fUnderScore = 0
        Dim CtrlFGrid As DataGridView
        If MenuDisp = 100 Then
            CtrlFGrid = PrintFormf.PTempFormforPrint
            fUnderScore = 1
        ElseIf MenuDisp = 1000 Then
            CtrlFGrid = PrintFormf.PTempFormforPrint
            fUnderScore = 1

        ElseIf MenuDisp = 10000 Then
            CtrlFGrid = PrintFormf.PTempFormforPrint
            fUnderScore = 1

        ElseIf MenuDisp = 20000 Then
            CtrlFGrid = PrintFormf.PTempFormforPrint
            fUnderScore = 1
        End If

        ' The reprint label has no statements in this block, and nothing in this function jumps to
        ' it.
        If PrintFormf.Check6.CheckState = 1 Then
reprint:

        End If
        ' The pages report is built before any output branch runs, except when preview (Option14)
        ' is chosen, and setting PPrnDlgClsV to 1 opens the output branches below.
        If fUnderScore = 1 Then
            If PrintFormf.Option14.Checked = False Then
                Call PrintPagesReport_NET(PrintFormf, FirstGrid, title)
            End If
            PPrnDlgClsV = 1

        End If
        ' A MenuDisp outside the four known values also sets PPrnDlgClsV to 1, so printing goes
        ' ahead anyway.
        If (MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000) Then

        Else
            PPrnDlgClsV = 1
        End If

        ' Code for Store Report in print.txt File
        If Len(LTrim(RTrim(PFile))) > 0 Then
        Else
            ' The default name starts with a backslash so it can be joined straight onto folder
            ' paths, for example WAreaAppPath "C:\App" gives "C:\App\print.txt".
            PFile = "\print.txt"
        End If
        If Len(LTrim(RTrim(PFile))) > 0 Then
        Else
            PFile = "\print.txt"
        End If
        'Code for Find Out Number of Copy to be Printed.
        PNoOfRow = Val(PrintFormf.Text4.Text)

        ' Code for to Print Report According to Option Button Clicked.
        If PPrnDlgClsV > 0 Then
            'Option One For Windows Printing.
            If PrintFormf.Option6.Checked = True Then
                'Code for Regular Printer Dot Printer.

                Dim JKspeedPFolder As String = WAreaAppPath & "\OPERATION"
                ' OPERATION is made first and then OPERATION\PRINTING, so st points into a folder
                ' that exists.
                If Not Directory.Exists(JKspeedPFolder) Then
                    Directory.CreateDirectory(JKspeedPFolder)
                End If
                JKspeedPFolder = WAreaAppPath & "\OPERATION\PRINTING"
                If Not Directory.Exists(JKspeedPFolder) Then
                    Directory.CreateDirectory(JKspeedPFolder)
                End If
                Dim st As String = ""
                ' Dot-printer output and save (SaveReport) read OPERATION\PRINTING, while append and
                ' edit use WAreaAppPath & PFile.
                st = JKspeedPFolder & PFile
                ' Without speed1.exe, a batch file copies the report to the printer device; with
                ' it, speed1 is started with the report path. Each case logs whether printconf.txt
                ' exists, so "0-1" means no speed1 and no printconf, and "1-2" means speed1
                ' present and printconf found.
                If System.IO.File.Exists(WAreaAppPath & "\speed1.exe") = False Then
                    If System.IO.File.Exists(Application.StartupPath & "\PRINTPRINTER_LOG.txt") = True Then
                        System.IO.File.Delete(Application.StartupPath & "\PRINTPRINTER_LOG.txt")
                    End If
                    If System.IO.File.Exists(Application.StartupPath & "\printconf.txt") = False Then
                        Dim oSW As New StreamWriter(Application.StartupPath & "\PRINTPRINTER_LOG.txt")
                        oSW.Write("0-1. " & Application.StartupPath & "\printconf.txt: NOT FOUND, " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                        oSW.Close()
                    Else
                        Dim oSW As New StreamWriter(Application.StartupPath & "\PRINTPRINTER_LOG.txt")
                        oSW.Write("0-2. " & Application.StartupPath & "\printconf.txt: FOUND, " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                        oSW.Close()
                    End If
                    ' The quotes keep a path with spaces as one argument, and "> prn" redirects
                    ' Type's output to the DOS printer device.
                    typeCmd = "Type """ & st & """ > prn"
                    ' File number 3 is reused, and OpenMode.Output overwrites Append.bat on every
                    ' run.
                    FileOpen(3, WAreaAppPath & "\Append.bat", OpenMode.Output)
                    PrintLine(3, "@Echo off")
                    PrintLine(3, typeCmd)
                    FileClose(3)
                    shellcmd = WAreaAppPath & "\append.bat"
                Else
                    If System.IO.File.Exists(Application.StartupPath & "\PRINTPRINTER_LOG.txt") = True Then
                        System.IO.File.Delete(Application.StartupPath & "\PRINTPRINTER_LOG.txt")
                    End If
                    If System.IO.File.Exists(Application.StartupPath & "\printconf.txt") = False Then
                        Dim oSW As New StreamWriter(Application.StartupPath & "\PRINTPRINTER_LOG.txt")
                        oSW.Write("1-1. " & Application.StartupPath & "\printconf.txt: NOT FOUND, " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                        oSW.Close()
                    Else
                        Dim oSW As New StreamWriter(Application.StartupPath & "\PRINTPRINTER_LOG.txt")
                        oSW.Write("1-2. " & Application.StartupPath & "\printconf.txt: FOUND, " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                        oSW.Close()
                    End If
                    shellcmd = WAreaAppPath & "\speed1 " & st
                End If
                ' Shell style 3 is AppWinStyle.MaximizedFocus; Shell returns the new process id at
                ' once without waiting, and that id goes into F for the log.
                F = Shell(CType(shellcmd, String), 3)
                If System.IO.File.Exists(Application.StartupPath & "\speed1_LOG.txt") = True Then
                    System.IO.File.Delete(Application.StartupPath & "\speed1_LOG.txt")
                End If
                ' speed1_LOG.txt is deleted and written again on each run, holding only the latest
                ' command and process id.
                Dim oSWLog As New StreamWriter(Application.StartupPath & "\speed1_LOG.txt")
                oSWLog.Write("1. File Name= " & shellcmd & " " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                oSWLog.WriteLine()
                oSWLog.Write("2. Process Id = " & F & " " & Format(Now, "dd/MM/yyyy hh:mm:ss tt"))
                oSWLog.Close()

            ElseIf PrintFormf.Option7.Checked = True Then

                'Code for write to text file on Drive C.
                PrintFormf.CommonDialog1Save.InitialDirectory = WAreaAppPath
                PrintFormf.CommonDialog1Save.Filter = "Text files (*.txt)|*.txt"
                PrintFormf.CommonDialog1Save.DefaultExt = "txt"
                PrintFormf.CommonDialog1Save.ShowDialog()
                PntTitle = PrintFormf.CommonDialog1Save.FileName

                ' SaveReport writes the chosen file, and cancelling the dialog leaves FileName
                ' empty, which clears PFile and ends the function without a status.
                If PntTitle <> "" Then
                    PrintFormf.SaveReport(PntTitle)
                Else
                    PFile = ""
                    Exit Function
                End If

            ElseIf PrintFormf.Option10.Checked = True Then
                ' The preview form is shown modally, so the function waits here until it closes.
                Dim fpreview As DorlelioFrmPreview = New DorlelioFrmPreview()
                fpreview.ShowDialog()
            ElseIf PrintFormf.Option11.Checked = True Then

                'Code for append Report To PRINT.TXT.
                PrintFormf.CommonDialog1Save.InitialDirectory = WAreaAppPath
                PrintFormf.CommonDialog1Save.Filter = "Text files (*.txt)|*.txt"
                PrintFormf.CommonDialog1Save.DefaultExt = "txt"
                PrintFormf.CommonDialog1Save.ShowDialog()
                PntTitle = PrintFormf.CommonDialog1Save.FileName

                If PntTitle <> "" Then
                    ' ">>" appends the report to the chosen file instead of overwriting it, for
                    ' example Type "C:\App\print.txt" >> "D:\out.txt" when PFile is "\print.txt".
                    typeCmd = ("Type """ & WAreaAppPath & PFile & """ >> """) + PntTitle + """"
                    FileOpen(3, WAreaAppPath & "\Append.bat", OpenMode.Output)
                    PrintLine(3, typeCmd)
                    FileClose(3)
                    shellcmd = WAreaAppPath & "\append.bat"
                    ' The batch runs hidden, and because Shell does not wait, the append may still
                    ' be running when PFile is cleared below.
                    F = Shell(CType(shellcmd, String), AppWinStyle.Hide)
                Else
                    PFile = ""
                    Exit Function
                End If
            ElseIf PrintFormf.Option13.Checked = True Then
                'Code for for Edit Text File.
                editcmd = WArea & "\edit.com " & WAreaAppPath & PFile
                ' edit.com is started from WArea with the report path as its argument, in the same
                ' maximized focused window style as the printer branch.
                F = Shell(CType(editcmd, String), 3)
            ElseIf PrintFormf.Option14.Checked = True Then
                'Code for Preview Report.
                If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
                    Dim PR1, PR2, PR3, PR4, PR5, PR6, PR7, PR8, PR9 As Object
                    PR1 = pf1
                    PR2 = pf2
                    PR3 = 0
                    PR4 = pf5
                    PR5 = 0
                    PR6 = "F"
                    PR7 = 10
                    ' Orientation is coded 2 for landscape and 1 for portrait, and it is passed on
                    ' as the last argument of the formatted preview.
                    PR8 = If(PrintFormf.RdbLandScape.Checked = True, 2, 1)
                    PR9 = title
                    If PrintFormf.Check9.CheckState = CheckState.Checked Then
                        ' The formatted preview runs only when Check9 is ticked, and with it clear
                        ' this option produces no output, since the pages report was also skipped
                        ' above.
                        RG_FormattedGridPrintPreview_Net("grid_WithFormat.rpt", FirstGrid, PR9, pf1, pf2, 0, pf5, 0, "", 0, PR8)
                    Else
                    End If
                Else

                End If


            ElseIf PrintFormf.Option15.Checked = True Then
                'Code for call common Dialog Box fro Printing.
                WindowsPrinting_NET(PrintFormf, PFile)

            ElseIf PrintFormf.Option16.Checked = True Then
                'Code for if Print to File Option Select Then.
            End If
        Else
            ' This message appears only when PPrnDlgClsV stayed 0, meaning no output branch was
            ' enabled.
            MsgBox("Error During Printing" & Chr(13) & "  Not Completed  ")
        End If
        ' PFile is cleared so that the next call falls back to "\print.txt" unless something sets
        ' it again.
        PFile = ""

        ' Err keeps the last error raised under Resume Next, so an error in any step above makes
        ' the result "False".
        If Err.Number <> 0 Then Return False
        Return True
    End Function
End Module
