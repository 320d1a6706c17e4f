' Fills a copy of the GSTR-1 Excel workbook template one section sheet at a time, using report
' queries over the given date range. The versioned template is copied into OPERATION\GSTUPDATE
' under a time-stamped name and opened through Excel with retries, or, if that fails, through
' Gstr1OpenXmlWorkbook. Credit-note and supply options come either from stored GST parameters plus
' a selection dialog, or from GSTR1AutoGenerateOptions. Each section follows the same pattern: an
' MR_ routine is given the grid, asCopyToExcelMultiSheet writes that grid to a numbered sheet, and
' the grid is cleared before the next section. Every exit after the template copy goes through
' EXITPMS, which stops the printer-dialog thread, closes the connection and releases the workbook.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization
Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' A defval of 2 takes the path with the progress bar, pre-validation and the _MAIN query
    ''' routines; any other value takes the older routines. A non-Nothing AutoOptions replaces the
    ''' option dialogs with its own fields. Message boxes for a missing template, an existing file,
    ''' open failure and validation exceptions can still appear. A run that reaches EXITPMS returns
    ''' an empty string. The two early Exit Function paths return Nothing.
    ''' </summary>
    Function dmGenerateExcelForOfflineItilityv21(ByVal frm1 As Object, ByVal dg As DataGridView,
                                                 ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Int32 = 1,
                                                 Optional ByVal prjname As String = "PMS", Optional ByVal FastE As Boolean = False,
                                                 Optional ByVal TemplateVersion As String = "2.1",
                                                 Optional ByVal GenerateJsonV22 As Boolean = False,
                                                 Optional ByVal AutoOptions As GSTR1AutoGenerateOptions = Nothing)
        ''v2,1change
        On Error GoTo ERRHANDLER
        ' Auto mode depends only on AutoOptions being supplied. Every later read of an AutoOptions
        ' member sits behind this flag, either in an If or through AndAlso/OrElse
        ' short-circuiting.
        Dim AutoMode As Boolean = Not AutoOptions Is Nothing
        If AutoMode Then Gstr1AutoPerfLog("PHASE dmGenerate enter from=" & Format(FromDate, "yyyy-MM-dd") & " to=" & Format(ToDate, "yyyy-MM-dd") & " template=" & TemplateVersion & " defval=" & defval.ToString)
        Dim ret1 As Object, rwidx, c1 As Int32, result As DialogResult

        Dim ExcFileName As String, MultiExcSheetFile As String

        Dim DestFileName As String
        Dim xlApp As Object = Nothing, xlWBk As Object = Nothing, xlWSht As Object = Nothing
        Dim myconn1 As OleDbConnection = Nothing

        Dim myrs As DataTable = Nothing, SQLstring As String, RESP1 As DialogResult
        Dim Rst As Boolean = False
        ' Fast is not declared in this function, so the value set here stays after it returns.
        Fast = FastE
        ' gsthsn is also declared outside this function and is passed to several sheet writers
        ' below. Its tables are emptied here so each run starts without tables left from an
        ' earlier one.
        gsthsn.Tables.Clear()
        Dim limitby As String, limitrw As String, limitcl As String, limitdef As String, v As String = ""
        Dim lcr As Boolean, lcrall As Boolean, b2cr As Boolean, ExtraLbl As String, ExtraLbl2 As String
        ' For TemplateVersion "2.1" the name is GSTR1_Excel_Workbook_Template_V2.1.xlsx. It is
        ' looked for both beside the executable and in the OPERATION folder under it.
        ExcFileName = "GSTR1_Excel_Workbook_Template_V" & TemplateVersion & ".xlsx"
        DestFileName = System.IO.Path.Combine(Application.StartupPath, ExcFileName)
        MultiExcSheetFile = System.IO.Path.Combine(Application.StartupPath, "OPERATION\" & ExcFileName)

        ' The OPERATION copy is the working master. If only the startup-folder copy exists, it is
        ' copied in. If neither exists, the function ends before any workbook, thread or
        ' connection is created.
        If System.IO.File.Exists(MultiExcSheetFile) = False Then
            If System.IO.File.Exists(DestFileName) Then
                Directory.CreateDirectory(System.IO.Path.GetDirectoryName(MultiExcSheetFile))
                System.IO.File.Copy(DestFileName, MultiExcSheetFile, True)
            Else
                MessageBox.Show("FILE: " & ExcFileName & " Not Exist in PMS." & vbCrLf & "Please copy this file under folder:-" & System.IO.Path.Combine(Application.StartupPath, "OPERATION"))
                Exit Function
            End If
        End If
        ' Generated workbooks go into OPERATION\GSTUPDATE, which is created on first use.
        Dim OperationDir As String = System.IO.Path.Combine(Application.StartupPath, "OPERATION\GSTUPDATE")
        If Directory.Exists(OperationDir) = False Then
            Directory.CreateDirectory(OperationDir)

        End If
        ' The time stamp uses "HH", a 24-hour clock. A name that repeats reaches the existence
        ' check below, which asks before replacing it.
        Dim DestFileGst As String = System.IO.Path.Combine(OperationDir, "Multi_Section_Sheet" & Format(ToDate, "ddMMMyy") & Microsoft.VisualBasic.DateAndTime.TimeOfDay.ToString("HHmmss") & ".xlsx")
        Dim JqSqlString As String = ""
        Dim JqMyrs As DataTable = Nothing
        ' P_Dt1 and P_Dt2 are set before any query runs. The backslash makes the slash literal, so
        ' a culture whose date separator is a dash or a dot still produces slashes.
        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd") : P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")
        ' Answering No also returns before anything has been opened, so no cleanup is needed on
        ' this path.
        If File.Exists(DestFileGst) Then
            RESP1 = MessageBox.Show("GST Returns:- Multi Section Excel File Already Exist." & vbCrLf & "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If RESP1 = Windows.Forms.DialogResult.No Then
                Exit Function
            End If
        End If
        ' An empty result jumps to EXITPMS while the thread event and the workbook are still
        ' Nothing; the cleanup there checks for that.
        Dim templatePath As String = dmGetBestGstr1TemplatePath(MultiExcSheetFile)
        If templatePath = "" Then
            MessageBox.Show("FILE: " & ExcFileName & " Not Exist in PMS." & vbCrLf & "Please copy this file under folder:-" & System.IO.Path.Combine(Application.StartupPath, "OPERATION"))
            GoTo EXITPMS
        End If
        ' A different choice (compared ignoring case) is only logged; the selected file is still
        ' the one copied to the output name.
        If String.Compare(templatePath, MultiExcSheetFile, True) <> 0 Then
            asCreateLog(vbCrLf & Now.ToString & " dmGenerateExcelForOfflineItilityv21: Using alternate template copy." & vbCrLf & "Selected: " & templatePath & vbCrLf & "Target: " & MultiExcSheetFile, 0)
        End If
        ' Overwrites any file already at DestFileGst, which the replace prompt above allowed.
        System.IO.File.Copy(templatePath, DestFileGst, True)
        If AutoMode Then Gstr1AutoPerfLog("PHASE template-copied target=" & DestFileGst)
        ' This thread polls every 200 ms until phantomStop is set at EXITPMS, so it ends with the
        ' run of this function.
        Dim phantomStop As New System.Threading.ManualResetEvent(False)
        Dim threadPhantom As New System.Threading.Thread(
            Sub(stopState As Object)
                ' The event arrives as the Start argument, typed Object, and is cast back here
                ' rather than captured from the enclosing code.
                Dim stopEvt As System.Threading.ManualResetEvent = DirectCast(stopState, System.Threading.ManualResetEvent)
                Do
                    WindowSuppressor.SuppressPrinterDialogs()
                Loop Until stopEvt.WaitOne(200)
            End Sub)
        ' Marked as background so the loop cannot keep the process alive if the stop event is
        ' never set.
        threadPhantom.IsBackground = True
        threadPhantom.Start(phantomStop)

        Dim excelOpen = False
        Dim excelOpenError As String = ""
        If AutoMode Then Gstr1AutoPerfLog("START excel-open path=" & DestFileGst)
        ' Excel is tried at most three times before the XLSX fallback: here, and twice more after
        ' recopying the template. excelOpenError is carried into the log and the final message.
        excelOpen = dmOpenExcelWorkbookWithRetry(xlWBk, DestFileGst, excelOpenError)
        If AutoMode Then Gstr1AutoPerfLog("END excel-open success=" & excelOpen.ToString)
        ' Both retries run only if dmGetBestGstr1TemplatePath still finds a file. Each retry first
        ' overwrites the output with a fresh template copy and clears the previous error text.
        If excelOpen = False Then
            Dim freshTemplatePath = dmGetBestGstr1TemplatePath(MultiExcSheetFile)
            If File.Exists(freshTemplatePath) Then
                asCreateLog(vbCrLf & Now.ToString & " dmGenerateExcelForOfflineItilityv21: Workbook failed to open, retrying after recopying " & TemplateVersion & " template." & vbCrLf & "Template: " & freshTemplatePath & vbCrLf & "Workbook: " & DestFileGst & vbCrLf & "Open error: " & excelOpenError, 0)
                File.Copy(freshTemplatePath, DestFileGst, True)
                excelOpenError = ""
                excelOpen = dmOpenExcelWorkbookWithRetry(xlWBk, DestFileGst, excelOpenError)
                If excelOpen = False Then
                    asCreateLog(vbCrLf & Now.ToString & " dmGenerateExcelForOfflineItilityv21: Unsanitized workbook still failed to open; retrying after workbook package cleanup." & vbCrLf & "Workbook: " & DestFileGst & vbCrLf & "Open error: " & excelOpenError, 0)
                    File.Copy(freshTemplatePath, DestFileGst, True)
                    excelOpenError = ""
                    excelOpen = dmOpenExcelWorkbookWithRetry(xlWBk, DestFileGst, excelOpenError)
                End If
            End If
        End If
        ' Last resort: the Gstr1OpenXmlWorkbook object takes the workbook's place in xlWBk.
        ' Because xlWBk is typed Object, every later sheet writer and dmSafeCleanupExcel receive
        ' it in the same way as the Excel workbook.
        If excelOpen = False Then
            Dim xmlWorkbook As Gstr1OpenXmlWorkbook = Nothing
            Dim xmlError As String = ""
            If Gstr1OpenXmlWorkbook.TryCreate(DestFileGst, xmlWorkbook, xmlError) Then
                xlWBk = xmlWorkbook
                excelOpen = True
                asCreateLog(vbCrLf & Now.ToString & " dmGenerateExcelForOfflineItilityv21: Excel COM unavailable; switched to independent XLSX writer." & vbCrLf & DestFileGst & vbCrLf & "Excel error: " & excelOpenError, 0)
                If AutoMode Then Gstr1AutoPerfLog("PHASE independent-xlsx-fallback path=" & DestFileGst)
            Else
                excelOpenError = excelOpenError & " | Independent XLSX fallback failed. " & xmlError
            End If
        End If
        ' All routes failed. The message includes the accumulated Excel and fallback errors and is
        ' logged before it is shown.
        If excelOpen = False Then
            Dim errorText = "Unable to open GSTR1 Excel workbook." & vbCrLf & DestFileGst
            If excelOpenError <> "" Then errorText = errorText & vbCrLf & excelOpenError
            asCreateLog(vbCrLf & Now.ToString & " dmGenerateExcelForOfflineItilityv21: " & errorText & vbCrLf & "Template: " & MultiExcSheetFile, 0)
            MessageBox.Show(errorText, "GSTR1", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo EXITPMS
        End If

        myrs = New DataTable
        Dim myrs1 As New DataTable
        Dim myds As New DataSet
        Dim myDataAd As OleDbDataAdapter
        Dim ExtraLbl1 As String = ""
        myconn1 = New OleDb.OleDbConnection
        ' This connection serves the PARAMETER2 reads, the dialogs and the GST settings form. It
        ' is closed at SKIP_REST, or at EXITPMS if it is still open.
        pmsOpenConnection(myconn1)
        If Not myconn1 Is Nothing Then
            v = myconn1.ConnectionString
        End If
        If AutoMode Then Gstr1AutoPerfLog("PHASE report-connection-open state=" & myconn1.State.ToString)
        ' rcr and rcrall hold what the dialog ticked, while lcr and lcrall hold the values
        ' actually used. The supply flags below are linked to option labels only by row position,
        ' not by their names.
        Dim rcr As Boolean = False, rcrall As Boolean = False, b2cra As Boolean = False, b2crall As Boolean = False
        Dim rcr1 As Boolean = False, rcrall1 As Boolean = False, b2cra1 As Boolean = False, b2crall1 As Boolean = False
        lcr = False : lcrall = False
        b2cr = False : b2cra = False : b2crall = False
        Dim NONExportedB2b As Boolean = False
        Dim Expalone As Boolean = False
        Dim ExpWithTax As Boolean = False
        Dim ExpWithOutTax As Boolean = False
        Dim B2CLarge As Boolean = False
        Dim CDNORMCreditNote As Boolean = False
        Dim CDNORUnRegister As Boolean = False

        Dim SupplyPos As Boolean = False
        Dim SupplyNeg As Boolean = False
        Dim SupplyPosANeg As Boolean = False
        Dim SupplyNil As Boolean = False
        Dim SupplyExempted As Boolean = False
        Dim SupplyNonGst As Boolean = False
        Dim cmd As OleDb.OleDbCommand
        Dim QUERY, B2BExptLbl, B2BExptVal, B2BExptColBlank As String
        Dim QUERY1 As String = ""
        Dim myrs2 As DataTable = New DataTable
        Dim lrw, irrw As Boolean
        lrw = False
        irrw = False
        Dim flg As Boolean
        flg = False
        'initiate taking input from user
        Dim lblx1, lblx2, lblx3 As Boolean
        lblx1 = False
        lblx2 = False
        lblx3 = False
        Dim gexp, gexp1, gsaexp, gexp2, gexp3, gexp4, gexp5 As Boolean
        gexp = False
        gexp1 = False
        gsaexp = False
        gexp2 = False
        gexp3 = False
        gexp4 = False
        gexp5 = False
        Dim hsn As Boolean
        hsn = False
        Dim cus As Boolean
        cus = False
        Dim rno As Int32
        rno = 0
        Dim RES1, RES2 As Integer
        RES1 = 0
        RES2 = 0
        Dim gst2IndirectTax As Boolean = False
        Dim gst2IndirectTaxOnly As Boolean = False
        Dim hsnvalidatefetch As Boolean = False
        Dim hsnB2bB2c As Boolean = False
        Dim B2CSBlank As Boolean = False
        Dim hsnasPerB2B As Boolean = False
        'changesv2.1
        If UCase(prjname) = "PMS" Or UCase(prjname) = "TMS" Then

            ' TMS always runs the defval 2 path, whatever the caller passed.
            If prjname = "TMS" Then defval = 2
            If defval = 2 Then
                If prjname = "PMS" Then
                    'initiate taking input regarding registered & unregistered parties who have credit note
                    myrs.Dispose()
                    ' The stored GST parameter decides whether registered-party credit notes are
                    ' included. Val reads the leading number, so "1" or "2x" sets lcr, while "0"
                    ' leaves it off.
                    SQLstring = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSREGPARTY'"
                    myrs = New DataTable
                    myrs = pmsFillTable(SQLstring, myconn1)
                    If myrs.Rows.Count > 0 Then
                        If Val(myrs.Rows(0).Item("FieldValue1").ToString) > 0 Then
                            lcr = True
                        End If
                    End If
                    'ends
                    'initiate taking input regarding registered & unregistered parties who have credit note

                    myrs.Dispose()
                    ' Same rule for unregistered parties. When this parameter is on, b2crall is
                    ' also turned on, which later reaches the B2CS query and writer.
                    SQLstring = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSUNREGPARTY'"
                    myrs = New DataTable
                    myrs = pmsFillTable(SQLstring, myconn1)
                    If myrs.Rows.Count > 0 Then
                        If Val(myrs.Rows(0).Item("FieldValue1").ToString) > 0 Then
                            lcrall = True : b2crall = True
                        End If
                    End If

                    ' The four branches differ only in which entries carry the |SL| prefix:
                    ' exactly those whose stored parameter is on. The limit values are the same in
                    ' every branch.
                    If lcr And lcrall Then
                        ExtraLbl = "|SL|Registered Party Report (Include Credit)," & "|SL|UnRegistered Party Report (Include Credit)"
                        limitcl = "Select All"
                        limitrw = "2000,2000"
                        limitdef = "1,1"
                    ElseIf lcr = True And lcrall = False Then
                        ExtraLbl = "|SL|Registered Party Report (Include Credit)," & "UnRegistered Party Report (Include Credit)"
                        limitcl = "Select All"
                        limitrw = "2000,2000"
                        limitdef = "1,1"
                    ElseIf lcr = False And lcrall = True Then
                        ExtraLbl = "Registered Party Report (Include Credit)," & "|SL|UnRegistered Party Report (Include Credit)"
                        limitcl = "Select All"
                        limitrw = "2000,2000"
                        limitdef = "1,1"
                    ElseIf lcr = False And lcrall = False Then
                        ExtraLbl = "Registered Party Report (Include Credit)," & "UnRegistered Party Report (Include Credit)"
                        limitcl = "Select All"
                        limitrw = "2000,2000"
                        limitdef = "1,1"
                    End If

                    'ends
                    'initiate taking input regarding registered & unregistered parties who have credit note
                    ExtraLbl2 = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN,Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN,Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN,Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN,HSN Summary From B2B Only"
                    ' Auto mode copies the credit choices into both the used and the ticked
                    ' variables and sets exactly one supply flag, so no dialog or mismatch notice
                    ' is involved.
                    If AutoMode Then
                        lcr = AutoOptions.RegisteredPartyIncludeCredit
                        lcrall = AutoOptions.UnregisteredPartyIncludeCredit
                        rcr = lcr
                        rcrall = lcrall
                        b2crall = lcrall
                        ' Index k matches row k of ExtraLbl2. For example, 9 is "HSN Summary From
                        ' B2B Only" and sets hsnasPerB2B. A value of 0, 10 or any negative number
                        ' falls to Case Else and sets SupplyPosANeg, the "Include None" row.
                        Select Case AutoOptions.SupplyOptionIndex
                            Case 1 : Expalone = True
                            Case 2 : ExpWithTax = True
                            Case 3 : ExpWithOutTax = True
                            Case 4 : B2CLarge = True
                            Case 5 : CDNORMCreditNote = True
                            Case 6 : CDNORUnRegister = True
                            Case 7 : SupplyPos = True
                            Case 8 : SupplyNeg = True
                            Case 9 : hsnasPerB2B = True
                            Case Else : SupplyPosANeg = True
                        End Select
                        Gstr1AutoPerfLog("PHASE options-resolved lcr=" & lcr.ToString & " lcrall=" & lcrall.ToString & " ExNilAll=" & Expalone.ToString & " ExNilHsn=" & ExpWithTax.ToString & " NonOpt=" & SupplyPosANeg.ToString & " HsnFromB2B=" & hsnasPerB2B.ToString)
                    Else
                        JK_LoadCusparty(ExtraLbl, 1, limitcl, limitrw, limitdef, 1, myconn1, 1, "",
                            "", "", 0, "", "", "", 0, Nothing, ExtraLbl2, 1, "Select:", "600", "1", 2, myconn1,
                            "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                        ' Closing the dialog ends the run through EXITPMS.
                        If JK_FrmCusparty.JK_Close Then GoTo EXITPMS
                        If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                            rcr = True
                        End If
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            rcrall = True
                        End If

                        ' The dialog cannot change the stored credit-note setting. Any difference
                        ' from PARAMETER2 raises this notice, and lcr and lcrall keep their stored
                        ' values whichever button is chosen.
                        If (lcr <> rcr) Or (lcrall <> rcrall) Then
                            Dim errMsg As String
                            errMsg = Space(2) & "Changes In Credit Note Selection For Register Or" & vbCrLf &
                                Space(2) & " UnRegister Party To Prepare GSTR-1 Is Not Allowed Here. " & vbCrLf &
                                Space(5) & "To Change The Setting Go To->Settings->Gst Parameters"
                            Dim rErrString, MsgString As String
                            rErrString = errMsg
                            MsgString = "&Open Gst Setting,&Ok! Prepare GSTR-1"
                            Dim RSP As Integer
                            RSP = ShowCustomeMsgBoxJK(rErrString, MsgString, "Credit Note Setting Not Allowed Here!", "", "1",
                                enmMsgBoxStyle.MsgInfo, 25, Nothing, Nothing, Nothing)
                            ' Button 1 opens the GST parameter form on this connection and ends
                            ' the run. Any other answer continues with the stored settings.
                            If RSP = 1 Then
                                Dim GSTSetting As New pmsFrmGSTParameter
                                GSTSetting.MdiParent = MdiForm
                                MRV_CreditSetting4regunregparty(GSTSetting, myconn1.ConnectionString)
                                GSTSetting.Show()
                                GoTo EXITPMS
                            End If

                        End If

                        ' Each ticked row sets its own flag, so several supply flags can be on at
                        ' once. Rows 0 to 9 follow the ExtraLbl2 order.
                        If JK_FrmCusparty.DataGridView3.Rows(0).Cells(0).Value = True Then
                            SupplyPosANeg = True
                        End If
                        If JK_FrmCusparty.DataGridView3.Rows(1).Cells(0).Value = True Then
                            Expalone = True
                        End If
                        If JK_FrmCusparty.DataGridView3.Rows(2).Cells(0).Value = True Then
                            ExpWithTax = True
                        End If
                        If JK_FrmCusparty.DataGridView3.Rows(3).Cells(0).Value = True Then
                            ExpWithOutTax = True
                        End If
                        If JK_FrmCusparty.DataGridView3.Rows(4).Cells(0).Value = True Then
                            B2CLarge = True
                        End If
                        If JK_FrmCusparty.DataGridView3.Rows(5).Cells(0).Value = True Then
                            CDNORMCreditNote = True
                        End If
                        If JK_FrmCusparty.DataGridView3.Rows(6).Cells(0).Value = True Then
                            CDNORUnRegister = True
                        End If

                        If JK_FrmCusparty.DataGridView3.Rows(7).Cells(0).Value = True Then
                            SupplyPos = True
                        End If
                        If JK_FrmCusparty.DataGridView3.Rows(8).Cells(0).Value = True Then
                            SupplyNeg = True
                        End If
                        If JK_FrmCusparty.DataGridView3.Rows(9).Cells(0).Value = True Then
                            hsnasPerB2B = True
                        End If
                    End If

                Else
                    ' No dialog is shown in this branch, but a set JK_Close on the form still
                    ' stops an interactive run.
                    If AutoMode = False AndAlso JK_FrmCusparty.JK_Close Then
                        GoTo EXITPMS
                    End If

                    ' Defaults for this branch: no credit notes, and only the "Include None"
                    ' supply option.
                    lcr = False : lcrall = False : b2crall = False
                    SupplyPosANeg = True
                    Expalone = False
                    ExpWithTax = False
                    ExpWithOutTax = False
                    B2CLarge = False
                    CDNORMCreditNote = False
                    CDNORUnRegister = False
                    SupplyPos = False
                    SupplyNeg = False

                End If
            Else
                ' Older path (defval not 2): a simpler credit choice and a nine-entry supply list
                ' that has no B2B-only HSN option.
                ExtraLbl = "Less Credit(On GST Criteria),Less Credit(All)"
                limitcl = "Select All"
                limitrw = "1000"
                limitdef = "1"

                ExtraLbl2 = "|SL|Include None,Include Exempted & Nilrated In B2B & B2CL & B2CS And HSN,Include Exempted & Nilrated Only In HSN,Include Only Exempted In B2B & B2CL & B2CS And HSN,Include Exempted Only In HSN,Include Only Nilrated In B2B & B2CL & B2CS And HSN,Include NilratedOnly In HSN,Include Only Non-Gst In B2B & B2CL & B2CS And HSN,Include Non-Gst Only In HSN"
                If AutoMode Then
                    lcr = AutoOptions.RegisteredPartyIncludeCredit
                    lcrall = AutoOptions.UnregisteredPartyIncludeCredit
                    b2crall = lcrall
                    ' Same index mapping as above, but only up to 8, so index 9 falls to
                    ' SupplyPosANeg here.
                    Select Case AutoOptions.SupplyOptionIndex
                        Case 1 : Expalone = True
                        Case 2 : ExpWithTax = True
                        Case 3 : ExpWithOutTax = True
                        Case 4 : B2CLarge = True
                        Case 5 : CDNORMCreditNote = True
                        Case 6 : CDNORUnRegister = True
                        Case 7 : SupplyPos = True
                        Case 8 : SupplyNeg = True
                        Case Else : SupplyPosANeg = True
                    End Select
                Else
                    JK_LoadCusparty(ExtraLbl, 1, limitcl, limitrw, limitdef, 2, myconn1, 0, "", "Less Credit From B2CS",
                        ExtraLbl2, 1, "Select:", "1800", "1", 2, myconn1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                    If JK_FrmCusparty.JK_Close Then GoTo EXITPMS
                    ' ElseIf makes the two credit rows exclusive: when row 0 is ticked, row 1 is
                    ' ignored.
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        lcr = True
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        lcrall = True
                    End If
                    ' b2crall comes from the form's Check1 box, independently of the grid ticks.
                    If JK_FrmCusparty.Check1.Checked = True Then b2crall = True

                    ' Rows 0 to 8 of DataGridView2 follow the nine-entry ExtraLbl2 order.
                    If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
                        SupplyPosANeg = True
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                        Expalone = True
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True Then
                        ExpWithTax = True
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(3).Cells(0).Value = True Then
                        ExpWithOutTax = True
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(4).Cells(0).Value = True Then
                        B2CLarge = True
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(5).Cells(0).Value = True Then
                        CDNORMCreditNote = True
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(6).Cells(0).Value = True Then
                        CDNORUnRegister = True
                    End If

                    If JK_FrmCusparty.DataGridView2.Rows(7).Cells(0).Value = True Then
                        SupplyPos = True
                    End If
                    If JK_FrmCusparty.DataGridView2.Rows(8).Cells(0).Value = True Then
                        SupplyNeg = True
                    End If
                End If

            End If
        End If

        ' With defval 2, the HSN query runs first with HSNVLD True, which sends control back to
        ' VALIDATION2. After validation the sections run, and control reaches
        ' RECHECK_HSNVALIDATION again with HSNVLD False, so the HSN query runs a second time and
        ' is written. For TMS, the return trip goes to SKIP_PMSB2B instead.
        If defval = 2 Then
            HSNVLD = True
            If AutoMode Then Gstr1AutoPerfLog("PHASE initial-hsn-validation goto")
            GoTo RECHECK_HSNVALIDATION
        End If
' Reached by fall-through when defval is not 2, or by the jump back from RECHECK_HSNVALIDATION.
VALIDATION2:
        If AutoMode Then Gstr1AutoPerfLog("PHASE validation2 start validateBeforeGenerate=" & AutoOptions.ValidateBeforeGenerate.ToString)
        If prjname = "PMS" Then
            ret1 = Nothing
            'validate credit & debit note any reference is not found or reference value not matched
            If AutoMode = False OrElse AutoOptions.ValidateBeforeGenerate Then
                If AutoMode Then Gstr1AutoPerfLog("START gst-validation-report")
                ret1 = MRV_GstValidationReport_Main(dg, lbl, True, FromDate, ToDate, Nothing, Nothing, False, False, Nothing, "", "GST_VALIDATION", 1, frm1, False, "", Nothing, "Register Wise", AutoMode)
                If AutoMode Then Gstr1AutoPerfLog("END gst-validation-report ret=" & If(ret1 Is Nothing, "", ret1.ToString) & " rows=" & dg.RowCount.ToString)
                ' The validation report can ask to abort by returning the text EXITPMS.
                If ret1 = "EXITPMS" Then GoTo EXITPMS
                ' More than one row means exceptions were found, and this Yes/No prompt appears in
                ' auto mode as well. Exactly one row matches neither branch and the run continues
                ' without a prompt.
                If dg.RowCount > 1 Then
                    frm1.SplitContainer1.Panel2.Visible = False
                    frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
                    result = MessageBox.Show("Exception Found In Data!!" & vbCrLf & "Do You Want To Generate GSTR-1 Report Anyway?", "GSTR1", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If result = Windows.Forms.DialogResult.No Then
                        GoTo EXITPMS
                    End If
                ElseIf gbool = False And dg.RowCount <= 0 Then
                    If AutoMode = False Then
                        result = MessageBox.Show("No Error Found!!" & vbCrLf & "Proceed To Generate GSTR-1 Report", "GSTR1", MessageBoxButtons.OKCancel)
                        If result = Windows.Forms.DialogResult.Cancel Then
                            GoTo EXITPMS
                        End If
                    End If
                    frm1.SplitContainer1.Panel2.Visible = True
                End If
            End If
            'end validate credit & debit note any reference is not found or reference value not matched
        End If

        JK_CloseProgressbar(True)
        If defval = 2 Then
            Dim mydg As New DataGridView
            ' dg is passed ByVal, so pointing it at a new grid leaves the caller's grid holding
            ' the validation rows. The sections are then filled into a grid that is not on the
            ' form.
            dg = Nothing : mydg = New DataGridView : dg = New DataGridView : dg = mydg
            JK_ShowProgressbar("GSTR-1 Report ", "Preparing...", frm1, 0, 0, "", False)
        End If

        ' flg is still False from its initialisation, so control continues into the section
        ' writers.
        If flg = False Then
            If prjname = "PMS" Then

                'this is for prepare excel sheet for gst excel	for B2B supplies to all ROW Records
                If defval = 2 Then
                    If AutoMode Then Gstr1AutoPerfLog("START query=b2b")
                    MR_B2BGST_MAIN(dg, prjname, 1, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg, False, "PMS")
                    If AutoMode Then Gstr1AutoPerfLog("END query=b2b rows=" & dg.RowCount.ToString)
                    asCopyToExcelMultiSheet(dg, "b2b", "", xlWBk, False, 2, "", DestFileGst, gsthsn, False, frm1, False, "v2_1", AutoMode, False)
                Else
                    MR_B2BGST(dg, prjname, 1, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg)
                    asCopyToExcelMultiSheet(dg, "b2b", "", xlWBk, False, 2, "", DestFileGst, Nothing, True, Nothing, False, "v2_1", False, False)
                End If

                If defval = 2 Then
                    ' A True return from JK_ReSetProgressbar stops the run at EXITPMS. The same
                    ' check follows each section on the defval 2 path.
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...b2b...", 0, 0, "", -1) Then
                        GoTo EXITPMS
                    End If
                End If

                ' The grid is emptied of data source, rows and columns before the write, so the
                ' amendment sheet b2ba is written from an empty grid. The same holds for every
                ' sheet whose name ends in "a".
                dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "b2ba", "", xlWBk, False, 3, ExtraLbl1, DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)

                If defval = 2 Then
                    If AutoMode Then Gstr1AutoPerfLog("START query=b2cl")
                    MR_B2CLGST_MAIN(dg, prjname, 1, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg, False, "PMS")
                    If AutoMode Then Gstr1AutoPerfLog("END query=b2cl rows=" & dg.RowCount.ToString)
                    asCopyToExcelMultiSheet(dg, "b2cl", "", xlWBk, False, 4, "", DestFileGst, gsthsn, False, frm1, False, "v2_1", AutoMode, False)
                Else
                    MR_B2CLGST(dg, prjname, 1, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg)
                    asCopyToExcelMultiSheet(dg, "b2cl", "", xlWBk, False, 4, "", DestFileGst, Nothing, True, Nothing, False, "v2_1", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...b2cl...", 0, 0, "", -1) Then
                        GoTo EXITPMS
                    End If
                End If

                dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "b2cla", "", xlWBk, False, 5, ExtraLbl1, DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)

                If defval = 2 Then
                    If AutoMode Then Gstr1AutoPerfLog("START query=b2cs")
                    ' b2crall reaches both the B2CS query and, on this path, the B2CS writer.
                    MR_B2CSGST_MAIN(dg, prjname, 1, b2crall, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg, False, "PMS")
                    If AutoMode Then Gstr1AutoPerfLog("END query=b2cs rows=" & dg.RowCount.ToString)
                    asCopyToExcelMultiSheet(dg, "b2cs", "", xlWBk, False, 6, "", DestFileGst, gsthsn, False, frm1, b2crall, "v2_1", AutoMode, False)
                Else
                    MR_B2CSGST(dg, prjname, 1, b2crall, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg)
                    asCopyToExcelMultiSheet(dg, "b2cs", "", xlWBk, False, 6, "", DestFileGst, Nothing, True, Nothing, False, "v2_1", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...b2cs..", 0, 0, "", -1) Then
                        GoTo EXITPMS
                    End If
                End If

                dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
                'FOR B2CSa not credit note included
                asCopyToExcelMultiSheet(dg, "b2csa", "", xlWBk, False, 7, ExtraLbl1, DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)

                'this is for prepare excel sheet for gst excel	for CDNR suplies to all ROW Records
                If defval = 2 And lcr Then
                    If AutoMode Then Gstr1AutoPerfLog("START query=cdnr")
                    MR_CDNRGST_MAIN(dg, False)
                    If AutoMode Then Gstr1AutoPerfLog("END query=cdnr rows=" & dg.RowCount.ToString)
                    asCopyToExcelMultiSheet(dg, "cdnr", "", xlWBk, False, 8, "", DestFileGst, gsthsn, False, frm1, False, "v2_1", AutoMode, False)
                Else
                    MR_GST4(dg)
                    asCopyToExcelMultiSheet(dg, "cdnr", "", xlWBk, False, 8, "", DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...cdnr......", 0, 0, "", -1) Then
                        GoTo EXITPMS
                    End If
                End If
                dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "cdnra", "", xlWBk, False, 9, ExtraLbl1, DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)
                'this is for prepare excel sheet for gst excel	for CDNUR suplies to all ROW Records
                If defval = 2 And lcrall Then
                    If AutoMode Then Gstr1AutoPerfLog("START query=cdnur")
                    MR_CDNURGST_MAIN(dg, False)
                    If AutoMode Then Gstr1AutoPerfLog("END query=cdnur rows=" & dg.RowCount.ToString)
                    asCopyToExcelMultiSheet(dg, "cdnur", "", xlWBk, False, 10, "", DestFileGst, gsthsn, False, frm1, False, "v2_1", AutoMode, False)
                Else
                    MR_CDUNREGISTERED(dg)
                    asCopyToExcelMultiSheet(dg, "cdnur", "", xlWBk, False, 10, "", DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...cdnur..", 0, 0, "", -1) Then
                        GoTo EXITPMS
                    End If
                End If
                dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "cdnura", "", xlWBk, False, 11, ExtraLbl1, DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)

                'this is for prepare excel sheet for gst excel	for export suplies to all ROW Records
                MR_EXPORT(dg)
                asCopyToExcelMultiSheet(dg, "exp", "", xlWBk, False, 12, ExtraLbl1, DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)

                dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "expa", "", xlWBk, False, 13, ExtraLbl1, DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)

                'this is for prepare excel sheet for gst excel	for at suplies to all ROW Records
                If defval = 2 Then
                    MR_GST5(dg, False)
                    asCopyToExcelMultiSheet(dg, "at", "", xlWBk, False, 14, "", DestFileGst, Nothing, False, frm1, False, "v2_1", AutoMode, False)
                Else
                    MR_GST5(dg, True)
                    asCopyToExcelMultiSheet(dg, "at", "", xlWBk, False, 14, "", DestFileGst, Nothing, True, Nothing, False, "v2_1", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing... at...", 0, 0, "", -1) Then
                        GoTo EXITPMS
                    End If
                End If
                dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "ata", "", xlWBk, False, 15, ExtraLbl1, DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)

                'this is for prepare excel sheet for gst excel	for at adjust suplies to all ROW Records
                If defval = 2 Then
                    MR_ADVANCEADJUSTED(dg, False)
                    asCopyToExcelMultiSheet(dg, "atadj", "", xlWBk, False, 16, "", DestFileGst, Nothing, False, frm1, False, "v2_1", AutoMode, False)
                Else
                    MR_ADVANCEADJUSTED(dg, True)
                    asCopyToExcelMultiSheet(dg, "atadj", "", xlWBk, False, 16, "", DestFileGst, Nothing, True, Nothing, False, "v2_1", False, False)
                End If
                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...atadj......", 0, 0, "", -1) Then
                        GoTo EXITPMS
                    End If
                End If
                dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
                asCopyToExcelMultiSheet(dg, "atadja", "", xlWBk, False, 17, ExtraLbl1, DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, False)

                'this is for prepare excel sheet for extra gst excel	for Nil & Exempted & NON-GST suplies to all Records
                If defval = 2 Then
                    If AutoMode Then Gstr1AutoPerfLog("START query=exemp")
                    ' lcr and lcrall are passed here as well, so the credit choices also reach the
                    ' nil, exempted and non-GST summary.
                    MR_NILEXEMPTEDNONGSTSUPPLIES(dg, lcr, lcrall, False)
                    If AutoMode Then Gstr1AutoPerfLog("END query=exemp rows=" & dg.RowCount.ToString)
                    asCopyToExcelMultiSheet(dg, "exemp", "", xlWBk, False, 18, "", DestFileGst, Nothing, False, frm1, False, "v2_1", AutoMode, False)
                Else
                    MR_NILEXEMPTEDNONGSTSUPPLIES(dg, lcr, lcrall, True)
                    asCopyToExcelMultiSheet(dg, "exemp", "", xlWBk, False, 18, "", DestFileGst, Nothing, True, Nothing, False, "v2_1", False, False)
                End If

                If defval = 2 Then
                    If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...exemp......", 0, 0, "", -1) Then
                        GoTo EXITPMS
                    End If
                End If
            Else
                ' Reached when prjname is not exactly "PMS", for example TMS after its HSN
                ' pre-check.
                GoTo SKIP_PMSB2B
            End If

        Else
            GoTo SKIP_REST
        End If
' Reached first from the defval 2 jump, and again after the sections, when HSNVLD is False.
RECHECK_HSNVALIDATION:

        If defval = 2 Then
            If UCase(prjname) <> "TRA" Then
                If AutoMode Then Gstr1AutoPerfLog("START query=hsn-main HSNVLD=" & HSNVLD.ToString)
                MR_HSNSUMMARYGST_MAIN_B2B_B2C(dg, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg,
                    1, lcr, lcrall, False, "PMS", hsnasPerB2B)
                If AutoMode Then Gstr1AutoPerfLog("END query=hsn-main rows=" & dg.RowCount.ToString & " HSNVLD=" & HSNVLD.ToString)
                ' The first pass only primes the HSN check. Resetting HSNVLD before jumping back
                ' makes the second arrival write the sheets.
                If HSNVLD Then
                    HSNVLD = False
                    GoTo VALIDATION2
                End If
            Else
                ' For TRA, MR_GSTTMS runs instead and HSNVLD is left unchanged, so no jump back to
                ' VALIDATION2 takes place.
                MR_GSTTMS(dg, prjname, 1)
            End If

            ' The same grid, without clearing, is written twice: to hsn(b2b) as sheet 19 and to
            ' hsn(b2c) as sheet 20, both with gsthsn.
            asCopyToExcelMultiSheet(dg, "hsn(b2b)", "", xlWBk, False, 19, "", DestFileGst, gsthsn, False, frm1, False, "v2_1", AutoMode, False)
            asCopyToExcelMultiSheet(dg, "hsn(b2c)", "", xlWBk, False, 20, "", DestFileGst, gsthsn, False, frm1, False, "v2_1", AutoMode, False)
        Else
            If UCase(prjname) <> "TRA" Then
                MR_HSNSUMMARY(dg, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg,
                    1, lcr, lcrall)
            Else
                MR_GSTTMS(dg, prjname, 1)
            End If
            ' The older path writes a single hsn sheet at position 19.
            asCopyToExcelMultiSheet(dg, "hsn", "", xlWBk, False, 19, "", DestFileGst, Nothing, True, Nothing, False, "v2_1", False, False)
        End If
        If defval = 2 Then
            If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...hsn...", 0, 0, "", -1) Then
                GoTo EXITPMS
            End If
        End If
        dg.DataSource = Nothing : dg.Rows.Clear() : dg.Columns.Clear()
        'this is for prepare excel sheet for gst excel	for docs to all ROW Records

        If defval = 2 Then
            ' The progress bar is closed before the final write. docs is the only sheet on this
            ' path with the fifth argument True, and JSON is requested only in auto mode with
            ' GenerateJson set.
            MR_DOCS(dg, False)
            JK_CloseProgressbar(True)
            asCopyToExcelMultiSheet(dg, "docs", "", xlWBk, True, 21, "", DestFileGst, Nothing, False, frm1, False, "v2_1", AutoMode, AutoMode AndAlso AutoOptions.GenerateJson)
        Else
            MR_DOCS(dg, True)
            asCopyToExcelMultiSheet(dg, "docs", "", xlWBk, True, 21, "", DestFileGst, Nothing, True, frm1, False, "v2_1", AutoMode, AutoMode AndAlso AutoOptions.GenerateJson)
        End If


        If defval = 2 Then
            If JK_ReSetProgressbar("GSTR-1 Report ", "Preparing...docs.....", 0, 0, "", -1) Then
                GoTo EXITPMS
            End If
        End If
        ' Skips the TMS block after the PMS sections finish.
        GoTo SKIP_REST
SKIP_PMSB2B:

        ' TMS writes only four sheets. The first three get an empty file path and version; the HSN
        ' sheet is the final write and carries the path, the last-sheet flag and the auto-mode
        ' JSON request. Other project names reaching this label write nothing.
        If prjname = "TMS" Then
            MR_B2BGST_MAIN(dg, prjname, 1, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2b", "", xlWBk, False, 2, "", "", gsthsn, False, Nothing, False, "", False, False)
            'ends
            'this is for prepare excel sheet for gst excel	for B2CL supplies to all ROW Records
            MR_B2CLGST_MAIN(dg, prjname, 1, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2cl", "", xlWBk, False, 4, "", "", gsthsn, False, Nothing, False, "", False, False)
            'ends
            'this is for prepare excel sheet for gst excel	for B2CS supplies to all ROW Records
            MR_B2CSGST_MAIN(dg, prjname, 1, b2crall, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg, False, prjname)
            asCopyToExcelMultiSheet(dg, "b2cs", "", xlWBk, False, 6, "", "", gsthsn, False, Nothing, b2crall, "", False, False)
            'ends
            MR_HSNSUMMARYGST_MAIN(dg, Expalone, ExpWithTax, ExpWithOutTax, B2CLarge, CDNORMCreditNote, CDNORUnRegister, SupplyPos, SupplyNeg, SupplyPosANeg, 1, lcr, lcrall, False, prjname, False)
            JK_CloseProgressbar(True)
            asCopyToExcelMultiSheet(dg, "hsn", "", xlWBk, True, 19, "", DestFileGst, Nothing, False, frm1, False, "", AutoMode, AutoMode AndAlso AutoOptions.GenerateJson)
        End If
' Normal completion: the connection is closed and locals are reset. Assigning Nothing to the
' Boolean flags makes them False. Control then falls into EXITPMS.
SKIP_REST:
        If defval = 2 Then JK_CloseProgressbar(True)

        dg.DataSource = Nothing
        myconn1.Close()
        ExtraLbl = Nothing : limitcl = Nothing : limitrw = Nothing : limitdef = Nothing
        prjname = Nothing : lcr = Nothing : lcrall = Nothing : SupplyPosANeg = Nothing : Expalone = Nothing : ExpWithTax = Nothing
        ExpWithOutTax = Nothing : B2CLarge = Nothing : CDNORMCreditNote = Nothing : CDNORUnRegister = Nothing : SupplyPos = Nothing : SupplyNeg = Nothing
        Rst = True
EXITPMS:
        ' Every path after the template copy lands here, including the error handler. On Error
        ' Resume Next keeps the remaining cleanup steps going if one of them fails.
        On Error Resume Next : If defval = 2 Then JK_CloseProgressbar(True)
        ' phantomStop is Nothing when the run failed before the thread was created. Setting it
        ' makes WaitOne return True, which ends the polling loop.
        If Not phantomStop Is Nothing Then phantomStop.Set()
        ' The connection may already be closed by SKIP_REST, or may still be Nothing on early
        ' exits.
        If Not myconn1 Is Nothing AndAlso myconn1.State = ConnectionState.Open Then
            myconn1.Close()
        End If
        ' Handles both the Excel workbook and the XLSX fallback object, and is reached even when
        ' xlWBk was never assigned.
        dmSafeCleanupExcel(xlWBk)
        ' Forcing a collection and waiting for finalizers lets the runtime wrappers of released
        ' COM objects finish before the function returns.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' Every path through EXITPMS returns an empty string, whether the run finished, was
        ' cancelled or hit an error.
        Return ""
ERRHANDLER:
        ' Any runtime error is logged and then handled like an abort, by resuming at the shared
        ' cleanup.
        objErr.pmsRuntimeExceptionTracker(Err(), "dmGenerateExcelforOfflineItility", True)
        Resume EXITPMS
    End Function
End Module
