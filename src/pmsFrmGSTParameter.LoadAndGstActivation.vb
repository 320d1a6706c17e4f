' Loads and saves the GST settings on this form. They are kept as named rows in the parameter2
' table, and the party table is also checked for taxes that already exist. On load, one connection
' is opened and passed to each reader in turn, then closed at the end. The readers check for the
' StateMaster table, read the activation row, lock the tax boxes whose taxes already exist, and
' fill the advance-tax dropdowns and other lists. Activation saves the GSTACTIVE row only after a
' confirmation, a date, and a check that no sale is dated on or after that date. Tax creation acts
' only on ticked boxes that are still enabled.
Imports System.Data.OleDb
Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

    Public WithEvents CheckBox4 As CheckBox
    Public WithEvents CheckBox3 As CheckBox

    ''' <summary>
    ''' The StateMaster check is made first because its result gates both the state controls and,
    ''' near the end, whether BindStateMaster runs at all.
    ''' </summary>
    Private Sub pmsFrmGSTParameter_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim asCon As New OleDbConnection
        Dim asNewTableExistanceLoginID As Boolean
        ' This single connection is shared by every reader and binder called below and is closed
        ' only after the last of them.
        Call pmsOpenConnection(asCon)
        asNewTableExistanceLoginID = asCheckNewTableExistance(asCon)
        ' When the table is absent, the state code list and btn5 are disabled and Panel11 shows
        ' the message. Otherwise the message is cleared and the panel is hidden.
        If asNewTableExistanceLoginID = False Then
            lblMsg.Text = "STATEMASTER TABLE IS MISSING. PLEASE USE COPY DATA TO STORE STATEMASTER TABLE."
            cmbStateCode.Enabled = False
            btn5.Enabled = False
            Panel11.Visible = True
        Else
            lblMsg.Text = ""
            cmbStateCode.Enabled = True
            btn5.Enabled = True
            Panel11.Visible = False
        End If
        Call asCheckGSTActivated(asCon)
        ' A False result means a record for this tax already exists, so the box is ticked and
        ' locked. btn2_Click then skips it, because it acts only on enabled boxes.
        If asCheckTAxMade(cb0, asCon) = False Then
            cb0.Checked = True
            cb0.Enabled = False
        End If

        If asCheckTAxMade(cb3, asCon) = False Then
            cb3.Checked = True
            cb3.Enabled = False

        End If
        If asCheckTAxMade(cb5, asCon) = False Then
            cb5.Checked = True
            cb5.Enabled = False
        End If
        If asCheckTAxMade(cb12, asCon) = False Then
            cb12.Checked = True
            cb12.Enabled = False
        End If
        If asCheckTAxMade(cb18, asCon) = False Then
            cb18.Checked = True
            cb18.Enabled = False
        End If
        If asCheckTAxMade(cb28, asCon) = False Then
            cb28.Checked = True
            cb28.Enabled = False
        End If

        ' The Free boxes use asCheckTAxMadeFree, which never maps a box to the exempted key.
        If asCheckTAxMadeFree(cb5Free, asCon) = False Then
            cb5Free.Checked = True
            cb5Free.Enabled = False
        End If
        If asCheckTAxMadeFree(cb12Free, asCon) = False Then
            cb12Free.Checked = True
            cb12Free.Enabled = False
        End If
        If asCheckTAxMadeFree(cb18Free, asCon) = False Then
            cb18Free.Checked = True
            cb18Free.Enabled = False
        End If
        If asCheckTAxMadeFree(cb28Free, asCon) = False Then
            cb28Free.Checked = True
            cb28Free.Enabled = False
        End If
        BindUnRegInvval(asCon)
        BindCashReceiptLimit(asCon)
        If asNewTableExistanceLoginID = True Then
            BindStateMaster(asCon)
        End If
        asCheckPartySupStateUpdate(asCon)
        BindBillSeries(asCon)
        BindParty(asCon)
        asLoadTaxPlanForAdvance(asCon)
        asShowReverseChargeSetting(asCon)
        asLoadB2CSLimit(asCon)
        mpLoadCompositionTaxRate(asCon)
        asCon.Close()
    End Sub
    ''' <summary>
    ''' Each of the two flags is read from its own parameter2 row. If no row exists, the checkbox
    ''' keeps its designer state. A fieldvalue1 of 1 ticks the box and disables it, so the setting
    ''' cannot be turned off from this form.
    ''' </summary>
    Private Sub asCheckPartySupStateUpdate(ByVal asCon As OleDbConnection)
        Dim strSQL As String = ""
        Dim dtbl As New DataTable
        strSQL = "select * from parameter2 where ucase(fieldname1)='GST_PARTYSTATEUPDATE'"
        dtbl = pmsFillTable(strSQL, asCon)
        If dtbl.Rows.Count > 0 Then
            If dtbl.Rows(0).Item("fieldvalue1") = 1 Then
                cbPartyState.CheckState = CheckState.Checked
                cbPartyState.Enabled = False
            Else
                cbPartyState.CheckState = CheckState.Unchecked
            End If
        End If
        ' The first result table is released and replaced before the supplier lookup, so the two
        ' reads do not share rows.
        dtbl.Dispose()
        dtbl.Clear()
        dtbl = New DataTable
        strSQL = "select * from parameter2 where ucase(fieldname1)='GST_SUPPLIERSTATEUPDATE'"
        dtbl = pmsFillTable(strSQL, asCon)
        If dtbl.Rows.Count > 0 Then
            If dtbl.Rows(0).Item("fieldvalue1") = 1 Then
                cbSupplierState.CheckState = CheckState.Checked
                cbSupplierState.Enabled = False
            Else
                cbSupplierState.CheckState = CheckState.Unchecked
            End If
        End If
    End Sub

    Private Function asCheckNewTableExistance(ByVal asCon As OleDbConnection) As String
        Dim dtbl As New DataTable
        ' The OLE DB Tables schema takes four restrictions (catalog, schema, table name, table
        ' type). Only the type is set, so every table of type Table is listed and the name is
        ' filtered afterwards.
        Dim strRestr As String() = New String(3) {}

        strRestr(3) = "Table"
        dtbl = asCon.GetSchema("Tables", strRestr)
        Dim dvw As DataView
        dvw = dtbl.DefaultView
        Dim strCreditorLoginID As String = ""
        ' The filter compares TABLE_NAME to StateMaster, and the result is whether any row passes
        ' it.
        dvw.RowFilter = "TABLE_NAME='StateMaster'"
        If dvw.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Fills the MRT pair of dropdowns with tax names whose applicablefor is 1 and the VHR pair
    ''' with those whose applicablefor is 2. It then shows the choices saved by
    ''' asSaveTAxPlanAdavnce.
    ''' </summary>
    Private Sub asLoadTaxPlanForAdvance(ByVal asCon As OleDbConnection)
        Dim strSQL As String = "Select distinct TaxName from taxplan where applicablefor=1 order by taxname"
        Dim dtbl As New DataTable
        dtbl = pmsFillTable(strSQL, asCon)

        ddlMRTLocal.Items.Clear()
        ddlMRTInterState.Items.Clear()

        ' The blank first item makes index 0 mean no tax chosen. A saved value of "" lands back on
        ' it.
        ddlMRTLocal.Items.Add("")
        ddlMRTInterState.Items.Add("")
        Dim I As Integer
        For I = 0 To dtbl.Rows.Count - 1
            ddlMRTLocal.Items.Add(dtbl.Rows(I)("TAXNAME"))
            ddlMRTInterState.Items.Add(dtbl.Rows(I)("TAXNAME"))
        Next I
        ddlMRTLocal.SelectedIndex = 0
        ddlMRTInterState.SelectedIndex = 0
        strSQL = "Select distinct TaxName from taxplan where applicablefor=2 order by taxname"
        dtbl = New DataTable
        dtbl = pmsFillTable(strSQL, asCon)

        ddlVHRLocal.Items.Clear()
        ddlVHRInterState.Items.Clear()

        ddlVHRLocal.Items.Add("")
        ddlVHRInterState.Items.Add("")

        For I = 0 To dtbl.Rows.Count - 1
            ddlVHRLocal.Items.Add(dtbl.Rows(I)("TAXNAME"))
            ddlVHRInterState.Items.Add(dtbl.Rows(I)("TAXNAME"))
        Next I
        ddlVHRLocal.SelectedIndex = 0
        ddlVHRInterState.SelectedIndex = 0
        ' Both saved rows use the same layout: FiledValue2 holds the local tax and FiledUsedName
        ' the inter-state tax, the same columns that asSaveTAxPlanAdavnce writes.
        strSQL = "Select * from parameter2 where fieldname1='GSTADVTAX_MRT' union Select * from parameter2 where fieldname1='GSTADVTAX_VHR'"
        dtbl = New DataTable
        dtbl.Clear()
        dtbl = pmsFillTable(strSQL, asCon)
        Dim asitr As Integer
        For asitr = 0 To dtbl.Rows.Count - 1
            If dtbl.Rows(asitr)("fieldname1") = "GSTADVTAX_MRT" Then
                ' A null column is shown as "" so the dropdown falls back to the blank entry.
                ddlMRTLocal.Text = IIf(IsDBNull(dtbl.Rows(asitr)("FiledValue2")), "", dtbl.Rows(asitr)("FiledValue2"))
                ddlMRTInterState.Text = IIf(IsDBNull(dtbl.Rows(asitr)("FiledUsedName")), "", dtbl.Rows(asitr)("FiledUsedName"))
            ElseIf dtbl.Rows(asitr)("fieldname1") = "GSTADVTAX_VHR" Then
                ddlVHRLocal.Text = IIf(IsDBNull(dtbl.Rows(asitr)("FiledValue2")), "", dtbl.Rows(asitr)("FiledValue2"))
                ddlVHRInterState.Text = IIf(IsDBNull(dtbl.Rows(asitr)("FiledUsedName")), "", dtbl.Rows(asitr)("FiledUsedName"))
            End If
        Next asitr
    End Sub
    ''' <summary>
    ''' Each setting is saved by deleting its row and inserting it again, so at most one row per key
    ''' exists after a save.
    ''' </summary>
    Private Sub asSaveTAxPlanAdavnce(ByVal asCon As OleDbConnection)
        Dim strSQL As String = ""
        Dim asMRTLoc As String = ""
        Dim asMRTIntSt As String = ""
        strSQL = "Delete from parameter2 where ucase(fieldname1)='GSTADVTAX_MRT'"
        pmsRunQuery(strSQL, asCon)
        asMRTLoc = ddlMRTLocal.Text
        asMRTIntSt = ddlMRTInterState.Text

        ' A row is written only when at least one of the two dropdowns has a value. Clearing both
        ' leaves no row, and the next load then shows blanks.
        If asMRTLoc <> "" Or asMRTIntSt <> "" Then
            ' Apostrophes are doubled so that a tax name containing one stays inside the SQL
            ' string literal.
            strSQL = "insert into parameter2(fieldname1,FiledValue2,FiledUsedName)values('GSTADVTAX_MRT','" & Replace(asMRTLoc, "'", "''") & "','" & Replace(asMRTIntSt, "'", "''") & "')"
            pmsRunQuery(strSQL, asCon)
        End If

        strSQL = "Delete from parameter2 where ucase(fieldname1)='GSTADVTAX_VHR'"
        pmsRunQuery(strSQL, asCon)
        ' The same two variables are reused for the VHR pair, so they are reset before being read
        ' again.
        asMRTLoc = ""
        asMRTIntSt = ""
        asMRTLoc = ddlVHRLocal.Text
        asMRTIntSt = ddlVHRInterState.Text

        If asMRTLoc <> "" Or asMRTIntSt <> "" Then
            strSQL = "insert into parameter2(fieldname1,FiledValue2,FiledUsedName)values('GSTADVTAX_VHR','" & Replace(asMRTLoc, "'", "''") & "','" & Replace(asMRTIntSt, "'", "''") & "')"
            pmsRunQuery(strSQL, asCon)
        End If
    End Sub
    Private Sub asReadTaxPlanAdvance()

    End Sub
    ''' <summary>
    ''' Shows the stored activation flag and date. If there is no GSTACTIVE row, the checkbox is
    ''' left unticked and the date box is left untouched.
    ''' </summary>
    Private Sub asCheckGSTActivated(ByVal asCon As OleDbConnection)
        Dim dtblGSTParameter As New DataTable
        Dim asGSTStatus As Integer
        Dim asGSTActivateFrm As String
        Dim strSQL As String = "Select * from parameter2 where ucase(fieldname1)='GSTACTIVE'"
        dtblGSTParameter = pmsFillTable(strSQL, asCon)
        asGSTStatus = 0
        asGSTActivateFrm = ""
        Dim asItr As Integer = dtblGSTParameter.Rows.Count - 1
        Dim asitrCount As Integer = 0
        ' Exit While ends the loop after its first pass, so only the first matching row is ever
        ' read.
        While asitrCount <= asItr
            asGSTStatus = dtblGSTParameter.Rows(asitrCount)("fieldvalue1")
            If IsDBNull(dtblGSTParameter.Rows(asitrCount)("FiledValue2")) = False Then
                asGSTActivateFrm = dtblGSTParameter.Rows(asitrCount)("FiledValue2")
            End If
            Exit While
        End While
        ' Any fieldvalue1 other than 1 counts as not activated.
        If asGSTStatus = 1 Then
            cbGSTActivate.Checked = True
        Else
            cbGSTActivate.Checked = False
        End If
        If asGSTActivateFrm <> "" Then
            Dim strDT() As String
            Dim asDD As Integer
            Dim asMM As Integer
            Dim asYY As Integer
            ' The stored date must have three parts separated by "/" or the current date separator.
            ' Each part is zero-padded on display, so a stored 5/3/2024 shows as 05/03/2024.
            strDT = asGSTActivateFrm.Split(New String() {"/", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator}, StringSplitOptions.None)
            ' Val turns a non-numeric part into 0, so a malformed part shows as 00 rather than
            ' raising an error.
            asDD = Val(strDT(0))
            asMM = Val(strDT(1))
            asYY = Val(strDT(2))
            txtGSTDate.Text = Format(asDD, "00") & "/" & Format(asMM, "00") & "/" & Format(asYY, "0000")
        End If
    End Sub


    ''' <summary>
    ''' The picker is the only way to change the date, because the text box discards typed keys. On
    ''' Error Resume Next drops any formatting error silently.
    ''' </summary>
    Private Sub DateTimePicker1_ValueChanged(sender As Object, e As EventArgs) Handles DateTimePicker1.ValueChanged
        On Error Resume Next
        txtGSTDate.Text = Format(DateTimePicker1.Value.Date, "dd/MM/yyyy")
    End Sub

    Private Sub txtGSTDate_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtGSTDate.KeyPress
        On Error Resume Next
        ' Marking every key press as handled makes the text box read-only for typing, so its text
        ' always comes from the picker or the stored value.
        e.Handled = True
    End Sub

    Private Sub btn1_Click(sender As Object, e As EventArgs) Handles btn1.Click
        Call asSaveGSTActiveDetails()
    End Sub
    ''' <summary>
    ''' Validates the form, refuses to change activation once sales exist from the chosen date, then
    ''' updates or inserts the single GSTACTIVE row.
    ''' </summary>
    Private Sub asSaveGSTActiveDetails()
        Dim strSQL As Object
        Dim strAsgSTACTKON As String = "Are You Sure To Activate GST In PMS?"
        ' vbDefaultButton2 makes No the default button, so pressing Enter cancels.
        If MsgBox(strAsgSTACTKON, vbQuestion + vbYesNo + vbDefaultButton2, "GST Parameter") = vbNo Then Exit Sub
        Dim asGSTStatus As Integer
        Dim asGSTActivateFrm As String
        asGSTStatus = 0
        asGSTActivateFrm = ""
        If cbGSTActivate.Checked = True Then asGSTStatus = 1
        asGSTActivateFrm = txtGSTDate.Text
        If asGSTStatus = 0 Then
            MsgBox("Please Check True Activate CheckBox!", vbOKOnly, "GST Parameter")
            cbGSTActivate.Focus()
            Exit Sub
        End If
        If asGSTActivateFrm.Trim = "" Then
            MsgBox("Please Select Activate Date Properly!", vbOKOnly, "GST Parameter")
            txtGSTDate.Focus()
            Exit Sub
        End If
        Dim asTempDate As Date
        asTempDate = Nothing
        Dim asDD As Integer
        Dim asMM As Integer
        Dim asYY As Integer
        ' Fixed positions assume the dd/MM/yyyy layout produced by the picker and by
        ' asCheckGSTActivated. For example, 05/03/2024 gives day 5, month 3, year 2024.
        asDD = Val(asGSTActivateFrm.Substring(0, 2))
        asMM = Val(asGSTActivateFrm.Substring(3, 2))
        asYY = Val(asGSTActivateFrm.Substring(6, 4))
        ' An impossible date such as 31/02/2024 raises an error here, before any connection is
        ' opened.
        asTempDate = New Date(asYY, asMM, asDD)
        Dim asCon As New OleDbConnection
        Call pmsOpenConnection(asCon)
        Try
        Dim dtblExportCount As New DataTable
        ' The date literal is written month first between # signs, and the escaped slash stays
        ' literal whatever the culture separator is. For example, 5 March 2024 becomes
        ' #03/05/2024#.
        dtblExportCount = pmsFillTable("Select count(*) from sale where invdate >=#" & Format(asTempDate, "MM\/dd\/yyyy") & "#", asCon)
        If dtblExportCount.Rows.Count > 0 Then
            ' Any sale dated on or after the activation date blocks the change. Exit Sub inside
            ' Try still runs Finally, so the connection is closed.
            If dtblExportCount.Rows(0)(0) > 0 Then
                MsgBox("You Can Not Modify GST Activation." & vbNewLine & "To Modify GST Activation, You Must Delete Invoices Which Have Been Made After Or On Dated: " & txtGSTDate.Text & ".", vbInformation, "GST Parameter")
                Exit Sub
            End If
        End If
        dtblExportCount.Clear()
        dtblExportCount = New DataTable

        ' An existing row is updated in place. Otherwise a new row is inserted, so only one
        ' GSTACTIVE row is maintained.
        dtblExportCount = pmsFillTable("Select * from parameter2 where ucase(fieldname1)='GSTACTIVE'", asCon)
        If dtblExportCount.Rows.Count > 0 Then
            strSQL = "Update parameter2 set fieldvalue1=" & asGSTStatus.ToString & ", filedvalue2=?  where ucase(fieldname1)='GSTACTIVE'"
            Dim comGSTActivate As OleDbCommand = New OleDbCommand(strSQL, asCon)
            ' OleDb parameters are matched by position to the ? placeholder, not by name. The date
            ' text is passed exactly as shown in txtGSTDate.
            comGSTActivate.Parameters.AddWithValue("filedvalue2", asGSTActivateFrm)
            comGSTActivate.ExecuteNonQuery()
            comGSTActivate.Dispose()
        Else
            strSQL = "insert into parameter2(fieldname1, fieldvalue1,filedvalue2)values('GSTACTIVE'," & asGSTStatus.ToString & ",?)"
            Dim comGSTActivate As OleDbCommand = New OleDbCommand(strSQL, asCon)
            comGSTActivate.Parameters.AddWithValue("filedvalue2", asGSTActivateFrm)
            comGSTActivate.ExecuteNonQuery()
            comGSTActivate.Dispose()
        End If
        Finally
            asCon.Close()
        End Try
        MsgBox("GST Activation Completed Successfully.", vbOKOnly, "GST Parameter")
        ' The button is disabled after success, so activation cannot be saved again until the form
        ' is reopened.
        btn1.Enabled = False
    End Sub
    ''' <summary>
    ''' Creates the GST tax for each ticked, enabled box and lists the rates that succeeded in one
    ''' message.
    ''' </summary>
    Private Sub btn2_Click(sender As Object, e As EventArgs) Handles btn2.Click
        Dim asTextToShow As String
        Dim asNoOfTaxCreated As Integer = 0
        asNoOfTaxCreated = 0
        ' The guard also counts disabled boxes. Load ticks the boxes for taxes that already exist,
        ' so the guard passes whenever any tax exists, even if nothing new is ticked, and the run
        ' ends with the No Action message.
        If cb0.Checked = 0 And cb3.Checked = 0 And cb5.Checked = 0 And cb12.Checked = 0 And cb18.Checked = 0 And cb28.Checked = 0 And cb5Free.Checked = 0 And cb12Free.Checked = 0 And cb18Free.Checked = 0 And cb28Free.Checked = 0 Then
            MsgBox("Please Select Atleast On Tax To Create GST Tax.", vbInformation, "GST Parameter")
            Exit Sub
        End If
        ' asTextToShow starts as Nothing, which Visual Basic treats as equal to "", so the first
        ' success starts the list without a leading comma.
        If cb0.Checked = True And cb0.Enabled = True Then
            asNoOfTaxCreated = asCreateTaxPlanExempted(cb0)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "EXEPMTED (0%)"
                Else
                    asTextToShow = asTextToShow & ", EXEPMTED (0%)"
                End If
            End If
        End If
        If cb3.Checked = True And cb3.Enabled = True Then
            ' A creator result above 0 counts as success. For example, if the 5% and 18% creations
            ' succeed, the message lists "5%, 18%".
            asNoOfTaxCreated = asCreateTaxPlan(cb3)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "3%"
                Else
                    asTextToShow = asTextToShow & ", 3%"
                End If
            End If
        End If
        If cb5.Checked = True And cb5.Enabled = True Then
            asNoOfTaxCreated = asCreateTaxPlan(cb5)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "5%"
                Else
                    asTextToShow = asTextToShow & ", 5%"
                End If
            End If
        End If
        If cb12.Checked = True And cb12.Enabled = True Then
            asNoOfTaxCreated = 0
            asNoOfTaxCreated = asCreateTaxPlan(cb12)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "12%"
                Else
                    asTextToShow = asTextToShow & ", 12%"
                End If
            End If
        End If
        If cb18.Checked = True And cb18.Enabled = True Then
            asNoOfTaxCreated = 0
            asNoOfTaxCreated = asCreateTaxPlan(cb18)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "18%"
                Else
                    asTextToShow = asTextToShow & ", 18%"
                End If
            End If
        End If
        If cb28.Checked = True And cb28.Enabled = True Then
            asNoOfTaxCreated = 0
            asNoOfTaxCreated = asCreateTaxPlan(cb28)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "28%"
                Else
                    asTextToShow = asTextToShow & ", 28%"
                End If
            End If
        End If

        '...................................Free.........

        If cb5Free.Checked = True And cb5Free.Enabled = True Then
            ' The Free boxes go through asCreateTaxPlanFree and add a Free suffix to their label.
            asNoOfTaxCreated = asCreateTaxPlanFree(cb5Free)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "5%Free"
                Else
                    asTextToShow = asTextToShow & ", 5%Free"
                End If
            End If
        End If

        If cb12Free.Checked = True And cb12Free.Enabled = True Then
            asNoOfTaxCreated = 0
            asNoOfTaxCreated = asCreateTaxPlanFree(cb12Free)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "12%Free"
                Else
                    asTextToShow = asTextToShow & ", 12%Free"
                End If
            End If
        End If

        If cb18Free.Checked = True And cb18Free.Enabled = True Then
            asNoOfTaxCreated = 0
            asNoOfTaxCreated = asCreateTaxPlanFree(cb18Free)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "18%Free"
                Else
                    asTextToShow = asTextToShow & ", 18%Free"
                End If
            End If
        End If
        If cb28Free.Checked = True And cb28Free.Enabled = True Then
            asNoOfTaxCreated = 0
            asNoOfTaxCreated = asCreateTaxPlanFree(cb28Free)
            If asNoOfTaxCreated > 0 Then
                If asTextToShow = "" Then
                    asTextToShow = "28%Free"
                Else
                    asTextToShow = asTextToShow & ", 28%Free"
                End If
            End If
        End If
        ' An empty list means no creator returned more than 0, whether because nothing was
        ' attempted or because nothing was created.
        If asTextToShow <> "" Then
            MsgBox("Tax For " & asTextToShow & " has been created successfully.", vbInformation, "GST Parameter")
        Else
            MsgBox("No Action Taken For GST Tax Creation.", vbCritical, "GST Parameter")
        End If
    End Sub
    ''' <summary>
    ''' Returns False when the tax for this box already has a record, and True otherwise. The key is
    ''' GSTEXEMPTED for a box whose Tag is "0", or else GSTTAX_ followed by the box's Text.
    ''' </summary>
    Private Function asCheckTAxMade(ByVal obj As CheckBox, ByVal asCon As OleDbConnection) As Boolean
        Dim strSQL As String = ""
        Dim dtblTemp As New DataTable
        Dim asCheckValue As String = ""

        If obj.Tag = "0" Then
            asCheckValue = "GSTEXEMPTED"
        Else
            asCheckValue = "GSTTAX_" & obj.Text
        End If
        ' parameter2 is checked first and a match returns at once. Only when there is no match is
        ' the party table searched for a prefby equal to the key.
        strSQL = "Select * from parameter2 where ucase(fieldname1)='" & Replace(asCheckValue, "'", "''") & "'"
        dtblTemp = pmsFillTable(strSQL, asCon)
        Dim asfieldP2 As String = ""
        If dtblTemp.Rows.Count > 0 Then
            asfieldP2 = dtblTemp.Rows(0)("fieldname1")
        End If
        If asfieldP2 <> "" Then
            Return False
        End If
        strSQL = "Select * from party where prefby='" & Replace(asCheckValue, "'", "''") & "'"
        dtblTemp = pmsFillTable(strSQL, asCon)
        asfieldP2 = ""
        If dtblTemp.Rows.Count > 0 Then
            asfieldP2 = dtblTemp.Rows(0)("prefby")
        End If
        If asfieldP2 <> "" Then
            Return False
        End If
        ' True is reached only when neither table holds the key.
        Return True
    End Function
    ''' <summary>
    ''' Same two-table lookup as asCheckTAxMade, except the key is always GSTTAX_ followed by the
    ''' box's Text, with no exempted case.
    ''' </summary>
    Private Function asCheckTAxMadeFree(ByVal obj As CheckBox, ByVal asCon As OleDbConnection) As Boolean
        Dim strSQL As String = ""
        Dim dtblTemp As New DataTable
        Dim asCheckValue As String = ""
        asCheckValue = "GSTTAX_" & obj.Text
        strSQL = "Select * from parameter2 where ucase(fieldname1)='" & Replace(asCheckValue, "'", "''") & "'"
        dtblTemp = pmsFillTable(strSQL, asCon)
        Dim asfieldP2 As String = ""
        If dtblTemp.Rows.Count > 0 Then
            asfieldP2 = dtblTemp.Rows(0)("fieldname1")
        End If
        If asfieldP2 <> "" Then
            Return False
        End If
        strSQL = "Select * from party where prefby='" & Replace(asCheckValue, "'", "''") & "'"
        dtblTemp = pmsFillTable(strSQL, asCon)
        asfieldP2 = ""
        If dtblTemp.Rows.Count > 0 Then
            asfieldP2 = dtblTemp.Rows(0)("prefby")
        End If
        If asfieldP2 <> "" Then
            Return False
        End If
        Return True
    End Function


End Class
