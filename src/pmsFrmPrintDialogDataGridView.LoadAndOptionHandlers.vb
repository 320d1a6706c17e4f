' Partial form class that sets up a print options dialog and keeps its controls consistent as the
' user picks a print mode and destination. On load it reads the first row of the parameter table
' to preselect mode and destination, fills the paper, spacing and output combos, and lays out the
' frames in one of two ways chosen by the shared MenuDisp value. The destination radio handlers
' share the W_PrintSel flag: of the option handlers, only Option14's sets it to 1 and enables the
' output combo Combo3, while the others set it to 0 and lock Combo3 at "PREVIEW". The Validating
' handlers for Text4, Text6 and Text7 keep page numbers non-negative, within Label13 and in order.
' PrintPagesCount turns the checkbox and option states into numeric settings and copies Label13
' into the total pages box. Most members run under On Error Resume Next, so a failing statement is
' skipped and the next one runs.
Partial Friend Class pmsFrmPrintDialogDataGridView
    Inherits System.Windows.Forms.Form

	Function PrintReport(ByVal myform As Object) As Object
		On Error Resume Next
		
		Dim DTPrint As New DataTable
		Dim A As Object
		Dim X As Object
		Dim Y As Object
		Dim Z As Object
		Dim V As Object
		Dim VSelCSV2 As Object
		Dim VSelCSV1 As Object
		Dim Value As Object
		Dim Value1 As Object
		' The form is read late-bound, and the CType below needs PTempFormforPrint to hold a
		' DataGridView; under Resume Next a failed step is skipped and the following statements
		' that use dgv fail in turn.
		A = myform.PTempFormforPrint
		X = 0
		Dim dgv As DataGridView = CType(A, DataGridView)
        Dim rs As DataTable
		' Only row 0 is inspected: any cell in the first row whose style back colour is Red is
		' repainted White, and other colours are left as they are.
		For ColIndex As Integer = 0 To dgv.Columns.Count - 1
			If dgv.Item(ColIndex, 0).Style.BackColor = System.Drawing.Color.Red Then
				dgv.Item(ColIndex, 0).Style.BackColor = System.Drawing.Color.White
			End If
		Next 
		' V receives the grid's parent caption with leading and trailing spaces removed.
		V = LTrim(RTrim(dgv.Parent.Text))
        rs = New DataTable
        
	End Function
	''' <summary>
	''' Builds a string of sp HTML non-breaking space entities, e.g. sp = 3 gives
	''' "&amp;nbsp;&amp;nbsp;&amp;nbsp;" (18 characters); sp of 0 or less skips the loop and returns
	''' an empty string.
	''' </summary>
	Shared Function RG_FillSpace(ByVal sp As Integer) As String
		Dim SP1 As String
		Dim Count As Integer
		SP1 = ""
		For Count = 1 To sp
			If SP1 = "" Then
				SP1 = "&nbsp;"
			Else
				SP1 = SP1 & "&nbsp;"
			End If
		Next 
		RG_FillSpace = SP1
	End Function
	Function Sk_FileExists(ByVal P_Filename As Object) As Boolean
		On Error Resume Next
		Dim FSo As Object = CreateObject("Scripting.FileSystemObject")
		Dim P_FullPath As String
		' The name is joined to the shared WArea folder with one backslash, so WArea is expected
		' without a trailing backslash; for example, WArea "Work" with "a.txt" gives "Work\a.txt".
		P_FullPath = WArea & "\" & P_Filename
		' FileExists is called late-bound on the Scripting.FileSystemObject COM object created
		' above.
		If FSo.FileExists(P_FullPath) = True Then
			Sk_FileExists = True
		Else
			Sk_FileExists = False
		End If
		FSo = Nothing
	End Function
	Private Sub Command2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command2.Click
		On Error Resume Next
		
        ' The Integer 0 is converted to the text "0" and written into lblPrintOrClose before the
        ' form closes, so any code that reads that label after the dialog returns sees this value.
        lblPrintOrClose.Text = 0
        Me.Close()
	End Sub
	Private Sub PrintDialog_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
		If Not MenuDisp = 100 And Not MenuDisp = 1000 And Not MenuDisp = 10000 And Not MenuDisp = 20000 Then
			If Option14.Checked = True Then
				
			Else
				
			End If
		Else
			
		End If
        
	End Sub
	''' <summary>
	''' Load sets the defaults in a fixed order: database defaults, then combo contents, then layout
	''' by MenuDisp, then the saved output choice, then the printer list.
	''' </summary>
	Private Sub PrintDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		chk_defprint.Checked = False
        Dim pfontsize As Integer
		
        ' The default font size of 8 is only displayed in Text8.
        pfontsize = 8
		
		Text8.Text = CStr(pfontsize)
		
		' KeyPreview lets the form see key events before the focused control does.
		Me.KeyPreview = True
		Dim DGPrint As New DataGridView
		Dim MMenuID As Object
        If MenuDisp = 100 Then
            MMenuID = 1
        ElseIf MenuDisp = 1000 Then
            MMenuID = 1
        ElseIf MenuDisp = 10000 Then

        ElseIf MenuDisp = 20000 Then

        End If
        Dim dtdp As New DataTable
        Dim DBCON As New OleDb.OleDbConnection
        pmsOpenConnection(DBCON)
        Dim SQL As String = String.Empty
        SQL = "select * from parameter"
        dtdp = pmsFillTable(SQL, DBCON)
        Dim pmode As Integer
        Dim pdest As Integer

        ' Only the first parameter row is used; with no rows, pmode and pdest stay 0, no mode or
        ' destination option is set here, and the pdest = 6 tests further down fall through to
        ' Rdbtndos.
        If dtdp.Rows.Count > 0 Then

            ' The field values are converted to Integer; a mode other than 1 or 2 leaves both mode
            ' options unchanged.
            pmode = dtdp.Rows(0).Item("defaultprintmode")
            pdest = dtdp.Rows(0).Item("defaultprintdestination")

            If pmode = 1 Then
                Option1.Checked = True
            ElseIf pmode = 2 Then
                Option2.Checked = True
            End If
            ' Option13 is made visible before the destination is applied, so a pdest of 5 can
            ' select it.
            Option13.Visible = True
            ' Destinations 1 to 7 map to Option6, 7, 10, 11, 13, 14 and 15. Setting Checked raises
            ' the CheckedChanged handlers below, which change Combo3, W_PrintSel and the
            ' DOS/Windows radios while the load is still running.
            If pdest = 1 Then
                Option6.Checked = True
            ElseIf pdest = 2 Then
                Option7.Checked = True
            ElseIf pdest = 3 Then
                Option10.Checked = True
            ElseIf pdest = 4 Then
                Option11.Checked = True
            ElseIf pdest = 5 Then
                Option13.Checked = True
            ElseIf pdest = 6 Then
                Option14.Checked = True
                ' The flag is set here as well as in Option14's handler, so it is 1 after a load
                ' with destination 6.
                W_PrintSel = 1
            ElseIf pdest = 7 Then
                Option15.Checked = True
            End If
        End If
		ComboBox1.Items.Clear()
		ComboBox1.Items.Add("Fanfold")
		ComboBox1.Items.Add("Letter")
		ComboBox1.Items.Add("Tabloid")
		ComboBox1.Items.Add("Ledger")
		ComboBox1.Items.Add("Legal")
		ComboBox1.Items.Add("Statement")
		ComboBox1.Items.Add("Executive")
		ComboBox1.Items.Add("A3")
		ComboBox1.Items.Add("A4")
		ComboBox1.Items.Add("Custom")
		' Fanfold starts with 8.5 and 12 in Text2 and Text3; PrintPagesCount compares Text2 with
		' 11, so this default gives the 80 setting rather than 132.
		ComboBox1.Text = "Fanfold"
		Text2.Text = "8.5"
		Text3.Text = "12"
		' PrintPagesCount subtracts 1 from the chosen spacing, so "1" to "3" become 0 to 2.
		ComboBox2.Items.Clear()
		ComboBox2.Items.Add("1")
		ComboBox2.Items.Add("2")
		ComboBox2.Items.Add("3")
		ComboBox2.Text = "1"
		RdBtnSpaceOne.Checked = True
		RdBtnSpaceOne.BackColor = System.Drawing.Color.Cyan
		Combo3.Items.Clear()
		Combo3.Items.Add("Preview")
		Combo3.Items.Add("Printer")
		Combo3.Items.Add("Pdf")
		Combo3.Items.Add("Ms-Excel")
		Combo3.Items.Add("Ms-Word")
		Combo3.Items.Add("Txt")
		' This overrides any "PREVIEW" written into Combo3 by the handlers raised above; the saved
		' setting read later can override it again.
		Combo3.Text = "Preview"
		Dim p64bit As String
		Dim WindowsPrint As String
        p64bit = "64 BIT"

        ' The four MenuDisp values 100, 1000, 10000 and 20000 get the extended layout with the
        ' extra frames shown; any other value gets the compact one.
        If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
            ' Checking Option6 raises its handler, which selects Rdbtndos, enables Text4 and locks
            ' Combo3, whatever destination the database gave.
            Option6.Checked = True
            Frame9.Visible = True
            Frame1.Visible = True
            Frame2.Visible = True
            Frame3.Visible = True
            Frame5.Visible = True
            Frame7.Visible = True
            ' Panel5 is shown only if Option14 is still checked at this point.
            If Option14.Checked = True Then
                Panel5.Visible = True
            Else
                Panel5.Visible = False
            End If
            ' The panels are chained downward: Panel2 goes 217 px right of Panel3 and 1 px below
            ' it, and Frame10 goes 2 px under Panel2. For example, Panel3 at (10,20) with height
            ' 100 puts Panel2 at (227,121) and, with its height of 70, Frame10 at (227,193).
            Panel2.Location = New System.Drawing.Point(Panel3.Location.X + 217, Panel3.Location.Y + Panel3.Height + 1)
            Panel2.Size = New System.Drawing.Size(235, 70)
            Frame10.Location = New System.Drawing.Point(Panel2.Location.X, Panel2.Location.Y + Panel2.Height + 2)
            Frame1.Location = New System.Drawing.Point(Frame10.Location.X, Frame10.Location.Y + Frame10.Height + 5)
            ' Frame2 and Panel5 get the same position 5 px under Frame1, and Frame9 is placed 1 px
            ' under Frame1, so these frames share that area of the form.
            Frame2.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 5)
            Frame2.Size = New System.Drawing.Size(235, 42)
            Panel5.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 5)
            Panel5.Size = New System.Drawing.Size(235, 42)
            Frame9.Location = New System.Drawing.Point(Frame1.Location.X, Frame1.Location.Y + Frame1.Height + 1)
            Frame9.Size = New System.Drawing.Size(235, 69)
            ' Frame5 moves under Frame6 and takes its width; Text1 is kept 10 px narrower, and
            ' both grow in height, by 19 and 17 px, to stay nested.
            Frame5.Location = New System.Drawing.Point(Frame6.Location.X, Frame6.Location.Y + Frame6.Height + 5)
            Frame5.Width = Frame6.Width
            Text1.Width = Frame5.Width - 10
            Frame5.Height = Frame5.Height + 19
            Text1.Height = Text1.Height + 17
            Label26.Enabled = True
            Frame4.Location = New System.Drawing.Point(Frame7.Location.X, Frame7.Location.Y + Frame7.Height + 10)
            Me.Size = New System.Drawing.Size(690, 435)
            Check3.Enabled = True
            Check7.Enabled = True
            Check8.Enabled = True
            Text6.Enabled = True
            Text7.Enabled = True
            Label11.Enabled = True
            Label12.Enabled = True
            Label13.Enabled = True
            ' In both layouts the Windows radio follows only the database destination 6; every
            ' other value, including the 0 left by an empty table, selects DOS.
            If pdest = 6 Then
                Rdbtnwindows.Checked = True
            Else
                Rdbtndos.Checked = True
            End If

        Else
            Frame1.Visible = False
            Frame2.Visible = False
            Frame3.Visible = False
            Frame5.Visible = False
            Frame7.Visible = False
            Frame9.Visible = False
            Label26.Enabled = False
            ' The compact layout shrinks the form and places Frame4 22 px right of Frame10 and 40
            ' px below it.
            Me.Size = New System.Drawing.Size(472, 420)
            Frame4.Location = New System.Drawing.Point(Frame10.Location.X + 22, Frame10.Location.Y + Frame10.Height + 40)
            Label28.Location = New System.Drawing.Point(Frame9.Location.X, Frame9.Location.Y + Frame9.Height + 45)
            Check3.Enabled = False
            If pdest = 6 Then
                Rdbtnwindows.Checked = True
            Else
                Rdbtndos.Checked = True
            End If
        End If
        Dim preview As Object

        ' GetSetting reads the PMS / Startup / WINDOWSPRINT value from the program's stored
        ' settings, falling back to "Preview" when it is absent.
        preview = GetSetting("PMS", "Startup", "WINDOWSPRINT", "Preview")
        ' A stored empty string leaves Combo3 at "Preview" as set above.
        If preview <> "" Then
            Combo3.Text = preview
        End If
        ' Combo4 is passed with the form to JK_LoadPrinter_NET before Frame11 is shown; the
        ' destination handlers only touch Combo4 while Frame11 is visible.
        JK_LoadPrinter_NET(Combo4, Me)
        Frame11.Visible = True
	End Sub
    Private Sub PrintDialog_FormClosing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim Cancel As Boolean = eventArgs.Cancel
        Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason
        eventArgs.Cancel = Cancel
    End Sub
	Private Sub Option1_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

	End Sub

    ''' <summary>
    ''' Besides locking Combo3 and forcing DOS mode, this destination empties Combo1 when leaving
    ''' the Option14 state and reloads the defaults through the two RG_ routines.
    ''' </summary>
    Private Sub Option10_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option10.CheckedChanged
        On Error Resume Next
        ' CheckedChanged fires for the button being cleared as well as the one being set, so the
        ' body runs only for the newly checked option.
        If eventSender.Checked Then
            Combo3.Enabled = False
            Combo3.Text = "PREVIEW"
            Rdbtndos.Checked = True
            If Option6.Checked Then
                Label4.Enabled = True
                Text4.Enabled = True
            Else
                Label4.Enabled = False
                Text4.Enabled = False
            End If
            ' Combo1 is cleared only when the flag still shows that Option14 was the previous
            ' choice.
            If W_PrintSel = 1 Then
                Combo1.Items.Clear()
            End If
            W_PrintSel = 0
            ' Blank or whitespace-only printer text is set to an exact empty string, but only
            ' while Frame11 is visible.
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
            RG_LoadDefRec_No_Series()
            RG_LoadDefRecOthers()
        End If

    End Sub

    ''' <summary>
    ''' Same as Option10 except that the DOS/Windows radio, Combo1 and the default reloads are left
    ''' alone.
    ''' </summary>
    Private Sub Option11_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option11.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            Combo3.Enabled = False
            Combo3.Text = "PREVIEW"
            If Option6.Checked Then
                Label4.Enabled = True
                Text4.Enabled = True
            Else
                Label4.Enabled = False
                Text4.Enabled = False
            End If
            W_PrintSel = 0
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
        End If

    End Sub

    ''' <summary>
    ''' Choosing Option12 recalculates the page fields through PrintPagesCount.
    ''' </summary>
    Private Sub Option12_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option12.CheckedChanged
        If eventSender.Checked Then
            On Error Resume Next
            PrintPagesCount()
        End If
    End Sub

    ''' <summary>
    ''' Locks Combo3 and forces DOS mode like Option10, but leaves Label4 and Text4 in their current
    ''' enabled state.
    ''' </summary>
    Private Sub Option13_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option13.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            Combo3.Enabled = False
            Combo3.Text = "PREVIEW"
            Rdbtndos.Checked = True
            W_PrintSel = 0
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' The only destination handler that enables Combo3 and Frame10 and sets W_PrintSel to 1; it
    ''' selects the Windows radio for every MenuDisp value and enables Text4 even when Option6 is
    ''' not checked.
    ''' </summary>
    Public Sub Option14_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option14.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            If MenuDisp = 100 Or MenuDisp = 1000 Or MenuDisp = 10000 Or MenuDisp = 20000 Then
                Rdbtnwindows.Checked = True
            Else
                Rdbtnwindows.Checked = True
            End If
            Frame10.Enabled = True
            Combo3.Enabled = True
            Label4.Enabled = True
            Text4.Enabled = True
            W_PrintSel = 1
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
            RG_LoadDefRec_No_Series()
            RG_LoadDefRecOthers()
        End If
    End Sub

    ''' <summary>
    ''' Locks Combo3 and clears the flag, but changes neither the DOS/Windows radio nor Text4.
    ''' </summary>
    Private Sub Option15_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option15.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then

            Combo3.Enabled = False
            Combo3.Text = "PREVIEW"
            W_PrintSel = 0
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only clears the flag and normalises Combo4; Combo3 keeps its current state.
    ''' </summary>
    Private Sub Option16_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option16.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            W_PrintSel = 0
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
        End If
    End Sub

    Private Sub Option2_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub

    Private Sub Option3_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option3.CheckedChanged


        On Error Resume Next
        Dim dg As Object

        If eventSender.Checked Then
            If MenuDisp = 100 Then
                dg = 1
            ElseIf MenuDisp = 1000 Then
                Dim gstGrid As DataGridView = frmGSTNew.dg
                dg = 1

            ElseIf MenuDisp = 10000 Then

            ElseIf MenuDisp = 20000 Then

            End If

        End If


    End Sub

    Private Sub Option4_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option4.CheckedChanged
        On Error Resume Next
        Dim dg As Object
        If eventSender.Checked Then
            If MenuDisp = 100 Then
                dg = 1
            ElseIf MenuDisp = 1000 Then
                Dim gstGrid As DataGridView = frmGSTNew.dg
                dg = 1

            ElseIf MenuDisp = 10000 Then

            ElseIf MenuDisp = 20000 Then

            End If

        End If
    End Sub

    Private Sub Option5_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option5.CheckedChanged
        If eventSender.Checked Then
            On Error Resume Next
            Dim dg As Object
            If MenuDisp = 100 Then
                dg = 1
            ElseIf MenuDisp = 1000 Then
                Dim gstGrid As DataGridView = frmGSTNew.dg
                dg = 1

            ElseIf MenuDisp = 10000 Then

            ElseIf MenuDisp = 20000 Then

            End If

        End If
    End Sub

    ''' <summary>
    ''' Forces DOS mode, enables Label4 and Text4, locks Combo3 at "PREVIEW", then reloads the
    ''' defaults like Options 10 and 14.
    ''' </summary>
    Private Sub Option6_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option6.CheckedChanged

        On Error Resume Next
        If eventSender.Checked Then
            If Option6.Checked Then
                Rdbtndos.Checked = True
                Label4.Enabled = True
                Text4.Enabled = True
                Combo3.Enabled = False
                Combo3.Text = "PREVIEW"
            Else
                Label4.Enabled = False
                Text4.Enabled = False
            End If
            W_PrintSel = 0

            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
            RG_LoadDefRec_No_Series()
            RG_LoadDefRecOthers()
        End If
    End Sub

    ''' <summary>
    ''' Behaves like Option11: Label4 and Text4 follow Option6, and the flag is cleared.
    ''' </summary>
    Private Sub Option7_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Option7.CheckedChanged
        On Error Resume Next
        If eventSender.Checked Then
            Combo3.Enabled = False
            Combo3.Text = "PREVIEW"
            If Option6.Checked Then
                Label4.Enabled = True
                Text4.Enabled = True
            Else
                Label4.Enabled = False
                Text4.Enabled = False
            End If
            W_PrintSel = 0
            If LTrim(RTrim(Combo4.Text)) = "" And Frame11.Visible = True Then
                Combo4.Text = ""
            End If
        End If
    End Sub


    Function SaveReport2(ByRef tar As Object) As Object
        On Error Resume Next
        Dim SQL As Object

	End Function

	Function PrintReport2(ByRef tar As Object) As Object
	End Function
	''' <summary>
	''' Pads TXT on the right so that its trimmed length plus the added spaces equals within. The
	''' spaces are added to the untrimmed text, so " ab" with within 5 gives " ab   " (six
	''' characters). If the trimmed text is longer than within, Space gets a negative count, the
	''' assignment is skipped, and the function returns Nothing.
	''' </summary>
	Function Alignleft2(ByRef TXT As String, ByRef within As Short) As Object
		On Error Resume Next
		Dim Y As Object
		Dim X As Object
		Dim Z As Object
		Dim A As Object
		A = Len(LTrim(RTrim(TXT)))
		Z = within - A
		Y = TXT & Space(Z)
		Alignleft2 = Y
	End Function
	Private Sub Text4_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text4.Enter
		On Error Resume Next
		
	End Sub
    ''' <summary>
    ''' Blank text passes. Any other non-numeric text or a negative number cancels, keeping the
    ''' focus in Text4; a valid number is rewritten through Val, e.g. " 007" becomes "7".
    ''' </summary>
    Private Sub Text4_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Text4.Validating
        Dim Cancel As Boolean = eventArgs.Cancel
        On Error Resume Next
        If Not IsNumeric(Text4.Text) Then
            If Len(LTrim(RTrim(Text4.Text))) > 0 Then
                Cancel = True

            End If

        Else
            If Val(Text4.Text) < 0 Then
                Cancel = True

            Else
                Text4.Text = CStr(Val(Text4.Text))
            End If
        End If
        eventArgs.Cancel = Cancel

    End Sub
	Private Sub Text6_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text6.Enter
		On Error Resume Next
	End Sub
	''' <summary>
	''' Same rules as Text4, plus the value may not exceed the number shown in Label13; with Label13
	''' "10", an entry of 12 is refused.
	''' </summary>
	Private Sub Text6_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Text6.Validating
        Dim Cancel As Boolean = eventArgs.Cancel
        On Error Resume Next
        If Not IsNumeric(Text6.Text) Then
            If Len(LTrim(RTrim(Text6.Text))) > 0 Then
                Cancel = True

            End If

        Else
            If Val(Text6.Text) < 0 Then
                Cancel = True

            Else
                If Val(Text6.Text) > Val(Label13.Text) Then
                    Cancel = True

                Else
                    Text6.Text = CStr(Val(Text6.Text))
                End If
            End If
        End If
        eventArgs.Cancel = Cancel

    End Sub
	Private Sub Text7_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text7.Enter
		On Error Resume Next
		
	End Sub
	''' <summary>
	''' Adds one more rule to Text6's checks: the end page may not be below Text6, e.g. Text6 3 and
	''' Text7 2 is refused; an empty Text6 counts as 0.
	''' </summary>
	Private Sub Text7_Validating(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles Text7.Validating
        Dim Cancel As Boolean = eventArgs.Cancel
        On Error Resume Next
        If Not IsNumeric(Text7.Text) Then
            If Len(LTrim(RTrim(Text7.Text))) > 0 Then
                Cancel = True

            End If

        Else
            If Val(Text7.Text) < 0 Then
                Cancel = True

            Else
                If Val(Text7.Text) > Val(Label13.Text) Then
                    Cancel = True

                Else
                    If Val(Text7.Text) < Val(Text6.Text) Then
                        Cancel = True

                    Else
                        Text7.Text = CStr(Val(Text7.Text))
                    End If
                End If
            End If
        End If
        eventArgs.Cancel = Cancel

    End Sub

	Function PrintPagesCount()
		' The calling form may lack a control read below (Label3); that read is skipped.
		On Error Resume Next
        Dim PrintTye As Object
		Dim PrintMode As Object
		Dim PrintHead As Object
		Dim PrintDetail As Object
		Dim PrintFooter As Object
		Dim AskPageBreak As Object
		Dim PrintFontSize As Object
		Dim AskPageRange As Object
		Dim AskFileName As Object
		Dim AskPageWidth As Object
		Dim AskSmallPrint As Object
		Dim AskForcedPrint As Object
		Dim PrintMembership As Object
		Dim PTempFormforPrint As Object = mdlCommon.PTempFormforPrint
		Dim dg As DataGridView
		Dim MMenuID As Object
        Dim PFrom As Object
		Dim PTo As Long
		Dim PUpTo As Object
		Dim PTotalPages As Long
		' Option1 gives type 0 and anything else 1; Option3 gives mode 0, Option4 gives 2, and
		' neither gives 1.
		If Option1.Checked Then
			PrintTye = 0
		Else
			PrintTye = 1
		End If
		If Option3.Checked Then
			PrintMode = 0
		ElseIf Option4.Checked Then 
			PrintMode = 2
		Else
			PrintMode = 1
		End If
		If Check1.Checked = True Then
			PrintHead = 1
		Else
			PrintHead = 0
		End If
		If Check2.Checked = True Then
            PrintDetail = 1
        Else
            PrintDetail = 0
        End If
        If Check5.Checked = True Then
            PrintFooter = 1
        Else
            PrintFooter = 0
        End If
        ' These three settings are fixed. The page-break setting of 4 is reset to 0 below whenever
        ' the header checkbox is clear.
        AskPageBreak = 4
        PrintFontSize = 2
        AskForcedPrint = 72

        ' The spacing combo is shifted down by one, so "1" gives 0; an empty combo gives -1.
        AskPageWidth = Val(ComboBox2.Text) - 1
        If Check7.Checked = True Then
            AskSmallPrint = 1
        Else
            AskSmallPrint = 0
        End If
        If Check8.Checked = True Then
            PrintMembership = 1
        Else
            PrintMembership = 0
        End If
        AskFileName = 80
        ' A width of 11 or more in Text2 selects 132, otherwise 80; for example, the Fanfold
        ' default 8.5 gives 80.
        If Val(Text2.Text) >= 11 Then
            AskFileName = 132
        Else
            AskFileName = 80
        End If

        AskPageRange = 0
        If PrintHead = 1 Then
        Else
            AskPageBreak = 0
        End If


        ' Only MenuDisp 100 reads the grid and Label3 from the form held in
        ' mdlCommon.PTempFormforPrint.
        If MenuDisp = 100 Then
            dg = PTempFormforPrint.dg
            PFrom = PTempFormforPrint.Label3.text
            PUpTo = 1
        ElseIf MenuDisp = 1000 Then
            PUpTo = 1
        ElseIf MenuDisp = 10000 Then

        ElseIf MenuDisp = 20000 Then

        End If
        Dim zzz As Long
        ' The page range and totals are read with Val, so empty or non-numeric labels and text
        ' boxes count as 0.
        zzz = Val(Text6.Text)
        PTo = Val(Text7.Text)

        PTotalPages = Val(Label14.Text)
        Dim xxx As Long

        xxx = Val(Label15.Text)

        ' The controls this method changes are Label10's caption and txttotalnoofpages, which
        ' receives Label13's text as shown.
        Label10.Text = "Total Pages:"
        txttotalnoofpages.Text = Label13.Text
    End Function
End Class
