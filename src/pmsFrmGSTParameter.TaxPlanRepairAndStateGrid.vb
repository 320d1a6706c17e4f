' Maintains GST setup data for a parameter form through OleDb. It rebuilds TaxPlanStructure from
' the SGST, CGST and IGST ledger accounts in party, and rewrites taxplan rows one taxname at a
' time so that exact duplicates collapse. It also lets the user remap party state names and codes
' through a grid. The grid is used in order: the fill button loads distinct party states into
' columns 0 to 2 and binds combo column 3 to statemaster, the combo handlers copy the chosen code
' into column 4, and the update button writes each row that has a column 4 code back to party. A
' composition tax rate and two credit flags live in PARAMETER2.
Imports System.Data.OleDb

Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills TaxPlanStructure with one row per tax ledger account (accounttype 20 whose name starts
    ''' with SGST, CGST or IGST), either rebuilding the whole table or adding only the accounts not
    ''' yet listed.
    ''' </summary>
    Private Sub asPrepare_RefreshTaxPlanStructure()
        Dim ttlMsg As String = ""
        Dim lnTotalRec As Integer = 0
        ttlMsg = "Refresh/Re-Create Tax Plan Structure." & vbCrLf & vbCrLf & _
            "1: Click YES To Clear Existing Tax Plan Structure And Create New. " & vbCrLf &
            "2: Click NO To Update/Create Only Missed Tax Account In Tax Plan Strucutre." & vbCrLf &
            "3: Click CANCEL To Discard."
        ' OkCancel (1) Or AbortRetryIgnore (2) gives style 3, which is YesNoCancel, so the result
        ' can be Yes, No or Cancel; DefaultButton3 makes Cancel the default.
        Dim yn As MsgBoxResult = MsgBox(ttlMsg, MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Information Or MsgBoxStyle.DefaultButton3, ttL)
        If yn = MsgBoxResult.Cancel Then
            Exit Sub
        End If

        Dim ttlCmd As String = ""
        Dim asCon As New OleDb.OleDbConnection
        Call pmsOpenConnection(asCon)
        Dim asDtable As New DataTable
        If yn = MsgBoxResult.Yes Then
            'delete all record from TaxPlanStructure and insert Sgst,cgst,igst
            ttlCmd = "Delete From TaxPlanStructure"
            Call pmsRunQuery(ttlCmd, asCon)
            ttlCmd = "Select pcode,pname from party where accounttype=20 and left(UCASE(pname),4) in ('SGST','CGST','IGST') order by pname"
            asDtable = pmsFillTable(ttlCmd, asCon)
        ElseIf yn = MsgBoxResult.No Then
            ' Adds only accounts missing from the table: if pcodes 101 and 102 qualify and 101 is
            ' already an AccountNo, only 102 is returned and inserted.
            ttlCmd = "Select pcode,pname from party where accounttype=20 and left(UCASE(pname),4) in ('SGST','CGST','IGST') and pcode not in  (select accountno from taxplanstructure) order by pname"
            asDtable = pmsFillTable(ttlCmd, asCon)
        End If

        Dim lnCounter As Integer = 0
        ' The table stays empty, and nothing is inserted, if neither branch ran or no account
        ' matched.
        If asDtable.Rows.Count > 0 Then
            For i As Integer = 0 To asDtable.Rows.Count - 1
                Dim asStructureName As String = ""
                Dim asAccPcode As Long = 0
                Dim asGstType As Integer = 0

                ' Substring(0, 4) cannot fail here because the query only returns names whose
                ' first four upper-cased letters are SGST, CGST or IGST. The GSTTYPE codes are 0
                ' for SGST, 1 for IGST and 2 for CGST.
                If asDtable.Rows(i)("pname").ToString.ToUpper.Substring(0, 4) = "SGST" Then
                    asStructureName = "SGST"
                    asAccPcode = asDtable.Rows(i)("PCODE")
                    asGstType = 0
                ElseIf asDtable.Rows(i)("pname").ToString.ToUpper.Substring(0, 4) = "IGST" Then
                    asStructureName = "IGST"
                    asAccPcode = asDtable.Rows(i)("PCODE")
                    asGstType = 1
                ElseIf asDtable.Rows(i)("pname").ToString.ToUpper.Substring(0, 4) = "CGST" Then
                    asStructureName = "CGST"
                    asAccPcode = asDtable.Rows(i)("PCODE")
                    asGstType = 2
                End If

                ttlCmd = "INSERT INTO TAXPLANSTRUCTURE (StructureName,AccountNo,GSTTYPE)VALUES('" & _
                    asStructureName & "'," & asAccPcode.ToString & "," & asGstType.ToString & ")"
                Dim lnResult As Integer = 0
                lnResult = pmsRunQuery(ttlCmd, asCon)
                ' A row is counted only when the helper reports a value above zero for the insert.
                If lnResult > 0 Then
                    lnCounter = lnCounter + 1
                End If
            Next
        End If
        asCon.Close()
        ' No inserts on either path gives the up-to-date message.
        If lnCounter > 0 Then
            If yn = MsgBoxResult.Yes Then
                MsgBox("Existing Tax Plan Structure Has Been Deleted And Re-Created Successfully." & vbCrLf & "Total Record Added: " & lnCounter.ToString, MsgBoxStyle.Information, ttL)
            ElseIf yn = MsgBoxResult.No Then
                MsgBox("Missing Account For Tax Plan Structure Has Been Inserted Successfully." & vbCrLf & "Total Record Added: " & lnCounter.ToString, MsgBoxStyle.Information, ttL)
            End If
        Else
            MsgBox("Tax Plan Structure Is Upto Date.", MsgBoxStyle.Information, ttL)
        End If
    End Sub

    ''' <summary>
    ''' Finds taxplan taxname/account pairs that occur more than once. After the user confirms, it
    ''' rewrites every taxname's rows with one copy of each distinct row.
    ''' </summary>
    Private Sub btnRepairTaxPlan_Click(sender As Object, e As EventArgs) Handles btnRepairTaxPlan.LinkClicked
        Dim ttlCmd As String = ""
        Dim asDtable As New DataTable
        Dim asCon As New OleDb.OleDbConnection
        Call pmsOpenConnection(asCon)

        ' A tot above 1 means the same taxname and account pair is stored on more than one row.
        ttlCmd = "select taxname, account,count(taxname) as tot from taxplan group by taxname,account order by taxname"
        asDtable = pmsFillTable(ttlCmd, asCon)
        Dim asDuplicateRec As Boolean = False
        Dim lnDupCount As Integer = 0
        ' The scan stops at the first repeated pair; one is enough to offer the repair.
        For i As Integer = 0 To asDtable.Rows.Count - 1
            If asDtable.Rows(i)("tot") > 1 Then
                asDuplicateRec = True
                Exit For
            End If
        Next

        If asDuplicateRec = False Then
            MsgBox("TAXPLAN IS UPTO DATE. NO PROBLEM FOUND.", MsgBoxStyle.Information, ttL)
            asCon.Close()
            Exit Sub
        End If

        ttlCmd = "DUPLICATE ACCOUNT FOR TAX PLAN FOUND." & vbCrLf & "DO YOU WANT TO REPAIR TAXPLAN?"
        Dim yn As MsgBoxResult = MsgBox(ttlCmd, MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, ttL)
        If yn = MsgBoxResult.No Then
            asCon.Close()
            Exit Sub
        End If
        ' Every group is reworked, not only duplicated ones, and lnDupCount counts groups. A
        ' taxname with two accounts has two groups, so it is reloaded twice; the second pass finds
        ' its rows already distinct.
        For a As Integer = 0 To asDtable.Rows.Count - 1
            lnDupCount = lnDupCount + 1
            Dim asDtable1 As New DataTable
            asDtable1.Clear()
            ' Distinct over all columns keeps one copy of rows that are identical in every column.
            ' Rows that differ in any column are kept. Quotes are doubled so names containing an
            ' apostrophe still match.
            ttlCmd = "Select distinct * from taxplan where taxname='" & asDtable.Rows(a)("taxname").ToString.Replace("'", "''") & "'"
            asDtable1 = pmsFillTable(ttlCmd, asCon)

            ' From here until the inserts finish, this taxname's rows exist only in asDtable1.
            ttlCmd = "Delete from taxplan where taxname='" & asDtable.Rows(a)("taxname").ToString.Replace("'", "''") & "'"
            Call pmsRunQuery(ttlCmd, asCon)

            For b As Integer = 0 To asDtable1.Rows.Count - 1
                Dim asFields As String = ""
                Dim asValues As String = ""
                ' Every column of select * is put back with the row's own value, bound by
                ' position to the ? markers.
                For c As Integer = 0 To asDtable1.Columns.Count - 1
                    If asFields = "" Then
                        asFields = "[" & asDtable1.Columns(c).ColumnName & "]"
                        asValues = "?"
                    Else
                        asFields = asFields & ",[" & asDtable1.Columns(c).ColumnName & "]"
                        asValues = asValues & ",?"
                    End If
                Next
                ' Column names are bracketed so names that clash with SQL keywords still work in
                ' the insert.
                ttlCmd = "INSERT INTO TAXPLAN (" & asFields & ")VALUES(" & asValues & ")"
                Dim cmdTaxPlan As New OleDbCommand(ttlCmd, asCon)
                For c As Integer = 0 To asDtable1.Columns.Count - 1
                    ' OleDb binds ? markers by position and ignores the names, so values are added
                    ' in the same column order used to build asFields.
                    cmdTaxPlan.Parameters.AddWithValue("?", asDtable1.Rows(b)(c))
                Next
                cmdTaxPlan.ExecuteNonQuery()
                cmdTaxPlan.Dispose()
            Next

        Next
        asCon.Close()

        If lnDupCount > 0 Then
            MsgBox("TOTAL: " & lnDupCount.ToString & " TAX PLAN HAS BEEN REPAIRED.", MsgBoxStyle.Information, ttL)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Runs the structure refresh and shows the message of any exception it raises.
    ''' </summary>
    Private Sub btnRepairTaxPlanStructure_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles btnRepairTaxPlanStructure.LinkClicked
        Try
            Call asPrepare_RefreshTaxPlanStructure()
        Catch ex As Exception
            MsgBox(ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the state-remap grid. Each row is a distinct state/code pair used by account types 1
    ''' and 2, with its party count. The combo column lists the statemaster states.
    ''' </summary>
    Private Sub btnTab3FillState_Click(sender As Object, e As EventArgs) Handles btnTab3FillState.Click
        Dim ttlCmd As String = ""
        Dim asCon As New OleDbConnection
        asCon.ConnectionString = pmsConnectionString

        ttlCmd = "select statename, statecode from statemaster order by statename"
        Dim asDtable As New DataTable
        asDtable = pmsFillTable(ttlCmd, asCon)

        ' A null state is turned into an empty string so it can be shown and grouped. The update
        ' in btnOIUpdateStates reads a null state or code as empty, so these rows can still be
        ' matched there.
        ttlCmd = "Select distinct IIF([state] IS NULL,'',[STATE]) AS STATENAME, statecode, count(*) as tot from party where accounttype in (1,2) group by [state],statecode "
        Dim asDtable1 As New DataTable
        asDtable1 = pmsFillTable(ttlCmd, asCon)

        Dim cmbstname As New DataGridViewComboBoxColumn
        ' Column 3 is used as the combo column; its items come from statemaster.
        cmbstname = dgStateMaster.Columns(3)

        ' A blank first item lets a combo cell show no state.
        Dim dr As DataRow = asDtable.NewRow
        dr(0) = ""
        dr(1) = ""
        asDtable.Rows.InsertAt(dr, 0)
        cmbstname.DataSource = asDtable
        cmbstname.ValueMember = "StateCode"
        cmbstname.DisplayMember = "statename"

        ' Clearing the rows first means a second fill replaces the grid rather than appending to
        ' it.
        dgStateMaster.Rows.Clear()
        For a As Integer = 0 To asDtable1.Rows.Count - 1
            dgStateMaster.Rows.Add()
            Dim i As Integer = dgStateMaster.RowCount - 1

            dgStateMaster.Rows(i).Cells(0).Value = asDtable1.Rows(a)("stateNAME")
            dgStateMaster.Rows(i).Cells(1).Value = asDtable1.Rows(a)("statecode")
            dgStateMaster.Rows(i).Cells(2).Value = asDtable1.Rows(a)("tot")

        Next

        ' Only column 3 is left editable. Column 4 is filled by the combo handlers, not by typing.
        dgStateMaster.Columns(0).ReadOnly = True
        dgStateMaster.Columns(1).ReadOnly = True
        dgStateMaster.Columns(2).ReadOnly = True

        dgStateMaster.Columns(4).ReadOnly = True
        asCon.Close()
    End Sub

    ''' <summary>
    ''' Copies the chosen statemaster code into column 4 of the current row, or an empty string for
    ''' the blank item. Errors, such as there being no current row, are skipped by On Error Resume
    ''' Next.
    ''' </summary>
    Private Sub combEditBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        On Error Resume Next
        If sender.SelectedValue <> "" Then
            dgStateMaster.Rows(dgStateMaster.CurrentRow.Index).Cells(4).Value = sender.SelectedValue
        Else
            dgStateMaster.Rows(dgStateMaster.CurrentRow.Index).Cells(4).Value = ""
        End If
    End Sub

    ''' <summary>
    ''' Performs the same copy as the index handler, so whichever event fires, column 4 matches the
    ''' combo.
    ''' </summary>
    Private Sub combEditBox_SelectedValueChanged(sender As Object, e As EventArgs)
        On Error Resume Next
        If sender.SelectedValue <> "" Then
            dgStateMaster.Rows(dgStateMaster.CurrentRow.Index).Cells(4).Value = sender.SelectedValue
        Else
            dgStateMaster.Rows(dgStateMaster.CurrentRow.Index).Cells(4).Value = ""
        End If
    End Sub

    ''' <summary>
    ''' Every combo editing control shown by the grid gets exactly one subscription to each copy
    ''' handler. RemoveHandler does nothing when the handler is not attached.
    ''' </summary>
    Private Sub dgStateMaster_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles dgStateMaster.EditingControlShowing
        If TypeOf e.Control Is ComboBox Then
            Dim nnn As ComboBox = CType(e.Control, ComboBox)
            Dim kok = False

            Dim combo As New ComboBox
            combo = e.Control
            'Unwire the _SelectedIndexChanged event to prevent duplicate event subscriptions
            combo.BackColor = Color.White
            RemoveHandler combo.SelectedIndexChanged, AddressOf combEditBox_SelectedIndexChanged
            RemoveHandler combo.SelectedValueChanged, AddressOf combEditBox_SelectedValueChanged
            AddHandler combo.SelectedIndexChanged, AddressOf combEditBox_SelectedIndexChanged
            AddHandler combo.SelectedValueChanged, AddressOf combEditBox_SelectedValueChanged

        End If
    End Sub

    ''' <summary>
    ''' A typed key reaches the grid only when the current cell is in column 2; in any other column
    ''' it is marked handled.
    ''' </summary>
    Private Sub dgStateMaster_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dgStateMaster.KeyPress
        Dim nnn As Integer = dgStateMaster.CurrentRow.Index
        Dim rr3 As Integer = dgStateMaster.CurrentCell.ColumnIndex
        If rr3 <> 2 Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' For each grid row with a new code in column 4, sets the shown state name and the new code on
    ''' every matching party and counts the parties changed.
    ''' </summary>
    Private Sub btnOIUpdateStates_Click(sender As Object, e As EventArgs) Handles btnOIUpdateStates.Click
        Dim ttlCmd As String = ""
        Dim asCon As New OleDbConnection
        asCon.ConnectionString = pmsConnectionString
        asCon.Open()

        Dim asTotStRec As Integer = 0
        Dim asTotParUpdate As Integer = 0

        For r As Integer = 0 To dgStateMaster.Rows.Count - 1
            Dim asState As String = ""
            Dim asStCode As String = ""
            Dim asCmbText As String = ""
            Dim asNewCode As String = ""

            asState = dgStateMaster.Rows(r).Cells(0).Value.ToString
            asStCode = dgStateMaster.Rows(r).Cells(1).Value.ToString
            ' FormattedValue returns the combo's display text, the state name, which becomes the
            ' new state; column 4 supplies the code.
            asCmbText = dgStateMaster.Rows(r).Cells(3).FormattedValue.ToString

            ' Rows never touched by the combo have Nothing in column 4 and are skipped.
            If dgStateMaster.Rows(r).Cells(4).Value IsNot Nothing Then
                asNewCode = dgStateMaster.Rows(r).Cells(4).Value.ToString.Trim
            Else
                asNewCode = ""
            End If

            If asNewCode <> "" Then
                ' Parties are matched on the old state/code pair shown in the grid, a null one
                ' as empty, limited to account types 1 and 2 as in the fill query.
                ttlCmd = "Update Party set [state]='" & asCmbText.Replace("'", "''") & "' , statecode='" & asNewCode.Replace("'", "''") & "' where iif([state] is null,'',[state])='" & asState.Replace("'", "''") & "' and iif(statecode is null,'',statecode)='" & asStCode.Replace("'", "''") & "' and accounttype in (1,2)"
                Dim lnRowEffected As Integer = 0
                lnRowEffected = pmsRunQuery(ttlCmd, asCon)

                ' Example: a row showing an empty state and code with tot 5, given a code, updates
                ' those 5 parties if party has not changed since the fill. asTotStRec counts grid
                ' rows sent, not parties.
                asTotParUpdate = asTotParUpdate + lnRowEffected
                asTotStRec = asTotStRec + 1
            End If
        Next
        asCon.Close()

        If asTotStRec > 0 Then
            MsgBox("Total: " & asTotStRec.ToString & " States And " & asTotParUpdate.ToString & " Parties/Company/Supplier Updated.", MsgBoxStyle.OkOnly, ttL)
        Else
            MsgBox("State Update Not Taken Placed.", MsgBoxStyle.OkOnly, ttL)
        End If
    End Sub

    ''' <summary>
    ''' Stores the trimmed text as the composition tax rate in the COMPOSITIONTAXRATE row of
    ''' PARAMETER2, updating the row if it exists and inserting it if not.
    ''' </summary>
    Private Sub btnCompositionTaxRate_Click(sender As Object, e As EventArgs) Handles btnCompositionTaxRate.Click
        Dim ttlCmd As String = ""
        Dim asCon As New OleDbConnection
        asCon.ConnectionString = pmsConnectionString
        asCon.Open()

        'parameter2
        Dim asDtable As New DataTable
        Dim ttlVal As String = ""
        Dim ttlMsg As String = ""
        ttlVal = txtCompositionTaxRate.Text.Trim
        ttlCmd = "select * from parameter2 where ucase(fieldname1)='COMPOSITIONTAXRATE'"
        asDtable = pmsFillTable(ttlCmd, asCon)
        If asDtable.Rows.Count > 0 Then
            ' The value is written as text into the FiledValue2 column, under that spelling,
            ' exactly as typed; it is not checked as a number.
            ttlCmd = "Update PARAMETER2 set [FiledValue2]='" & ttlVal.Replace("'", "''") & "' where ucase(fieldname1)='COMPOSITIONTAXRATE'"
            ttlMsg = "Composition Tax Rate Updated Successfully."
        Else
            ttlCmd = "INSERT INTO PARAMETER2 (FIELDNAME1,FiledValue2) VALUES('COMPOSITIONTAXRATE','" & ttlVal.Replace("'", "''") & "')"
            ttlMsg = "Composition Tax Rate Created Successfully."
        End If

        Dim lnResult As Integer = 0
        lnResult = pmsRunQuery(ttlCmd, asCon)
        MsgBox(ttlMsg, MsgBoxStyle.OkOnly, ttL)
    End Sub

    ''' <summary>
    ''' Shows the stored composition tax rate in the text box, using a connection the caller opened
    ''' and still owns.
    ''' </summary>
    Private Function mpLoadCompositionTaxRate(asCon As OleDbConnection) As Boolean
        On Error Resume Next
        Dim ttlCmd As String = ""
        ' The box shows 0 unless a stored value is read successfully.
        txtCompositionTaxRate.Text = "0"
        ttlCmd = "select * from PARAMETER2 where ucase(FIELDNAME1)='COMPOSITIONTAXRATE'"
        Dim asDtable As New DataTable
        asDtable = pmsFillTable(ttlCmd, asCon)
        Dim dbCompositionTaxRate As Double = 0

        If asDtable.Rows.Count > 0 Then
            ' Assigning to a Double converts the stored text. If that fails, for example on a null
            ' value, On Error Resume Next leaves the rate at 0.
            dbCompositionTaxRate = IIf(IsDBNull(asDtable.Rows(0)("FiledValue2")), "", (asDtable.Rows(0)("FiledValue2")))
        End If

        If dbCompositionTaxRate.ToString.Trim = "" Then
            dbCompositionTaxRate = "0"
        End If
        txtCompositionTaxRate.Text = dbCompositionTaxRate.ToString
    End Function

    Private Sub lblMsg_Click(sender As Object, e As EventArgs) Handles lblMsg.Click

    End Sub

    ''' <summary>
    ''' Writes the check state to the GSTCREDITLESSREGPARTY flag in PARAMETER2 as 1 or 0. This is an
    ''' update only, so nothing is stored if that row is absent. CheckedChanged also fires when code
    ''' sets the box.
    ''' </summary>
    Private Sub CheckBox3_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox3.CheckedChanged
        Dim ttlCmd As String = ""
        Dim asCon As New OleDbConnection
        asCon.ConnectionString = pmsConnectionString
        asCon.Open()

        ttlCmd = ""
        If CheckBox3.Checked = True Then
            ttlCmd = "Update PARAMETER2 set [FieldValue1]=1 where ucase(fieldname1)='GSTCREDITLESSREGPARTY'"
        ElseIf CheckBox3.Checked = False Then
            ttlCmd = "Update PARAMETER2 set [FieldValue1]=0 where ucase(fieldname1)='GSTCREDITLESSREGPARTY'"
        End If

        Dim ee = pmsRunQuery(ttlCmd, asCon)

        If asCon.State = ConnectionState.Open Then
            asCon.Close()
        End If
    End Sub

    ''' <summary>
    ''' Does the same as CheckBox3, for the GSTCREDITLESSUNREGPARTY flag.
    ''' </summary>
    Private Sub CheckBox4_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox4.CheckedChanged
        Dim ttlCmd As String = ""
        Dim asCon As New OleDbConnection
        asCon.ConnectionString = pmsConnectionString
        asCon.Open()

        ttlCmd = ""
        If CheckBox4.Checked = True Then
            ttlCmd = "Update PARAMETER2 set [FieldValue1]=1 where ucase(fieldname1)='GSTCREDITLESSUNREGPARTY'"
        ElseIf CheckBox4.Checked = False Then
            ttlCmd = "Update PARAMETER2 set [FieldValue1]=0 where ucase(fieldname1)='GSTCREDITLESSUNREGPARTY'"
        End If

        Dim ee = pmsRunQuery(ttlCmd, asCon)

        If asCon.State = ConnectionState.Open Then
            asCon.Close()
        End If
    End Sub
End Class
