' These routines start the GSTR-1 offline-utility Excel export for a form that is passed
' late-bound as Object. Option Strict Off is what lets calls like frm.btnCRReport and
' frm.lblProcess compile. Every path that gets past its first checks disables the form's two
' buttons, clears their Tags, shows a progress message and opens a connection. It then derives
' Defval from whether the Sale_TaxAc, Tout_TaxAc and Credit_TaxAc tables exist, and reads the
' project type. The dates come from the shared cdt1/cdt2 set by the date dialog, or from an
' options object, and are copied into P_Dt1/P_Dt2 before a dm generator is called.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports brimeRa.ModCommonFunctionForAll
Imports brimeRa.TextStylejk
Imports brimeRa.JK_ModCommonForAll
Imports brimeRa.JK_ModCustomeMsgBox
Imports brimeRa.pmsModBbCon
Imports brimeRa.mdlCommon
Partial Module mdlGSTR
    ''' <summary>
    ''' Unattended variant. It takes its dates and flags from autoOptions instead of dialogs or
    ''' pop-ups, logs each phase through Gstr1AutoPerfLog, and passes autoOptions on to the v21
    ''' generator.
    ''' </summary>
    Public Sub GSTR1_GenerateExcelForOfflineUtilityV22_Auto(ByVal frm As Object, ByVal autoOptions As GSTR1AutoGenerateOptions)
        ' With On Error Resume Next, a failing step is skipped and the next line still runs. This
        ' covers a failed open, a missing member on the late-bound frm, or an error inside the
        ' generator call.
        On Error Resume Next

        ' A missing options object returns before the form is touched, so the buttons and label
        ' keep their current state.
        If autoOptions Is Nothing Then
            Exit Sub
        End If

        Gstr1AutoPerfLog("START auto-wrapper from=" & Format(autoOptions.FromDate, "yyyy-MM-dd") & " to=" & Format(autoOptions.ToDate, "yyyy-MM-dd") & " json=" & autoOptions.GenerateJson.ToString & " validate=" & autoOptions.ValidateBeforeGenerate.ToString & " regCredit=" & autoOptions.RegisteredPartyIncludeCredit.ToString & " unregCredit=" & autoOptions.UnregisteredPartyIncludeCredit.ToString & " supplyIndex=" & autoOptions.SupplyOptionIndex.ToString)

        ' Only a From date later than the To date is rejected; equal dates give a one-day range.
        ' The check runs before the buttons are disabled, so on rejection the form is left
        ' unchanged.
        If autoOptions.FromDate > autoOptions.ToDate Then
            MessageBox.Show("From Date cannot be greater than To Date.", "GSTR1", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-1 Multi Section Sheet."
        ' DoEvents lets the new label text paint before the blocking table checks and export
        ' begin.
        System.Windows.Forms.Application.DoEvents()

        Dim autoCon As OleDb.OleDbConnection = New OleDb.OleDbConnection
        pmsOpenConnection(autoCon)
        Gstr1AutoPerfLog("PHASE auto-wrapper connection-open state=" & autoCon.State.ToString)

        Dim bCheck As Boolean = False
        Dim IntTab1 As Integer = 0
        Dim IntTab2 As Integer = 0
        Dim IntTab3 As Integer = 0
        Dim Defval As Integer = 0
        ' Each missing table sets its flag to 1. Defval is 1 only when all three are missing;
        ' otherwise it becomes 2. For example, if only Credit_TaxAc is missing, the flags are
        ' 0,0,1 and Defval is 2.
        bCheck = MR_PMSCheckTable("Sale_TaxAc", autoCon.ConnectionString.ToString, True)
        If bCheck = False Then IntTab1 = 1
        bCheck = MR_PMSCheckTable("Tout_TaxAc", autoCon.ConnectionString.ToString, True)
        If bCheck = False Then IntTab2 = 1
        bCheck = MR_PMSCheckTable("Credit_TaxAc", autoCon.ConnectionString.ToString, True)
        If bCheck = False Then IntTab3 = 1
        If IntTab1 = 1 And IntTab2 = 1 And IntTab3 = 1 Then Defval = 1
        If Defval <> 1 Then Defval = 2
        Gstr1AutoPerfLog("PHASE auto-wrapper table-check sale_taxacMissing=" & IntTab1.ToString & " tout_taxacMissing=" & IntTab2.ToString & " credit_taxacMissing=" & IntTab3.ToString & " defval=" & Defval.ToString)

        ' The shared P_Dt1 and P_Dt2 values are set in yyyy/MM/dd form before the generate call,
        ' and cdt1 and cdt2 as the date dialog sets them, since the at sheet's query reads those.
        P_Dt1 = Format(autoOptions.FromDate, "yyyy\/MM\/dd")
        ' The backslash in the format escapes the slash. The slash then stays literal instead of
        ' being replaced by the current culture's date separator, so 5 March 2024 always becomes
        ' 2024/03/05.
        P_Dt2 = Format(autoOptions.ToDate, "yyyy\/MM\/dd")
        cdt1 = autoOptions.FromDate
        cdt2 = autoOptions.ToDate

        Dim strProjName As String = ""
        strProjName = MR_PMSPROJECTTYPE(autoCon)

        ' A TMS project forces Defval to 2, so generation still runs even when all three tables
        ' are missing.
        If strProjName = "TMS" Then Defval = 2
        If Defval <> 1 Then
            Gstr1AutoPerfLog("START dmGenerate prjname=" & strProjName & " defval=" & Defval.ToString)
            ' The call runs with the "2.2" version string and the same options object. It is
            ' skipped entirely when Defval is 1.
            dmGenerateExcelForOfflineItilityv21(frm, frm.dg, frm.lblGSTR, autoOptions.FromDate, autoOptions.ToDate, Defval, strProjName, False, "2.2", False, autoOptions)
            Gstr1AutoPerfLog("END dmGenerate")
        End If

        ' The connection is closed only when it is open. An open that failed under On Error Resume
        ' Next leaves it Closed, and it is then left alone.
        If autoCon IsNot Nothing AndAlso autoCon.State = ConnectionState.Open Then autoCon.Close()
        frm.lblProcess.Text = ""
        Gstr1AutoPerfLog("END auto-wrapper")
    End Sub

    ''' <summary>
    ''' Interactive variant that chooses Defval only from table presence, with no report-style
    ''' pop-up, and then calls the v20 generator.
    ''' </summary>
    Public Sub GSTR1_GenerateExcelForOfflineUtilityV20(ByVal frm As Object)
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-1 Multi Section Sheet In Excel Format...."
        System.Windows.Forms.Application.DoEvents()
        Dim dtFrom As Date = New Date
        Dim dtTo As Date = New Date
        Dim Con As OleDb.OleDbConnection = New OleDb.OleDbConnection
        pmsOpenConnection(Con)
        '---begin-- check for user choice is option-1 or option-2
        Dim bCheck As Boolean = False
        Dim IntTab1, IntTab2, IntTab3 As Integer
        Dim Defval As Integer = 0
        bCheck = False : IntTab1 = 0 : IntTab2 = 0 : IntTab3 = 0 : Defval = 0
        bCheck = MR_PMSCheckTable("Sale_TaxAc", Con.ConnectionString.ToString, True)
        If bCheck = False Then IntTab1 = 1
        bCheck = MR_PMSCheckTable("Tout_TaxAc", Con.ConnectionString.ToString, True)
        If bCheck = False Then IntTab2 = 1
        bCheck = MR_PMSCheckTable("Credit_TaxAc", Con.ConnectionString.ToString, True)
        If bCheck = False Then IntTab3 = 1
        If IntTab1 = 1 And IntTab2 = 1 And IntTab3 = 1 Then Defval = 1
        If Defval <> 1 Then Defval = 2

        Dim bCancel As Boolean = False
        ' If the dialog reports cancel, the connection is closed and the method returns; the
        ' progress label is not cleared on that path.
        Sk_CallDateDialog(bCancel)
        If bCancel = True Then Con.Close() : Exit Sub
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        dtFrom = cdt1
        dtTo = cdt2

        '---begin-- declare variable from showcustome msgbox
        Dim oFont As Font = New Font("Consolas", 15, FontStyle.Regular)
        Dim oFormat As New TextStylejk
        Dim oFontTitle As Font = New Font("Consolas", 13, FontStyle.Bold)
        Dim oFormatTitle As New TextStylejk
        Dim oFontDescr As Font = New Font("Consolas", 12, FontStyle.Regular)
        Dim oFormatDescr As New TextStylejk
        '---end-- declare variable showcustome msgbox
        Dim strProjName As String = ""
        ' The project type must be read before Con is closed on the next line. The generator is
        ' not given Con.
        strProjName = MR_PMSPROJECTTYPE(Con) '---Only For TMS Project
        Con.Close()
        If strProjName = "TMS" Then Defval = 2 '---Only For TMS Project
        If Defval <> 1 Then
            dmGenerateExcelForOfflineItilityv20(frm, frm.dg, frm.lblGSTR, dtFrom, dtTo, Defval, strProjName, False)
        End If

        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Oldest interactive flow. When at least one table exists, the user picks Old or New GSTR-1 in
    ''' a pop-up. Defval then selects either the 1.8 generator or a 1.5 fallback offered only to PMS
    ''' projects.
    ''' </summary>
    Public Sub GSTR1_GenerateExcelForOfflineUtility_Vr1_8(ByVal frm As Object)
        Dim ans As Object
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-1 Multi Section Sheet In Excel Format...."
        System.Windows.Forms.Application.DoEvents()
        Dim dtFrom As Date = New Date
        Dim dtTo As Date = New Date
        Dim Con As OleDb.OleDbConnection = New OleDb.OleDbConnection
        pmsOpenConnection(Con)
        '---begin-- check for user choice is option-1 or option-2
        Dim bCheck As Boolean = False
        Dim IntTab1, IntTab2, IntTab3 As Integer
        Dim Defval As Integer = 0
        bCheck = False : IntTab1 = 0 : IntTab2 = 0 : IntTab3 = 0 : Defval = 0
        bCheck = MR_PMSCheckTable("Sale_TaxAc", Con.ConnectionString.ToString, True)
        If bCheck = False Then IntTab1 = 1
        bCheck = MR_PMSCheckTable("Tout_TaxAc", Con.ConnectionString.ToString, True)
        If bCheck = False Then IntTab2 = 1
        bCheck = MR_PMSCheckTable("Credit_TaxAc", Con.ConnectionString.ToString, True)
        If bCheck = False Then IntTab3 = 1
        If IntTab1 = 1 And IntTab2 = 1 And IntTab3 = 1 Then Defval = 1
        ' When all three tables are missing, Defval stays 1 and no pop-up is shown.
        If Defval <> 1 Then
            ' The pop-up's return value replaces Defval. A result of 1 sends a PMS project to the
            ' 1.5 fallback below, just as missing tables would.
            Defval = AS_LoadPopUp_081011(AS_enmPopUpOption.OptionNew, "GST REPORT", "GST REPORT STYLE", "&Old GSTR-1", "&New GSTR-1", True, True, 1, True, 0)
        End If

        Dim bCancel As Boolean = False
        Sk_CallDateDialog(bCancel)
        If bCancel = True Then Con.Close() : Exit Sub
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

        dtFrom = cdt1
        dtTo = cdt2

        '---begin-- declare variable from showcustome msgbox
        Dim Txt As Object
        Dim oFont As Font = New Font("Consolas", 15, FontStyle.Regular)
        Dim oFormat As New TextStylejk
        Dim oFontTitle As Font = New Font("Consolas", 13, FontStyle.Bold)
        Dim oFormatTitle As New TextStylejk
        Dim oFontDescr As Font = New Font("Consolas", 12, FontStyle.Regular)
        Dim oFormatDescr As New TextStylejk
        '---end-- declare variable showcustome msgbox
        Dim strProjName As String = ""
        strProjName = MR_PMSPROJECTTYPE(Con) '---Only For TMS Project
        Con.Close()
        If strProjName = "TMS" Then Defval = 2 '---Only For TMS Project
        If Defval <> 1 Then
            ' For PMS this only shows a notice about credit notes being delinked from sale
            ' invoices. The button answer does not change what runs next.
            If strProjName = "PMS" Then
                '---begin-- versi-1.7
                Txt = ""
                Txt = Space(6) & "Differences In " & vbCrLf
                Txt = Txt & Space(6) & "GSTR-1- Version 1.5 & Version 1.7 " & vbCrLf
                Txt = Txt & Space(6) & "Due To Delinking Of Credit Note With" & vbCrLf
                Txt = Txt & Space(6) & "Sale Invoice."
                oFormat.Font = oFont
                oFormat.ForColor = Color.White
                oFormat.TextAlign = ContentAlignment.TopLeft
                oFormatTitle.Font = oFontTitle
                oFormatTitle.ForColor = Color.DarkRed
                oFormatTitle.TextAlign = ContentAlignment.TopLeft
                ans = ShowCustomeMsgBoxJK(Txt, "&Ok", "Differences In GSTR-1", "Delinking:- Credit Note Record Without Consideration" & vbCrLf & Space(11) & " Of Sale Invoice.", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgDanger, 30, oFormat, oFormatTitle, Nothing)
                If ans = 1 Then
                End If
                '---end-- versi-1.7
            End If
            ' Any project with Defval other than 1 reaches the 1.8 generator, TMS included,
            ' because TMS was forced to 2.
            dmGenerateExcelForOfflineItility_Vr1_8(frm, frm.dg, frm.lblGSTR, dtFrom, dtTo, Defval, strProjName)
        Else
            ' On the Defval = 1 path only PMS generates anything. Other projects skip straight to
            ' clearing the label, and TMS never reaches this branch.
            If strProjName = "PMS" Then
                '---begin-- versi-1.5
                oFormatDescr.Font = oFontDescr
                oFormatDescr.ForColor = Color.White
                oFormatDescr.TextAlign = ContentAlignment.TopLeft
                Txt = ""
                Txt = Space(3) & "We are going to generate excel utility for version 1.5" & vbCrLf
                Txt = Txt & Space(3) & "because your data is not prepared for version 1.7." & vbCrLf
                Txt = Txt & Space(3) & "For version 1.7 follow with the steps below:" & vbCrLf
                Txt = Txt & Space(3) & "Utility->Data Maintainance Manager->" & vbCrLf
                Txt = Txt & Space(3) & "Maintainance&&Refresh Database->Data Maintainance->" & vbCrLf
                Txt = Txt & Space(3) & "Tax Account Preparation." & vbCrLf
                Txt = Txt & Space(3) & "Do you want to generate?"
                ' The buttons are "&Generate,&Exit". An answer of 1 proceeds to the 1.5 generator;
                ' any other answer clears the label and returns.
                ans = ShowCustomeMsgBoxJK(Txt, "&Generate,&Exit", "GSTR-1", " ", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgWarning, 30, oFormatDescr, Nothing, Nothing)
                If ans = 1 Then
                Else
                    frm.lblProcess.Text = ""
                    Exit Sub
                End If
                dmGenerateExcelForOfflineItility_Vr1_5(frm, frm.dg, frm.lblGSTR, dtFrom, dtTo, Defval, strProjName)
            End If
        End If
        frm.lblProcess.Text = ""
    End Sub

    ''' <summary>
    ''' Variant that always uses the 1.5 generator but acts only for PMS projects. For any other
    ''' project type the date dialog is never shown and only the label is cleared.
    ''' </summary>
    Public Sub GSTR1_GenerateExcelForOfflineUtility_Vr1_5(ByVal frm As Object)
        Dim strProjName As String
        On Error Resume Next
        frm.btnCRReport.Enabled = False
        frm.btnSync.Enabled = False
        frm.btnCRReport.Tag = ""
        frm.btnSync.Tag = ""
        frm.lblProcess.Text = "Preparing/Exporting GSTR-1 Multi Section Sheet In Excel Format...."
        System.Windows.Forms.Application.DoEvents()
        Dim dtFrom As Date = New Date
        Dim dtTo As Date = New Date
        Dim Con As OleDb.OleDbConnection = New OleDb.OleDbConnection
        pmsOpenConnection(Con)
        '---begin-- check for user choice is option-1 or option-2
        Dim bCheck As Boolean = False
        Dim IntTab1, IntTab2, IntTab3 As Integer
        Dim Defval As Integer = 0
        bCheck = False : IntTab1 = 0 : IntTab2 = 0 : IntTab3 = 0 : Defval = 0
        bCheck = MR_PMSCheckTable("Sale_TaxAc", Con.ConnectionString.ToString, True)
        If bCheck = False Then IntTab1 = 1
        bCheck = MR_PMSCheckTable("Tout_TaxAc", Con.ConnectionString.ToString, True)
        If bCheck = False Then IntTab2 = 1
        bCheck = MR_PMSCheckTable("Credit_TaxAc", Con.ConnectionString.ToString, True)
        If bCheck = False Then IntTab3 = 1
        If IntTab1 = 1 And IntTab2 = 1 And IntTab3 = 1 Then Defval = 1
        ' Defval is 1 when all tables are missing; otherwise it is whatever the style pop-up
        ' returns. The value is passed to the generator unchanged.
        If Defval <> 1 Then
            Defval = AS_LoadPopUp_081011(AS_enmPopUpOption.OptionNew, "GST REPORT", "GST REPORT STYLE", "&Old GSTR-1", "&New GSTR-1", True, True, 1, True, 0)
        End If

        strProjName = ""
        strProjName = MR_PMSPROJECTTYPE(Con)
        Con.Close()
        ' The connection is closed before the PMS check, so the dialog and the generator run with
        ' it already closed.
        If strProjName = "PMS" Then
            Dim bCancel As Boolean = False
            Sk_CallDateDialog(bCancel)
            ' Cancelling returns at once without clearing lblProcess. The connection was already
            ' closed above, so nothing is left open.
            If bCancel = True Then Exit Sub
            P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
            P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")

            dtFrom = cdt1
            dtTo = cdt2

            dmGenerateExcelForOfflineItility_Vr1_5(frm, frm.dg, frm.lblGSTR, dtFrom, dtTo, Defval, strProjName)
        End If

        frm.lblProcess.Text = ""

    End Sub

End Module
