' Exports a composition dealer's GSTR-4 data into a timestamped copy of the offline utility
' workbook. The company's party type gates the run. The template is then found or moved into the
' OPERATION folder, copied under a new name and opened in Excel through late binding. For PMS or
' JMS projects, a selection form sets three flags that are passed to the first two filler calls.
' Sheets are then written in workbook order: each filler call reloads the shared table dtPGSTR3,
' and the copy call after it writes that table to the sheet at the given position.
Imports System.IO
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Diagnostics.Eventing.Reader
Imports Microsoft.VisualBasic.FileIO
Imports CrystalDecisions.Shared


Partial Module pmsMdlGSTReports
#Region "GSTR-4 INV"
    ''' <summary>
    ''' Fills the GSTR-4 workbook one sheet at a time from the grid and the company database, and
    ''' returns an empty string, or Nothing when a step fails.
    ''' </summary>
    Public Function MR_GenerateExcelForGSTR4_Vr1_5(dg As DataGridView, lbl As Label, FromDate As Date, ToDate As Date)
        ' A failing step, such as a missing company row, an Excel error or a failed file copy or
        ' move, ends the export with its message: Excel and the connection are released, and the
        ' result is Nothing, not the "" of a finished run.
        On Error GoTo DataFailed

        Dim ld As New Collections.Specialized.ListDictionary
        Dim dt As New DataTable
        Dim dtPGSTR3 As New DataTable
        Dim dtTXOSGSTR4 As New DataTable
        Dim dtComposition As New DataTable

        Dim dtPUGSTR3 As New DataTable

        Dim DtSesExcel As New DataSet
        Dim Ects As String = ""

        Dim tms As Integer
        Dim CONNCMP As New OleDbConnection
        pmsOpenConnection(CONNCMP)

        dtComposition = pmsFillTable("select partytype from Company", CONNCMP)
        tms = txcNum(dtComposition.Rows(0).Item("partytype"))
        ' Only a party type that converts to 1 lets the export go on. Any other value closes the
        ' connection and leaves the function with no result set, so it returns Nothing.
        If tms <> 1 Then
            MsgBox("Your Organisation in not of Composition Type, Exiting!", MsgBoxStyle.Information, "Report Cancel")
            CONNCMP.Close()
            Exit Function
        End If
        ' When the OPERATION copy is missing, the startup folder is checked. With no template
        ' there, or with only an older one such as v2.2 and no v3.2, a message is shown and the
        ' run stops.
        If (File.Exists(Application.StartupPath & "\OPERATION\GSTR_4_Offline_Utility_v3.2.xls") = False) Then
            'Lines added for gstr4 v2.1 which introduce from 18/11/2018, start
            If (File.Exists(Application.StartupPath & "\GSTR_4_Offline_Utility_v2.1.xls") = False And File.Exists(Application.StartupPath & "\GSTR_4_Offline_Utility_v2.2.xls") = False And File.Exists(Application.StartupPath & "\GSTR_4_Offline_Utility_v2.3.xls") = False And File.Exists(Application.StartupPath & "\GSTR_4_Offline_Utility_v3.2.xls") = False) Then
                'end
                MessageBox.Show("FILE: GSTR_4_Offline_Utility_v3.2.xls Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                CONNCMP.Close()
                Exit Function
            ElseIf (File.Exists(Application.StartupPath & "\GSTR_4_Offline_Utility_v2.1.xls") = True Or File.Exists(Application.StartupPath & "\GSTR_4_Offline_Utility_v2.2.xls") = True Or File.Exists(Application.StartupPath & "\GSTR_4_Offline_Utility_v2.3.xls") = True) And File.Exists(Application.StartupPath & "\GSTR_4_Offline_Utility_v3.2.xls") = False Then
                MessageBox.Show(" You have older Version of Excel " & vbNewLine & "FILE: GSTR_4_Offline_Utility_v3.2.xls Not Exist in PMS." & vbNewLine & "Please copy this file under folder:-" & Application.StartupPath)
                CONNCMP.Close()
                Exit Function
            End If
            ' Both checks above failed, so v3.2 is in the startup folder. CreateDirectory makes
            ' OPERATION if needed before the move.
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
            File.Move(Application.StartupPath & "\GSTR_4_Offline_Utility_v3.2.xls", Application.StartupPath & "\OPERATION\GSTR_4_Offline_Utility_v3.2.xls")
        End If


        If Not Directory.Exists(Application.StartupPath & "\OPERATION\GSTUPDATE") Then
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION\GSTUPDATE")
        End If

        ' The name joins the date as ddMMMyy with the time as HHmmss (24-hour clock). A name that
        ' repeats reaches the prompt below.
        Dim fpath As String = Application.StartupPath & "\OPERATION\GSTUPDATE\" & LTrim(RTrim("GSTR_4_Excel_Utility" & Format(cdt2, "ddMMMyy") & TimeOfDay.ToString("HH:mm:ss").Replace(":", ""))) & ".xls"

        ' Excel starts before the replace prompt, so the No answer has to quit it as well as close
        ' the connection.
        Dim excel As Object = CreateObject("Excel.Application")
        If (File.Exists(fpath) = True) Then
            Dim opt As DialogResult = MessageBox.Show("GST Returns:- GSTR4_EXCEL_SHEET Already Exist." & vbNewLine & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If (opt = Windows.Forms.DialogResult.No) Then
                excel.Quit()
                CONNCMP.Close()
                Exit Function
            End If
        End If

        ' The True argument lets the copy overwrite a file of the same name that the user agreed
        ' to replace.
        File.Copy(Application.StartupPath & "\OPERATION\GSTR_4_Offline_Utility_v3.2.xls", fpath, True)

        excel.Workbooks.Open(fpath)

        Dim pt As String
        pt = ""
        pt = MR_PMSPROJECTTYPE(CONNCMP)

        Dim x, abb, c As Integer
        x = 0
        abb = 0
        c = 0

        ' For other project types, x, abb and c stay 0 and the selection form is never shown.
        If UCase(pt) = "PMS" Or UCase(pt) = "JMS" Then
            Dim d1 As String = "BY RECEIVING NO AND RECEIVING DATE,BY INVOICE NO AND INVOICE DATE,BY RECEIVING NO AND INVOICE DATE"
            Dim d5 As String = "Select All"
            Dim d6 As String = "2500"
            Dim d7 As String = "1"
            JK_LoadCusparty(d1, 1, d5, d6, d7, 2, CONNCMP)

            ' Closing the selection form cancels the export. The opened workbook is closed, Excel
            ' quits and the function returns Nothing.
            If (JK_FrmCusparty.JK_Close) = True Then
                excel.Workbooks.Close()
                excel.Quit()
                CONNCMP.Close()
                Exit Function
            End If
            ' Each flag is 1 when the first cell of its row in the form's grid is ticked. Rows 0,
            ' 1 and 2 set x, abb and c.
            If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then '31/03/2023
                x = 1
            Else
                x = 0
            End If
            If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then '31/03/2023
                abb = 1
            Else
                abb = 0
            End If

            If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then '31/03/2023
                c = 1
            Else
                c = 0
            End If
            JK_FrmCusparty.Close()
        End If

        ' The number argument is the sheet position in the template. Home is 2 and the sheets run
        ' up to 18 for 8B-II(ATADJA).
        MR_CopyToExcelGST4(dg, "Home", "", excel, False, 2, Nothing)

        MR_PGST4(dg, pt, 1, x, abb, c, dtPGSTR3, True) 'HSN wise  31/03/2023
        MR_CopyToExcelGST4(dg, "4-A&B(B2B)", "", excel, False, 3, dtPGSTR3)

        MR_PURGST4(dg, pt, 1, x, abb, c, dtPGSTR3, True) 'HSN wise  31/03/2023
        MR_CopyToExcelGST4(dg, "4C(B2BUR)", "", excel, False, 4, dtPGSTR3)


        ' Sheets that get Nothing instead of a table receive Ects, which stays an empty string
        ' throughout.
        MR_CopyToExcelGST4(dg, "4D(IMPS)", "", excel, False, 5, Nothing, Ects)

        MR_CopyToExcelGST4(dg, "5A(B2BA)", "", excel, False, 6, Nothing, Ects)

        MR_CopyToExcelGST4(dg, "5A(B2BURA)", "", excel, False, 7, Nothing, Ects)

        MR_CopyToExcelGST4(dg, "5A(IMPSA)", "", excel, False, 8, Nothing, Ects)

        MR_PRGST4(dg, dtPGSTR3, True) 'HSN wise  31/03/2023
        MR_CopyToExcelGST4(dg, "5B(CDNR)", "", excel, False, 9, dtPGSTR3)

        MR_CopyToExcelGST4(dg, "5C(CDNRA)", "", excel, False, 10, Nothing, Ects)

        ' This call goes to the module named in front of it, not to the MR_PURGST4 used for
        ' 4C(B2BUR), so it takes different arguments.
        dorlelioMdlGSTReports.MR_PURGST4(dg, dtPGSTR3, True) 'HSN 3 11/04/2023
        MR_CopyToExcelGST4(dg, "5B(CDNUR)", "", excel, False, 11, dtPGSTR3)

        MR_CopyToExcelGST4(dg, "5C(CDNURA)", "", excel, False, 12, Nothing, Ects)
        MR_TXOSGSTR4(dg, pt, 1, dtPGSTR3, True) '31/03/2023
        MR_CopyToExcelGST4(dg, "6(TXOS)", "", excel, False, 13, dtPGSTR3)
        MR_CopyToExcelGST4(dg, "7(TXOSA)", "", excel, False, 14, Nothing, Ects)

        MR_ATGSTR4(dg, dtPGSTR3, True)
        MR_CopyToExcelGST4(dg, "8A(AT)", "", excel, False, 15, dtPGSTR3)

        MR_CopyToExcelGST4(dg, "8A-II(ATA)", "", excel, False, 16, Nothing, Ects)

        MR_ATADJGSTR4(dg, dtPGSTR3, True)
        MR_CopyToExcelGST4(dg, "8B(ATADJ)", "", excel, False, 17, dtPGSTR3)

        ' Only this last copy call passes True and the output path, after every other sheet has
        ' been written.
        MR_CopyToExcelGST4(dg, "8B-II(ATADJA)", "", excel, True, 18, Nothing, Ects, fpath)
        ' The grid is unbound after each filler has loaded it, so it does not stay tied to the
        ' last sheet's table.
        dg.DataSource = Nothing
        CONNCMP.Close()
        Return ""
DataFailed:
        ' The error label comes after the Return, so only a raised error reaches it.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        dmEndGstRun(excel, CONNCMP)

    End Function
#End Region
End Module
