' Starts GSTR-1 output from a form passed late-bound as Object: a Crystal report for a chosen date
' range, or an Excel sheet for the offline utility in several versions. Each entry point disables
' btnCRReport and btnSync and clears their Tags, asks for a date range through Sk_CallDateDialog,
' and copies cdt1/cdt2 into the shared P_Dt1/P_Dt2 as text. The Excel paths also run three
' MR_PMSCheckTable checks and read the project type, and together these set t4, which picks the
' generator. Every routine runs under On Error Resume Next, so a failing step is skipped and the
' rest still run.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO.File
Imports System.Windows.Forms.DataVisualization.Charting
Imports Newtonsoft.Json
Imports Microsoft
Imports Microsoft.VisualBasic
Partial Module mdlGSTR
    Sub GSTR1_CrystalReport(frm As Object)
        ' Because frm is late-bound, a form lacking any member used here (lblProcess, dg1,
        ' SplitContainer1) raises an error that this line swallows, and that step is simply
        ' skipped.
        On Error Resume Next
        frm.lblProcess.Text = "Prepairing Report...."
        Application.DoEvents()
        ' DataSource is cleared before Rows.Clear, since a DataGridView bound to a source does not
        ' let its rows be cleared directly.
        frm.dg1.DataSource = Nothing
        frm.dg1.Rows.Clear()
        frm.dg1.Columns.Clear()
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""


        frm.SplitContainer1.Panel2Collapsed = True
        Dim dt1 As Date = Nothing
        Dim dt2 As Date = Nothing

        Dim bln As Boolean = False
        ' The dialog is expected to leave the picked range in cdt1 and cdt2, which are read right
        ' after it returns.
        Sk_CallDateDialog(bln) : If bln = True Then Exit Sub '' Form Close by Esc Key

        ' The backslash makes the slash literal instead of the culture's date separator, so the
        ' text is always a four-digit year, then month and day, joined by "/".
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        dt1 = cdt1
        dt2 = cdt2

        ' The report gets the dates as Date values, while the shared P_Dt1/P_Dt2 keep the same
        ' range as strings.
        Call MR_GSTREPORT(dt1, dt2)

        frm.dg.Focus()
        frm.lblProcess.Text = ""

    End Sub

    ''' <summary>
    ''' Fast is forwarded only to dmGenerateExcelForOfflineItility, never to the version 1.5
    ''' generator.
    ''' </summary>
    Sub GSTR1_GenerateExcelForOfflineUtility(frm As Object, Optional ByVal Fast As Boolean = False)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-1 Multi Section Sheet In Excel Format...."
        Application.DoEvents()
        Dim jkbk As New OleDbConnection
        ' The connection is used only for the table checks and the project-type lookup. It is
        ' disposed after that lookup, or on the Esc exit.
        pmsOpenConnection(jkbk)

        Dim bln As Boolean = False
        Dim t1 As Integer = 0
        Dim t2 As Integer = 0
        Dim t3 As Integer = 0
        Dim t4 As Integer = 0
        bln = MR_PMSCheckTable("Sale_TaxAc", jkbk.ConnectionString.ToString, True)
        If bln = False Then t1 = 1
        bln = MR_PMSCheckTable("Tout_TaxAc", jkbk.ConnectionString.ToString, True)
        If bln = False Then t2 = 1
        bln = MR_PMSCheckTable("Credit_TaxAc", jkbk.ConnectionString.ToString, True)
        If bln = False Then t3 = 1

        ' t4 becomes 1 only when all three checks return False. If any returns True, the user
        ' picks the style below instead.
        If t1 = 1 And t2 = 1 And t3 = 1 Then
            t4 = 1
        End If

        '''''''''''''''''''''''''''''' To Keep Two Version for GST report till both Tax a/c's are fully functioning.
        Dim msg As Object
        Dim bInit As Object
        If t4 <> 1 Then
            ' The popup's return value replaces t4 outright, so a return of 1 leads to the same
            ' branch as the all-False case.
            t4 = AS_LoadPopUp_081011(AS_enmPopUpOption.OptionNew, "GST REPORT", "GST REPORT STYLE", "&Old GSTR-1", "&New GSTR-1", True, True, 1, True, 0)
        End If

        Dim dt1 As Date = Nothing
        Dim dt2 As Date = Nothing

        Dim bln1 As Boolean = False
        Sk_CallDateDialog(bln1) : If bln1 = True Then jkbk.Dispose() : Exit Sub '' Form Close by Esc Key

        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        dt1 = cdt1
        dt2 = cdt2
        Dim JKMSGBOXStyle As New System.Drawing.Font("Consolas", 15, FontStyle.Regular)
        Dim TStyle As New TextStylejk
        Dim TitleFont As New System.Drawing.Font("Consolas", 13, FontStyle.Bold)
        Dim TStyleTitle As New TextStylejk
        Dim MsgFont As New System.Drawing.Font("Consolas", 12, FontStyle.Regular)
        Dim TStyleMsg As New TextStylejk
        Dim ProjectType As String = ""
        ProjectType = MR_PMSPROJECTTYPE(jkbk)
        jkbk.Dispose()

        ' For TMS this overrides both the table checks and the popup choice, so a TMS project
        ' never reaches the version 1.5 branch.
        If ProjectType = "TMS" Then t4 = 2

        If t4 <> 1 Then
            ' The differences notice is shown only for PMS. Generation then continues for any
            ' project type, whatever button was pressed.
            If ProjectType = "PMS" Then
                msg = ""
                msg = Space(6) & "Differences In " & vbCrLf & Space(6) & "GSTR-1- Version 1.5 & Version 1.7 " & vbCrLf &
                    Space(6) & "Due To Delinking Of Credit Note With" & vbCrLf & Space(6) & "Sale Invoice."

                TStyle.Font = JKMSGBOXStyle
                TStyle.ForColor = Color.White
                TStyle.TextAlign = ContentAlignment.TopLeft
                TStyleTitle.Font = TitleFont
                TStyleTitle.ForColor = Color.DarkRed
                TStyleTitle.TextAlign = ContentAlignment.TopLeft

                bInit = ShowCustomeMsgBoxJK(msg, "&Ok", "Differences In GSTR-1", "Delinking:- Credit Note Record Without Consideration" & vbCrLf & Space(11) & " Of Sale Invoice.", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgDanger, 30, TStyle, TStyleTitle, Nothing)
                If bInit = 1 Then

                End If
            End If
            dmGenerateExcelForOfflineItility(frm, frm.dg, frm.lblGSTR, dt1, dt2, t4, ProjectType, Fast)
        Else
            ' In the t4 = 1 branch only PMS produces anything. Other project types fall through
            ' with no sheet and no message.
            If ProjectType = "PMS" Then

                TStyleMsg.Font = MsgFont
                TStyleMsg.ForColor = Color.White
                TStyleMsg.TextAlign = ContentAlignment.TopLeft

                msg = ""
                msg = Space(3) & "We are going to generate excel utility for version 1.5" & vbCrLf & Space(3) & "because your data is not prepared for version 1.7." & vbCrLf & Space(3) & "For version 1.7 follow with the steps below:" & vbCrLf & Space(3) & "Utility->Data Maintainance Manager->" & vbCrLf & Space(3) & "Maintainance&&Refresh Database->Data Maintainance->" & vbCrLf & Space(3) & "Tax Account Preparation." & vbCrLf & Space(3) & "Do you want to generate?"
                bInit = ShowCustomeMsgBoxJK(msg, "&Generate,&Exit", "GSTR-1", " ", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgWarning, 30, TStyleMsg, Nothing, Nothing)
                ' Any reply other than 1 clears the status label and leaves without generating.
                If bInit <> 1 Then
                    frm.lblProcess.Text = ""
                    Exit Sub
                End If
                ' This call does not pass Fast.
                dmGenerateExcelForOfflineItility_Vr1_5(frm, frm.dg, frm.lblGSTR, dt1, dt2, t4, ProjectType)
            End If
        End If

        frm.lblProcess.Text = ""
    End Sub
    ''' <summary>
    ''' Same check and date steps as the routine above, but with no popup or notice. Every t4 other
    ''' than 1 is collapsed to 2, and only t4 = 2 generates, using the label "2.1".
    ''' </summary>
    Sub GSTR1_GenerateExcelForOfflineUtilityV21(frm As Object)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-1 Multi Section Sheet In Excel Format...."
        Application.DoEvents()
        Dim jkbk As New OleDbConnection
        pmsOpenConnection(jkbk)

        Dim bln As Boolean = False
        Dim t1 As Integer = 0
        Dim t2 As Integer = 0
        Dim t3 As Integer = 0
        Dim t4 As Integer = 0
        bln = MR_PMSCheckTable("Sale_TaxAc", jkbk.ConnectionString.ToString, True)
        If bln = False Then t1 = 1
        bln = MR_PMSCheckTable("Tout_TaxAc", jkbk.ConnectionString.ToString, True)
        If bln = False Then t2 = 1
        bln = MR_PMSCheckTable("Credit_TaxAc", jkbk.ConnectionString.ToString, True)
        If bln = False Then t3 = 1

        If t1 = 1 And t2 = 1 And t3 = 1 Then
            t4 = 1
        End If

        If t4 <> 1 Then
            t4 = 2
        End If

        Dim dt1 As Date = Nothing
        Dim dt2 As Date = Nothing

        Dim bln1 As Boolean = False
        ' The connection is still open here, so the Esc exit disposes it before leaving.
        Sk_CallDateDialog(bln1) : If bln1 = True Then jkbk.Dispose() : Exit Sub '' Form Close by Esc Key

        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        dt1 = cdt1
        dt2 = cdt2
        Dim JKMSGBOXStyle As New System.Drawing.Font("Consolas", 15, FontStyle.Regular)
        Dim TStyle As New TextStylejk
        Dim TitleFont As New System.Drawing.Font("Consolas", 13, FontStyle.Bold)
        Dim TStyleTitle As New TextStylejk
        Dim MsgFont As New System.Drawing.Font("Consolas", 12, FontStyle.Regular)
        Dim TStyleMsg As New TextStylejk
        Dim ProjectType As String = ""
        ProjectType = MR_PMSPROJECTTYPE(jkbk)
        jkbk.Dispose()

        ' A TMS project gets t4 = 2 even when all three checks gave 1, so it always generates.
        If ProjectType = "TMS" Then t4 = 2

        ' When t4 stays 1, the routine just clears the status label: no sheet is made and no
        ' message is shown.
        If t4 <> 1 Then

            dmGenerateExcelForOfflineItilityv21(frm, frm.dg, frm.lblGSTR, dt1, dt2, t4, ProjectType,
                                                False, "2.1", False, Nothing)
        End If

        frm.lblProcess.Text = ""
    End Sub
    ''' <summary>
    ''' Identical flow to GSTR1_GenerateExcelForOfflineUtilityV21, except the status text and the
    ''' version label "2.2" passed to the same generator. None of the message-box fonts are created.
    ''' </summary>
    Sub GSTR1_GenerateExcelForOfflineUtilityV22(frm As Object)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-1 Multi Section Sheet."
        Application.DoEvents()
        Dim jkbk As New OleDbConnection
        pmsOpenConnection(jkbk)

        Dim bln As Boolean = False
        Dim t1 As Integer = 0
        Dim t2 As Integer = 0
        Dim t3 As Integer = 0
        Dim t4 As Integer = 0
        bln = MR_PMSCheckTable("Sale_TaxAc", jkbk.ConnectionString.ToString, True)
        If bln = False Then t1 = 1
        bln = MR_PMSCheckTable("Tout_TaxAc", jkbk.ConnectionString.ToString, True)
        If bln = False Then t2 = 1
        bln = MR_PMSCheckTable("Credit_TaxAc", jkbk.ConnectionString.ToString, True)
        If bln = False Then t3 = 1

        If t1 = 1 And t2 = 1 And t3 = 1 Then
            t4 = 1
        End If

        If t4 <> 1 Then
            t4 = 2
        End If

        Dim dt1 As Date = Nothing
        Dim dt2 As Date = Nothing

        Dim bln1 As Boolean = False
        Sk_CallDateDialog(bln1) : If bln1 = True Then jkbk.Dispose() : Exit Sub '' Form Close by Esc Key

        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        dt1 = cdt1
        dt2 = cdt2

        Dim ProjectType As String = ""
        ProjectType = MR_PMSPROJECTTYPE(jkbk)
        jkbk.Dispose()

        ' As in the 2.1 routine, TMS forces generation whatever the table checks returned.
        If ProjectType = "TMS" Then t4 = 2

        If t4 <> 1 Then

            dmGenerateExcelForOfflineItilityv21(frm, frm.dg, frm.lblGSTR, dt1, dt2, t4, ProjectType,
                                                False, "2.2", False, Nothing)
        End If

        frm.lblProcess.Text = ""
    End Sub
End Module
