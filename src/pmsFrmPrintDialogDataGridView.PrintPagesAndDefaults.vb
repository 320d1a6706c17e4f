' Collects print settings from a dialog and turns them into the numeric flags that a text-printing
' routine takes. Changes to the check boxes and combo boxes call PrintPagesCount, so the page
' estimate stays current as options change. Picking a paper name fills in the width and height
' boxes, and Command1 sets a flag and ends the dialog with OK. PrintPagesReport then reads every
' control, loads the parameter table, and calls SK_PrintTextPages_NET in a way that depends on
' MenuDisp. Finally it recreates Print.Txt under the OPERATION\PRINTING folder and writes a
' control sequence to it.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json
Partial Friend Class pmsFrmPrintDialogDataGridView
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The caller reads this label's text as a flag: Command1 sets it to 1 before the dialog
    ''' closes.
    ''' </summary>
    Public WithEvents lblPrintOrClose As System.Windows.Forms.Label
    Public WithEvents RdbPortrait As System.Windows.Forms.RadioButton
    Public WithEvents RdbLandScape As System.Windows.Forms.RadioButton
    Public WithEvents Label24 As System.Windows.Forms.Label

	''' <summary>
	''' Check1, Check2 and Check8 each recount pages whenever their state changes, and On Error
	''' Resume Next keeps a failure in the recount from stopping the dialog.
	''' </summary>
	Private Sub Check1_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check1.CheckStateChanged
		On Error Resume Next
		PrintPagesCount()

	End Sub

	Private Sub Check2_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check2.CheckStateChanged
		On Error Resume Next
		PrintPagesCount()

	End Sub

	Private Sub Check3_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check3.CheckStateChanged
		On Error Resume Next

	End Sub

	Private Sub Check4_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check4.CheckStateChanged

	End Sub

	Private Sub Check8_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check8.CheckStateChanged
		On Error Resume Next
		PrintPagesCount()

	End Sub

	Private Sub CheckDefaultPrint_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CheckDefaultPrint.CheckStateChanged
		On Error Resume Next

		' Nothing further happens while Combo4 holds only blanks.
		If Combo4.Text.Trim = "" Then Exit Sub

		If CheckDefaultPrint.CheckState = CheckState.Checked Then
		End If
	End Sub

	Private Sub Combo1_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo1.TextChanged
		On Error Resume Next

		' RG_getRptName runs on both text and selection changes, so a typed value and a picked
		' value both reach it.
		RG_getRptName()

	End Sub

	Private Sub Combo1_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo1.SelectedIndexChanged
		On Error Resume Next

		RG_getRptName()
	End Sub

	Private Sub RG_getRptName()

	End Sub


	Private Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
        On Error Resume Next

        ' Ending the dialog through DialogResult hides it and keeps the form and its controls
        ' alive, so the caller can still read this flag and the chosen settings.
        lblPrintOrClose.Text = 1
        Me.DialogResult = DialogResult.OK

    End Sub
    ''' <summary>
    ''' Each option control becomes a 0/1 or small numeric code, and these codes are passed in a
    ''' fixed order to SK_PrintTextPages_NET; frm is forwarded only on the MenuDisp = 100 path.
    ''' </summary>
    Public Function PrintPagesReport(Optional ByRef frm As Object = Nothing)
        'Option1(0)=Compress Printing
        'Option1(1)=Normal Printing
        Dim Orientation As Object
        Dim ARPort As Object
        ' Option1 checked gives ARPort 0; any other state gives 1.
        If Option1.Checked = True Then
            ARPort = 0
        Else
            ARPort = 1
        End If

        'Option3=Portrait
        'Option4=Landscape
        If Option3.Checked = True Then
            Orientation = 0
        ElseIf Option4.Checked = True Then
            Orientation = 2
        Else
            Orientation = 1
        End If

        'Check1(6)=PrintLineNos
        'Check2(11)=PrintFooterData
        'Check5(8)=NewPageAfterEveryRecord
        Dim PrintLineNos As Object
        If Check1.Checked = True Then
            PrintLineNos = 1
        Else
            PrintLineNos = 0
        End If
        Dim PrtFooterData As Object
        If Check2.Checked = True Then
            PrtFooterData = 1
        Else
            PrtFooterData = 0
        End If
        Dim PageBreakAfterRecord As Object
        If Check5.Checked = True Then
            PageBreakAfterRecord = 1
        Else
            PageBreakAfterRecord = 0
        End If
        Dim PageSize As Object
        PageSize = 4
        Dim ReportTopMargin As Object
        ReportTopMargin = 1
        Dim ReportBottomMargin As Object
        ReportBottomMargin = 72
        Dim PageCurrentPrinter As Object
        ' The printer combo text becomes a zero-based index: "3" gives 2, while blank text gives
        ' Val 0 and so -1.
        PageCurrentPrinter = Val(ComboBox2.Text) - 1
        'Check7=PrintBookmark
        Dim Bookmark As Object
        If Check7.Checked = True Then
            Bookmark = 1
        Else
            Bookmark = 0
        End If
        Dim Nocopies As Object
        If Check8.Checked = True Then
            Nocopies = 1
        Else
            Nocopies = 0
        End If
        Dim RptColWidth As Object
        RptColWidth = 80
        ' Text2 holds the paper width set by the ComboBox1 handler: Tabloid (11) gives 132
        ' columns, and A4 (8.26) gives 80.
        If Val(Text2.Text) >= 11 Then
            RptColWidth = 132
        Else
            RptColWidth = 80
        End If
        Dim Col As Object = 0
        Dim mLngPg, strTemp As Object
        Dim pstartprn, pendprn As String
        Dim PrintRowFrom As Long
        Dim PrintRowTo As Long

        ' A blank or zero start row means row 1. The end row is kept only if it is positive and no
        ' greater than Label13. For example, with Label13 = 50, an entry of 60 becomes 0.
        If Val(Text6.Text) > 0 Then PrintRowFrom = Val(Text6.Text) Else PrintRowFrom = 1
        If (Val(Text7.Text) > 0) And (Val(Text7.Text) <= Val(Label13.Text)) Then PrintRowTo = Val(Text7.Text) Else PrintRowTo = 0

        Dim dTblRsoConfig As New DataTable
        Dim oconRsoConfig As New OleDb.OleDbConnection
        ' Only the first row of the parameter table is read, so the table must have at least one
        ' row or Rows(0) raises an error.
        Call pmsOpenConnection(oconRsoConfig)
        Dim strORConfig As String
        strORConfig = String.Empty
        strORConfig = "select * from parameter"
        dTblRsoConfig = pmsFillTable(strORConfig, oconRsoConfig)
        oconRsoConfig.Close()


        ' Both branches replace the PageSize of 4 set above: it becomes the value from
        ' CompanyHeadDosGeneralReportNew(1) when CustomHeadReport is False, and an empty string
        ' otherwise.
        If dTblRsoConfig.Rows(0).Item("CustomHeadReport") = False Then
            PageSize = CompanyHeadDosGeneralReportNew(1)
        Else
            PageSize = ""
        End If

        ' The values shown in Label14 and Label15 are passed as the last two numeric settings; Val
        ' turns non-numeric text into 0.
        Dim mLngHCm, mLngVCm As Long
        mLngHCm = Val(Label14.Text)
        mLngVCm = Val(Label15.Text)

        ' These two control strings are handed to the print routine as its start and end
        ' sequences.
        pstartprn = Chr(27) + Chr(71)
        pendprn = Chr(27) + Chr(72)

        ' Only MenuDisp values 100, 1000, 10000 and 20000 print, and any other value skips
        ' printing and leaves mLngPg unset. The three higher values pass Nothing where 100 passes
        ' frm.
        If MenuDisp = 100 Then
            mLngPg = SK_PrintTextPages_NET(PTempFormforPrint, ARPort,
                                        Orientation,
                                        PrintLineNos, PrtFooterData, PageBreakAfterRecord,
                                        PageSize, strTemp,
                                        ReportBottomMargin, PageCurrentPrinter,
                                        Bookmark, Nocopies, RptColWidth, Col,
                                        PrintRowFrom, PrintRowTo, pstartprn, pendprn, mLngHCm, mLngVCm, frm)
        ElseIf MenuDisp = 1000 Then
            mLngPg = SK_PrintTextPages_NET(PTempFormforPrint, ARPort,
                                        Orientation,
                                        PrintLineNos, PrtFooterData, PageBreakAfterRecord,
                                        PageSize, strTemp,
                                        ReportBottomMargin, PageCurrentPrinter,
                                        Bookmark, Nocopies, RptColWidth, Col,
                                        PrintRowFrom, PrintRowTo, pstartprn, pendprn, mLngHCm, mLngVCm, Nothing)
        ElseIf MenuDisp = 10000 Then
            mLngPg = SK_PrintTextPages_NET(PTempFormforPrint, ARPort,
                                        Orientation,
                                        PrintLineNos, PrtFooterData, PageBreakAfterRecord,
                                        PageSize, strTemp,
                                        ReportBottomMargin, PageCurrentPrinter,
                                        Bookmark, Nocopies, RptColWidth, Col,
                                        PrintRowFrom, PrintRowTo, pstartprn, pendprn, mLngHCm, mLngVCm, Nothing)
        ElseIf MenuDisp = 20000 Then
            mLngPg = SK_PrintTextPages_NET(PTempFormforPrint, ARPort,
                                        Orientation,
                                        PrintLineNos, PrtFooterData, PageBreakAfterRecord,
                                        PageSize, strTemp,
                                        ReportBottomMargin, PageCurrentPrinter,
                                        Bookmark, Nocopies, RptColWidth, Col,
                                        PrintRowFrom, PrintRowTo, pstartprn, pendprn, mLngHCm, mLngVCm, Nothing)
        End If

        Dim strPath As String
        Dim sFile As String
        Dim sExcelFile As String
        ' Both folder levels are checked and created as needed before the file path is built.
        strPath = WAreaAppPath & "\OPERATION"
        If Not Directory.Exists(strPath) Then
            Directory.CreateDirectory(strPath)
        End If
        strPath = WAreaAppPath & "\OPERATION\PRINTING"
        If Not Directory.Exists(strPath) Then
            Directory.CreateDirectory(strPath)
        End If
        ' Any earlier Print.Txt is removed so the file holds only what is written below.
        sFile = strPath & "\Print.Txt"
        If File.Exists(sFile) Then
            File.Delete(sFile)
        End If
        ' File number 1 is fixed, so it must not already be open elsewhere, and the FileClose
        ' below releases it.
        FileOpen(1, strPath & "\Print.Txt", OpenMode.Output)
        Print(1, Chr(27) + Chr(79) + Chr(18))

        FileClose(1)

    End Function
    Private Sub RG_DefPrintSetting()

	End Sub

	Private Sub RG_LoadDefRec_No_Series()


	End Sub

	Private Sub RG_DefPrintSettingOthers()

	End Sub

	Private Sub RG_LoadDefRecOthers()


	End Sub
	Private Sub Combo4_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo4.SelectedIndexChanged
		On Error Resume Next


	End Sub

	''' <summary>
	''' Both size boxes are enabled first and then locked again for every name except Custom. An
	''' unlisted name keeps the earlier values but still locks them. Ledger is Tabloid with width
	''' and height swapped.
	''' </summary>
	Private Sub ComboBox1_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
		On Error Resume Next

		Text2.Enabled = True
		Text3.Enabled = True
		Select Case ComboBox1.Text
			Case "Fanfold"
				Text2.Text = "8.5"
				Text3.Text = "12"
			Case "Letter"
				Text2.Text = "8.5"
				Text3.Text = "11"
			Case "Tabloid"
				Text2.Text = "11"
				Text3.Text = "17"
			Case "Ledger"
				Text2.Text = "17"
				Text3.Text = "11"
			Case "Legal"
				Text2.Text = "8.5"
				Text3.Text = "14"
			Case "Statement"
				Text2.Text = "5.5"
				Text3.Text = "8.5"
			Case "Executive"
				Text2.Text = "7.25"
				Text3.Text = "10.5"
			Case "A3"
				Text2.Text = "11.69"
				Text3.Text = "16.53"
			Case "A4"
				Text2.Text = "8.26"
				Text3.Text = "11.69"
			Case "Custom"
				Text2.Text = "8.5"
				Text3.Text = "11"
		End Select

		' Custom starts at 8.5 by 11 but stays editable; every other choice is read-only.
		If ComboBox1.Text <> "Custom" Then
			Text2.Enabled = False
			Text3.Enabled = False
		End If
		' The recount runs after the size is set, so it uses the new width and height.
		Call PrintPagesCount()
	End Sub

	''' <summary>
	''' Changing the printer selection also changes PageCurrentPrinter, so the page count is
	''' refreshed.
	''' </summary>
	Private Sub ComboBox2_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ComboBox2.SelectedIndexChanged
		On Error Resume Next

		PrintPagesCount()

	End Sub
End Class
