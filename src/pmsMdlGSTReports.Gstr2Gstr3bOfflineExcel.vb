' Builds GST return workbooks in Excel from application data: one function fills a GSTR-2 template
' section by section, the other fills a GSTR-3B macro-enabled utility. Each run makes sure its
' template sits in the OPERATION folder, moving it there from the startup folder if needed. It
' then copies the template to a time-stamped file under OPERATION\GSTUPDATE, opens that copy in a
' late-bound Excel instance and writes the computed data into it. For GSTR-2, every section is
' first computed into the one shared grid and then copied to its sheet, so each copy must follow
' its own compute call. Runs that end early or fail after Excel has started go through
' MR_QuitExcel, and any OleDb connection opened for the run is closed.
Imports System.IO
Imports System.Data.OleDb
Imports System.Collections.Specialized
Imports System.Runtime.InteropServices

Partial Module pmsMdlGSTReports


#Region "Generate GSTR-2 ExcelSheet"


    ''' <summary>
    ''' Returns "" when the workbook is finished and 0 when the user stops after validation. It
    ''' returns Nothing on error and on the other early exits, since the function has no declared
    ''' return type. Only a "PMS" run with defval = 2 shows the options dialog. Otherwise every
    ''' section flag stays False and the sections run with their defaults.
    ''' </summary>
    Function MR_GSTR2ForOfflineItility(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label,
                                       ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1, Optional ByVal prjname As String = "PMS")
        ' A failing step ends the run. The handler at the end quits Excel, closes the connection
        ' and returns Nothing.
        On Error GoTo ErrHandler
        Dim xlApp As Object
        Dim ans As Object
        Dim GSTR1Filename1 As String
        Dim q As String
        Dim PartyColumWitdth As String
        Dim PartyColumnVisible As String
        Dim TypeOfcustomer As String
        Dim BranchWise As String
        Dim BranchWiseDefaultVal As String
        Dim Invoiceddefault As String
        Dim DataDuplicateQuery As String
        Dim rbOpt As DialogResult = Windows.Forms.DialogResult.None
        ' gsthsn is emptied before any section runs. It is then passed to asCopyToExcelGST2 for
        ' every section except exemp.
        gsthsn.Tables.Clear()

        If prjname = "PMS" Then
            ans = Nothing
            ' Validation fills dg with its exception rows. A result of "EXITPMS" ends the run with
            ' 0 before any template or Excel work.
            ans = MRV_GstValidationReport_Main(dg, lbl, True, FromDate, ToDate, Nothing, Nothing, False, False, Nothing, "", "GST_VALIDATION", 1, frm1, False, "", Nothing, "Register Wise", False)
            If ans = "EXITPMS" Then
                Return 0
            End If
            ' The prompts depend on the row count. With more than one row, the user gets a Yes/No
            ' choice. With no rows and gbool False, the user gets OK/Cancel. With exactly one row,
            ' or with gbool True and no rows, the run continues without any prompt.
            If dg.RowCount > 1 Then
                ' Panel2 is hidden and Panel1 fills the form, so the exceptions grid is shown
                ' while the user decides. frm1 is late-bound and must expose SplitContainer1.
                frm1.SplitContainer1.Panel2.Visible = False
                frm1.SplitContainer1.Panel1.Dock = DockStyle.Fill
                rbOpt = MessageBox.Show("Exception Found In Data!!" & vbCrLf & "Do You Want To Generate GSTR-2 Report Anyway?", "GSTR2", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If rbOpt = Windows.Forms.DialogResult.No Then
                    Return 0
                End If
            Else
                If gbool = False And dg.RowCount <= 0 Then
                    rbOpt = MessageBox.Show("No Error Found!!" & vbCrLf & "Proceed To Generate GSTR-2 Report", "GSTR1", MessageBoxButtons.OKCancel, MessageBoxIcon.None)
                    If rbOpt = Windows.Forms.DialogResult.Cancel Then
                        Exit Function
                    End If
                    ' After OK, Panel2 is shown again.
                    frm1.SplitContainer1.Panel2.Visible = True
                End If
            End If
        End If

        ' The template is resolved from four cases. If V1.1 is already in OPERATION, it is used as
        ' is. If neither version is in the startup folder, a missing-file message ends the run. If
        ' only V1.0 is there, the older-version message ends the run. If V1.1 is there, with or
        ' without V1.0, it is moved into OPERATION.
        If Not File.Exists((Application.StartupPath & "\OPERATION\GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx")) Then
            If Not File.Exists(Application.StartupPath & "\GSTR2_Excel_Workbook_TemplateNew_V1.0.xlsx") And
                Not File.Exists(Application.StartupPath & "\GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx") Then
                MessageBox.Show("FILE: GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx Not Exist in PMS." +
                                vbCrLf + "Please copy this file under folder:-" + Application.StartupPath)

                Exit Function
            ElseIf File.Exists(Application.StartupPath & "\GSTR2_Excel_Workbook_TemplateNew_V1.0.xlsx") And
                Not File.Exists(Application.StartupPath & "\GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx") Then
                MessageBox.Show("You have older version of Excel " + vbCrLf + "FILE: GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx Not Exist in PMS." +
                                vbCrLf + "Please copy this file under folder:-" + Application.StartupPath)

                Exit Function
            End If
            ' CreateDirectory does nothing when the folder already exists. File.Move can't
            ' collide, because the target was just found to be missing.
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
            File.Move(Application.StartupPath & "\GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx", Application.StartupPath & "\OPERATION\GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx")
        End If

        If Directory.Exists((Application.StartupPath & "\OPERATION\GSTUPDATE")) = False Then Directory.CreateDirectory((Application.StartupPath & "\OPERATION\GSTUPDATE"))
        ' The name is cdt2 as ddMMMyy, then the time as HHmmss. HH is the 24-hour clock, so runs
        ' at different times on the same cdt2 get different names.
        GSTR1Filename1 = Application.StartupPath & "\OPERATION\GSTUPDATE\" + LTrim(RTrim("Multi_Section_SheetGstr2" & Format(cdt2, "ddMMMyy") + TimeOfDay.ToString("HH:mm:ss").Replace(":", ""))) + ".xlsx"
        ' The backslash before each "/" makes it a literal slash instead of the culture's date
        ' separator. Both bounds therefore always read year/month/day with four, two and two
        ' digits.
        P_Dt1 = Format(FromDate, "yyyy\/MM\/dd")
        P_Dt2 = Format(ToDate, "yyyy\/MM\/dd")
        ' Excel is started before the replace prompt. Answering No must therefore quit it, as done
        ' below.
        xlApp = CreateObject("Excel.Application") 'open excel application

        Dim res As DialogResult
        ' A clash only happens when an earlier run produced the same cdt2 text and the same
        ' HHmmss.
        If IO.File.Exists(GSTR1Filename1) = True Then
            res = MessageBox.Show("GST Returns:- Multi Section Excel File Already Exist." + vbCrLf + "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If res = Windows.Forms.DialogResult.No Then
                MR_QuitExcel(xlApp)
                Exit Function
            End If
        End If

        ' The copy overwrites any existing file, and the OPERATION template itself is never
        ' opened. Every sheet write goes into this copy.
        File.Copy(Application.StartupPath & "\OPERATION\GSTR2_Excel_Workbook_TemplateNew_V1.1.xlsx", GSTR1Filename1, True)

        xlApp.Workbooks.Open(GSTR1Filename1)

        Dim DTSTO As DataTable = New DataTable
        Dim ds11 As DataSet = New DataSet
        Dim strFinalQ As String = ""
        Dim cnnexc As OleDbConnection = New OleDbConnection
        ' From here on, every exit path closes cnnexc.
        pmsOpenConnection(cnnexc)
        Dim Regicereg As Boolean = False
        Dim Unregicereg As Boolean = False
        Dim defval_B2Bgstr2 As Boolean = False
        Dim defval_ITC13gstr2 As Boolean = False
        Dim defval_ITCREVERSAL42gstr2 As Boolean = False
        Dim defval_B2BCDTNgstr2 As Boolean = False
        Dim defval_CDTNURgstr2 As Boolean = False
        Dim defval_B2BURgstr2 As Boolean = False
        Dim defval_B2Bgstnotin2A As Boolean = False
        Dim defval_B2B_TYPE_TCS_Only As Boolean = False
        Dim defval_B2B_TYPE_DIFFERNCE_Only As Boolean = False
        Dim B2BCUNGSTR2 As Boolean = False
        Dim dtable1 As DataTable = New DataTable
        Dim definval_B2B As Boolean = False
        Dim defval_B2BCUN As Boolean = False
        Dim defval_NILEXGstr2_withoptionnew As Integer = 0
        Dim defval_NILEXGstr2_withoption1 As Integer = 0
        Dim TypeOfCustomerNew As String
        Dim Branch As String
        Dim Gstr1Datagrid As DataGridView

        Gstr1Datagrid = dg

        ' The outer test ignores case, but the inner test needs exact "PMS". For example, prjname
        ' "pms" with defval 2 passes the first test and skips the dialog, so all flags stay False.
        If UCase(prjname) = "PMS" Then
            If defval = 2 Then
                If prjname = "PMS" Then

                    'CHECK IF THERE IS REGI PARTY WITH CREDIT
                    q = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSREGPARTY'"
                    dtable1.Dispose()
                    dtable1 = New DataTable
                    ' Val turns FieldValue1 into a number, so "1" sets the flag while "0" or
                    ' non-numeric text leaves it False. A missing row also leaves it False.
                    dtable1 = pmsFillTable(q, cnnexc)
                    If dtable1.Rows.Count > 0 Then
                        If Val(dtable1.Rows(0).Item("FieldValue1").ToString) > 0 Then
                            Regicereg = True
                        End If
                    End If
                    'CHECK IF THERE IS UNREGI PARY WITH CREDIT
                    q = "Select [FieldValue1] from PARAMETER2 where ucase(fieldname1)='GSTCREDITLESSUNREGPARTY'"
                    dtable1.Dispose()
                    dtable1 = New DataTable
                    dtable1 = pmsFillTable(q, cnnexc)

                    If dtable1.Rows.Count > 0 Then
                        If Val(dtable1.Rows(0).Item("FieldValue1").ToString) > 0 Then
                            Unregicereg = True
                            ' B2BCUNGSTR2 always equals Unregicereg and is the flag given to the
                            ' b2bur section.
                            B2BCUNGSTR2 = True
                        End If
                    End If

                    ' The four branches differ only in which entries carry the "|SL|" prefix: the
                    ' registered entry when Regicereg is set, the unregistered entry when
                    ' Unregicereg is set. Branch, widths and visibility are the same in all of
                    ' them. Rows 0 and 1 of DataGridView1 are later compared against these same
                    ' flags.
                    If Regicereg = True And Unregicereg = True Then
                        TypeOfcustomer = "|SL|Registered Party Report (Include Credit)," +
                                        "|SL|UnRegistered Party Report (Include Credit)"
                        Branch = "Select All"
                        PartyColumWitdth = "2000,2000"
                        PartyColumnVisible = "1,1"
                    ElseIf Regicereg = True And Unregicereg = False Then

                        TypeOfcustomer = "|SL|Registered Party Report (Include Credit)," +
                                         "UnRegistered Party Report (Include Credit)"
                        Branch = "Select All"
                        PartyColumWitdth = "2000,2000"
                        PartyColumnVisible = "1,1"
                    ElseIf Regicereg = False And Unregicereg = True Then
                        TypeOfcustomer = "Registered Party Report (Include Credit)," +
                                         "|SL|UnRegistered Party Report (Include Credit)"
                        Branch = "Select All"
                        PartyColumWitdth = "2000,2000"
                        PartyColumnVisible = "1,1"
                    ElseIf Regicereg = False And Unregicereg = False Then
                        TypeOfcustomer = "Registered Party Report (Include Credit)," +
                                         "UnRegistered Party Report (Include Credit)"
                        Branch = "Select All"
                        PartyColumWitdth = "2000,2000"
                        PartyColumnVisible = "1,1"
                    End If

                    DataDuplicateQuery = "BY RECEIVING NO AND INVOICE DATE,BY INVOICE NO AND INVOICE DATE "
                    BranchWise = "Select All"
                    BranchWiseDefaultVal = "2500"
                    Invoiceddefault = "1"
                    ' Nine entries are offered here, but only the ticks in rows 0 and 1 of
                    ' DataGridView2 are read afterwards.
                    TypeOfCustomerNew = "|SL|Include None," +
                                        "Include Exempted & Nilrated In B2B & B2CS And HSN," +
                                        "Include Exempted & Nilrated Only In HSN," +
                                        "Include Only Exempted In B2B & B2CS And HSN," +
                                        "Include Exempted Only In HSN," +
                                        "Include Only Nilrated In B2B & B2CS And HSN," +
                                        "Include NilratedOnly In HSN," +
                                        "Include Only Non-Gst In B2B & B2CS And HSN," +
                                        "Include Non-Gst Only In HSN"
                    ' The user's choices come back through JK_FrmCusparty's grids. DataGridView1,
                    ' DataGridView2 and DataGridView3 are each read by fixed row index.
                    JK_ModCusparty.JK_LoadCusparty(TypeOfcustomer, 1, Branch, PartyColumWitdth, PartyColumnVisible, 2, cnnexc, 1, "", "", DataDuplicateQuery, 1, BranchWise, BranchWiseDefaultVal, Invoiceddefault, 2, cnnexc, TypeOfCustomerNew, 1, "Select:", "600", "1", 2, cnnexc, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                    ' A closed or cancelled dialog ends the run. The Excel instance created above
                    ' is quit and the connection closed here.
                    If JK_FrmCusparty.JK_Close = True Then
                        MR_QuitExcel(xlApp)
                        cnnexc.Close()
                        Exit Function
                    End If

                    ' The cell values are compared with True. An unticked row leaves its flag
                    ' False.
                    If JK_FrmCusparty.DataGridView1.Rows.Item(0).Cells(0).Value = True Then definval_B2B = True
                    If JK_FrmCusparty.DataGridView1.Rows.Item(1).Cells(0).Value = True Then defval_B2BCUN = True

                    ' A mismatch means the user changed a tick that the GST parameters fix. For
                    ' example, Regicereg True with row 0 unticked gives definval_B2B False.
                    ' Choosing option 1 opens the settings form and ends the run. Any other answer
                    ' continues, and the sections still follow Regicereg and Unregicereg, because
                    ' the two tick values are not used after this check.
                    If Not (Regicereg = definval_B2B) Or Not (Unregicereg = defval_B2BCUN) Then


                        Dim strmesg As String = Space(2) & "Changes In Credit Note Selection For Register Or" + vbCrLf + Space(2) & " UnRegister Party To Prepare GSTR-2 Is Not Allowed Here. " + vbCrLf + Space(5) & "To Change The Setting Go To->Settings->Gst Parameters"
                        Dim ans11 As Integer
                        ans11 = ShowCustomeMsgBoxJK(strmesg, "&Open Gst Setting,&Ok! Prepare GSTR-2", "Credit Note Setting Not Allowed Here!", "", "1", JK_ModCustomeMsgBox.enmMsgBoxStyle.MsgInfo, 25, Nothing, Nothing, Nothing)
                        If ans11 = 1 Then
                            Dim F1 As New pmsFrmGSTParameter
                            F1.MdiParent = MdiForm
                            ' The settings form gets the connection string before cnnexc is
                            ' closed. It is shown as an MDI child of MdiForm.
                            MRV_CreditSetting4regunregparty(F1, cnnexc.ConnectionString)
                            F1.Show()
                            MR_QuitExcel(xlApp)
                            cnnexc.Close()
                            Exit Function
                        End If

                    End If


                    ' The first two rows of DataGridView2 become 1/0 integers. Rows 0 to 8 of
                    ' DataGridView3 become the nine section switches. If the dialog returns fewer
                    ' rows, the fixed indexes raise an error, and ErrHandler ends the run.
                    If JK_FrmCusparty.DataGridView2.Rows.Item(0).Cells(0).Value = True Then defval_NILEXGstr2_withoptionnew = 1 Else defval_NILEXGstr2_withoptionnew = 0
                    If JK_FrmCusparty.DataGridView2.Rows.Item(1).Cells(0).Value = True Then defval_NILEXGstr2_withoption1 = 1 Else defval_NILEXGstr2_withoption1 = 0
                    If JK_FrmCusparty.DataGridView3.Rows.Item(0).Cells(0).Value = True Then defval_B2Bgstr2 = True
                    If JK_FrmCusparty.DataGridView3.Rows.Item(1).Cells(0).Value = True Then defval_ITC13gstr2 = True
                    If JK_FrmCusparty.DataGridView3.Rows.Item(2).Cells(0).Value = True Then defval_ITCREVERSAL42gstr2 = True
                    If JK_FrmCusparty.DataGridView3.Rows.Item(3).Cells(0).Value = True Then defval_B2BCDTNgstr2 = True
                    If JK_FrmCusparty.DataGridView3.Rows.Item(4).Cells(0).Value = True Then defval_CDTNURgstr2 = True
                    If JK_FrmCusparty.DataGridView3.Rows.Item(5).Cells(0).Value = True Then defval_B2BURgstr2 = True
                    If JK_FrmCusparty.DataGridView3.Rows.Item(6).Cells(0).Value = True Then defval_B2Bgstnotin2A = True
                    If JK_FrmCusparty.DataGridView3.Rows.Item(7).Cells(0).Value = True Then defval_B2B_TYPE_TCS_Only = True
                    If JK_FrmCusparty.DataGridView3.Rows.Item(8).Cells(0).Value = True Then defval_B2B_TYPE_DIFFERNCE_Only = True

                End If
            End If
        End If
        '1--- Call B2b datagrid
        '******************************
        MR_B2BGST2_Main(Gstr1Datagrid, prjname, 1, defval_NILEXGstr2_withoptionnew, defval_NILEXGstr2_withoption1, defval_ITC13gstr2, defval_ITCREVERSAL42gstr2, defval_B2BCDTNgstr2, defval_CDTNURgstr2, defval_B2BURgstr2, defval_B2Bgstnotin2A, defval_B2B_TYPE_TCS_Only, defval_B2B_TYPE_DIFFERNCE_Only, defval_B2Bgstr2, False, "PMS")
        ' Gstr1Datagrid is the same object as dg, so each section's result replaces the last one.
        ' The b2b data goes to sheet index 2. Moving a copy call before its compute call would
        ' write the previous section's rows.
        asCopyToExcelGST2(Gstr1Datagrid, "b2b", "", xlApp, False, 2, "", "", gsthsn, False, Nothing, False)
        '2--- Call  B2bur datagrid
        '******************************
        MR_B2CSGST2_Main(Gstr1Datagrid, prjname, 1, B2BCUNGSTR2, defval_NILEXGstr2_withoptionnew, defval_NILEXGstr2_withoption1, defval_ITC13gstr2, defval_ITCREVERSAL42gstr2, defval_B2BCDTNgstr2, defval_CDTNURgstr2, defval_B2BURgstr2, defval_B2Bgstnotin2A, defval_B2B_TYPE_TCS_Only, defval_B2B_TYPE_DIFFERNCE_Only, defval_B2Bgstr2, False, "PMS")

        ' Only the b2bur copy passes B2BCUNGSTR2 in the last argument. Every other section passes
        ' False.
        asCopyToExcelGST2(Gstr1Datagrid, "b2bur", "", xlApp, False, 3, "", "", gsthsn, False, Nothing, B2BCUNGSTR2)
        '******************************
        '3--- Call  CDTN datagrid
        '******************************
        If Regicereg = True Then

            ' The cdnr section (sheet 6) runs only when the registered-party credit parameter is
            ' set. The cdnur section (sheet 7) runs only for the unregistered one. A skipped sheet
            ' keeps the template's content.
            MR_CDNRGST2_MAIN(Gstr1Datagrid, False)
            asCopyToExcelGST2(Gstr1Datagrid, "cdnr", "", xlApp, False, 6, "", "", gsthsn, False, Nothing, False)
        End If
        '******************************
        '4--- Call  CDTNUR datagrid
        '******************************
        If Unregicereg = True Then

            MR_CDNURGST2_MAIN(Gstr1Datagrid, False)
            asCopyToExcelGST2(Gstr1Datagrid, "cdnur", "", xlApp, False, 7, "", "", gsthsn, False, Nothing, False)
        End If
        '******************************
        '5--- Call  Nilexempted datagrid
        '******************************


        MR_NILEXEMPTEDNONGSTSUPPLIES4GST2(Gstr1Datagrid, Regicereg, Unregicereg, False)
        ' The exemp sheet (index 10) is the only copy that passes Nothing instead of gsthsn.
        asCopyToExcelGST2(Gstr1Datagrid, "exemp", "", xlApp, False, 10, "", "", Nothing, False, Nothing, False)
        MR_HSNSUMMARYGST2_MAIN(Gstr1Datagrid, defval_NILEXGstr2_withoptionnew, defval_NILEXGstr2_withoption1, defval_ITC13gstr2, defval_ITCREVERSAL42gstr2, defval_B2BCDTNgstr2, defval_CDTNURgstr2, defval_B2BURgstr2, defval_B2Bgstnotin2A, defval_B2B_TYPE_TCS_Only, defval_B2B_TYPE_DIFFERNCE_Only, defval_B2Bgstr2, 1, Regicereg, Unregicereg, False, prjname)

        ' The progress bar is closed before the last copy. A defval = 2 run closes it again
        ' afterwards.
        JK_CloseProgressbar(True)
        ' Only this last copy passes True in the fifth argument, the output path and frm1. The
        ' earlier copies pass False, "" and Nothing.
        asCopyToExcelGST2(Gstr1Datagrid, "hsnsum", "", xlApp, True, 12, "", GSTR1Filename1, gsthsn, False, frm1, False)
        If defval = 2 Then JK_CloseProgressbar(True)


        Gstr1Datagrid.DataSource = Nothing
        cnnexc.Close()

        TypeOfcustomer = Nothing
        Branch = Nothing
        PartyColumWitdth = Nothing
        PartyColumnVisible = Nothing
        prjname = Nothing
        Regicereg = False
        Unregicereg = False
        defval_B2Bgstr2 = False
        defval_ITC13gstr2 = False
        defval_ITCREVERSAL42gstr2 = False
        defval_B2BCDTNgstr2 = False
        defval_CDTNURgstr2 = False
        defval_B2BURgstr2 = False
        defval_B2Bgstnotin2A = False
        defval_B2B_TYPE_TCS_Only = False
        defval_B2B_TYPE_DIFFERNCE_Only = False

        Return ""
' xlApp can still be Nothing here if the error came before Excel started, and MR_QuitExcel returns
' at once in that case. cnnexc is Nothing if the error came before its declaration line ran.
ErrHandler:
        MessageBox.Show(Err.Description, "GSTR2", MessageBoxButtons.OK, MessageBoxIcon.Error)
        MR_QuitExcel(xlApp)
        If cnnexc IsNot Nothing Then cnnexc.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' xlApp is passed ByRef, so the caller's variable is cleared. DisplayAlerts is turned off so
    ''' Quit does not stop on a save prompt for the open workbook.
    ''' </summary>
    Private Sub MR_QuitExcel(ByRef xlApp As Object)
        If xlApp Is Nothing Then Return
        xlApp.DisplayAlerts = False
        xlApp.Quit()
        dmReleaseObjects(xlApp)
        xlApp = Nothing
    End Sub

    ''' <summary>
    ''' Quits Excel and closes the connection in one call. Because xlApp is passed ByVal here, the
    ''' caller's own reference is not set to Nothing.
    ''' </summary>
    Friend Sub dmEndGstRun(ByVal xlApp As Object, ByVal conn As OleDb.OleDbConnection)
        MR_QuitExcel(xlApp)
        If conn IsNot Nothing Then conn.Close()
    End Sub

#End Region


    ''' <summary>
    ''' Passing AutoOptions turns on auto mode: an existing output file is overwritten without
    ''' asking, and OpenExcelAfterGenerate is forwarded to the writer. The function returns "" on
    ''' success or when the builder signals a stop, and Nothing on the other exits and on error.
    ''' </summary>
    Public Function MR_GenerateExcelForGSTR3B(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label,
                                              ByVal oldnew As Integer,
                               Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing,
                                Optional ByVal prjname As String = "PMS", Optional ByVal AutoOptions As GSTR3BAutoGenerateOptions = Nothing)
        ' Until the handler is set below, errors in opening the connection and building the data
        ' are skipped and execution moves to the next line.
        On Error Resume Next
        Dim IsAutoMode As Boolean = AutoOptions IsNot Nothing
        Dim xlApp As Object
        Dim GSTR1Filename As String
        Dim cnn As OleDbConnection = New OleDbConnection
        pmsOpenConnection(cnn)
        ' Both data sets are emptied before the builders run.
        dsGSTR1.Tables.Clear()
        dsGstr3.Tables.Clear()

        Dim ld As New ListDictionary
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        ' The "TRA" test ignores case. Either builder returns a ListDictionary in which key "3" is
        ' the stop signal and keys "1" and "2" hold the two tables for the sheet.
        If UCase(prjname) = "TRA" Then
            ld = MR_GSTR3BTMS(dg, prjname, 1)
        Else
            ld = MR_GSTR3B(frm1, dg, lbl, oldnew, AutoOptions)
        End If

        If ld("3") = True Then
            cnn.Close()
            Return ""
        End If
        dt1 = ld("1")
        dt2 = ld("2")

        ' From the template lookup to the sheet write, a failing step ends the run. The handler at
        ' the end quits Excel, closes the connection and returns Nothing.
        On Error GoTo ErrHandler
        ' Only V4.7 is accepted. If it is found in the startup folder, it is moved into OPERATION.
        ' Otherwise the run ends with a message.
        If Not File.Exists((Application.StartupPath & "\OPERATION\GSTR3B_Excel_Utility_V4.7.xlsm")) Then
            If Not File.Exists(Application.StartupPath & "\GSTR3B_Excel_Utility_V4.7.xlsm") Then
                MessageBox.Show("FILE: GSTR3B_Excel_Utility_V4.7.xlsm Not Exist in PMS." +
                                vbCrLf + "Please copy this file under folder:-" + Application.StartupPath)
                cnn.Close()
                Exit Function
            End If
            Directory.CreateDirectory(Application.StartupPath & "\OPERATION")
            File.Move(Application.StartupPath & "\GSTR3B_Excel_Utility_V4.7.xlsm", Application.StartupPath & "\OPERATION\GSTR3B_Excel_Utility_V4.7.xlsm")
        End If


        If Directory.Exists((Application.StartupPath & "\OPERATION\GSTUPDATE")) = False Then Directory.CreateDirectory((Application.StartupPath & "\OPERATION\GSTUPDATE"))
        ' The name uses the same cdt2-plus-time scheme as GSTR-2 but keeps the .xlsm extension of
        ' the template.
        GSTR1Filename = Application.StartupPath & "\OPERATION\GSTUPDATE\" + LTrim(RTrim("GSTR3B_EXCEL_SHEET_" & Format(cdt2, "ddMMMyy") + TimeOfDay.ToString("HH:mm:ss").Replace(":", ""))) + ".xlsm"
        xlApp = CreateObject("Excel.Application") 'open excel application
        Dim res As DialogResult
        If IO.File.Exists(GSTR1Filename) = True Then
            ' In auto mode no prompt appears, so File.Copy with overwrite True replaces the
            ' existing file.
            If Not IsAutoMode Then
                res = MessageBox.Show("GST Returns:- GSTR3B_EXCEL_SHEET Already Exist." + vbCrLf + "Do you want to replace?", "PMS", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                If res = Windows.Forms.DialogResult.No Then
                    MR_QuitExcel(xlApp)
                    cnn.Close()
                    Exit Function
                End If
            End If
        End If


        File.Copy(Application.StartupPath & "\OPERATION\GSTR3B_Excel_Utility_V4.7.xlsm", GSTR1Filename, True)
        xlApp.Workbooks.Open(GSTR1Filename)
        Dim dt4 As DataTable = New DataTable
        Dim ds11 As DataSet = New DataSet
        Dim strFinalQ As String = ""

        ' If() only evaluates AutoOptions.OpenExcelAfterGenerate when auto mode is on, so a
        ' Nothing AutoOptions is never dereferenced. Outside auto mode, False is passed.
        MR_CopyToExcelGST3B(dg, dt1, dt2, "GSTR-3B", "", xlApp, True, 2, "", GSTR1Filename, frm1, IsAutoMode, If(IsAutoMode, AutoOptions.OpenExcelAfterGenerate, False))
        ' After the sheet is written, errors in the cleanup steps are skipped again.
        On Error Resume Next


        ' The success path releases the COM reference but does not call Quit, unlike MR_QuitExcel.
        Marshal.ReleaseComObject(xlApp)
        xlApp = Nothing
        cnn.Close()
        prjname = Nothing
        xlApp = Nothing
        GSTR1Filename = Nothing
        Return ""
ErrHandler:
        MessageBox.Show(Err.Description, "GSTR3B", MessageBoxButtons.OK, MessageBoxIcon.Error)
        MR_QuitExcel(xlApp)
        If cnn IsNot Nothing Then cnn.Close()
        Return Nothing
    End Function

End Module
