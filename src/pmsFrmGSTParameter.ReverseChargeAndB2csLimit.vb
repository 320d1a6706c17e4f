' Event handlers and helpers for the GST parameter form. They save and show settings kept as
' name/value rows in the parameter2 table, check bill series sizes, limit and add separators to
' the three bill series prefixes, and bulk-update state names on Party rows. Each click handler
' opens its own OleDb connection through pmsOpenConnection, runs SQL through pmsFillTable or
' pmsRunQuery, and closes the connection before it returns. The load and save helpers use a
' connection passed in by the caller instead. A setting is saved by deleting its parameter2 row,
' matched case-insensitively with ucase, and then inserting a fresh row, so at most one row per
' key remains after a save. Routines that use On Error Resume Next keep going after a failing
' statement.
Imports System
Imports System.IO.Compression
Imports System.Data
Imports System.Data.OleDb
Imports Newtonsoft
Imports Newtonsoft.Json


Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

#Region "Save Advance Tax Plan, Show All Tax Plan For Advance Receipt/Payment"
    ''' <summary>
    ''' Asks for confirmation first, so answering No leaves the database untouched. Then calls
    ''' asSaveTAxPlanAdavnce before asLoadTaxPlanForAdvance, both on the one connection opened here,
    ''' and closes that connection afterwards.
    ''' </summary>
    Private Sub btnSaveTaxPlanAdvance_Click(sender As Object, e As EventArgs) Handles btnSaveTaxPlanAdvance.Click
        Dim msg As String = ""

        msg = "Do You Want To Save Tax Plan For Advance Receipt/Payment?"
        If MsgBox(msg, MsgBoxStyle.Question + MsgBoxStyle.YesNo, "PMS GST Parameter") = MsgBoxResult.No Then Exit Sub


        Dim myConn As New System.Data.OleDb.OleDbConnection
        pmsOpenConnection(myConn)

        asSaveTAxPlanAdavnce(myConn)
        asLoadTaxPlanForAdvance(myConn)
        myConn.Close()
    End Sub
#End Region

#Region "Bill Series Creation And Verification"
    ''' <summary>
    ''' Accepts only the ASCII letters A-Z (65-90) and a-z (97-122), plus Backspace (8) and Enter
    ''' (13). Any other key, including digits, '-' and '/', is swallowed by setting Handled. The
    ''' separator that cbDashSlash_Click adds is assigned through Text, which this filter does not
    ''' see.
    ''' </summary>
    Private Sub txtBillSeriesLocal_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtBillSeriesLocal.KeyPress
        ' In VB, And binds tighter than Or, so this reads as (A-Z) Or (a-z) Or Backspace Or Enter.
        If Asc(e.KeyChar) >= 65 And Asc(e.KeyChar) <= 90 Or Asc(e.KeyChar) >= 97 And Asc(e.KeyChar) <= 122 Or Asc(e.KeyChar) = 8 Or Asc(e.KeyChar) = 13 Then
        Else
            e.Handled = True
        End If

    End Sub

    Private Sub txtBillSeriesLocal_TextChanged(sender As Object, e As EventArgs) Handles txtBillSeriesLocal.TextChanged
    End Sub
    Private Sub txtBillSeriesI_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtBillSeriesI.KeyPress
        If Asc(e.KeyChar) >= 65 And Asc(e.KeyChar) <= 90 Or Asc(e.KeyChar) >= 97 And Asc(e.KeyChar) <= 122 Or Asc(e.KeyChar) = 8 Or Asc(e.KeyChar) = 13 Then
        Else
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same letter-only key filter, applied to the B series box.
    ''' </summary>
    Private Sub txtBillSeriesB_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtBillSeriesB.KeyPress
        If Asc(e.KeyChar) >= 65 And Asc(e.KeyChar) <= 90 Or Asc(e.KeyChar) >= 97 And Asc(e.KeyChar) <= 122 Or Asc(e.KeyChar) = 8 Or Asc(e.KeyChar) = 13 Then
        Else
            e.Handled = True
        End If
    End Sub
#End Region

#Region "Reverse Charge Limit Amount For Consumer/Party"
    ''' <summary>
    ''' Shows fieldvalue1 of the GSTREVERSEAPPLYGROSSLIMIT row in txtReverseChargeLimit. If there is
    ''' no row, the box keeps its current text. Val reads the leading number only, so a stored
    ''' '12abc' would show as 12.
    ''' </summary>
    Private Sub asShowReverseChargeSetting(ByVal asCon As OleDbConnection)
        On Error Resume Next
        Dim SQL As String = ""
        Dim dt As New DataTable

        SQL = "Select * from parameter2 where ucase(fieldname1)='GSTREVERSEAPPLYGROSSLIMIT'"
        dt = pmsFillTable(SQL, asCon)
        If dt.Rows.Count > 0 Then
            Me.txtReverseChargeLimit.Text = Val(dt.Rows(0)("fieldvalue1").ToString())
        End If
    End Sub
    ''' <summary>
    ''' Always deletes the old reverse-charge row first. A new row is inserted only when the box
    ''' parses to a positive number, so a blank, zero or negative entry clears the setting and still
    ''' reports success. Because On Error Resume Next is active, Err.Number is read only after the
    ''' insert to decide between the failure and success messages.
    ''' </summary>
    Private Sub btnSaveReverseCharge_Click(sender As Object, e As EventArgs) Handles btnSaveReverseCharge.Click
        On Error Resume Next
        Dim QRY As String
        Dim myConn As New System.Data.OleDb.OleDbConnection
        pmsOpenConnection(myConn)

        Dim rs As New DataTable
        QRY = "delete from parameter2 where ucase(fieldname1)='GSTREVERSEAPPLYGROSSLIMIT'"
        pmsRunQuery(QRY, myConn)

        If Val(txtReverseChargeLimit.Text) > 0 Then
            ' The limit is written unquoted, as a numeric literal, into fieldvalue1.
            QRY = "Insert into parameter2(fieldname1,fieldvalue1)values('GSTREVERSEAPPLYGROSSLIMIT'," & Val(txtReverseChargeLimit.Text).ToString() & ")"
            pmsRunQuery(QRY, myConn)
            If Err.Number <> 0 Then
                myConn.Close()
                MsgBox("Can Not Save Reverse Charge Amount Range. Problem Found.", MsgBoxStyle.Information, "PMS GST Paramter")
                Exit Sub
            End If
        End If

        myConn.Close()
        MsgBox("Reverse Charge Amount Range Saved Successfully.", MsgBoxStyle.Information, "PMS GST Paramter")
    End Sub
#End Region

    ''' <summary>
    ''' After confirmation, checks two rules. Every billSeries row must have the same seriessize,
    ''' and PARAMETER.BillSeriesSize must equal that size plus one. When both rules fail, the two
    ''' messages are combined and numbered 1. and 2.
    ''' </summary>
    Private Sub btnBillSeriesVerification_Click(sender As Object, e As EventArgs) Handles btnBillSeriesVerification.LinkClicked
        Dim msg As String = ""

        msg = "ARE YOU SURE TO VERIFY BILLSERIES?"
        If MsgBox(msg, MsgBoxStyle.Question + MsgBoxStyle.YesNo, "PMS GST Service: Bill Series Verification") = MsgBoxResult.No Then Exit Sub

        Dim myConn As New System.Data.OleDb.OleDbConnection
        pmsOpenConnection(myConn)

        Dim SQL As String = ""
        SQL = "Select * from billSeries order by seriessize"
        Dim rs As New DataTable
        rs = pmsFillTable(SQL, myConn)

        If rs.Rows.Count = 0 Then
            MsgBox("NO BILL SERIES FOUND", MsgBoxStyle.Information, ttL)
            myConn.Close()
            Exit Sub
        End If
        Dim SIZEBILL As Integer = 0
        'flag variable
        Dim M As Integer = 0

        ' Rows are sorted by seriessize, so the first row that differs from row 0 marks a
        ' mismatch. The loop stops there, and SIZEBILL keeps the differing size, which is then
        ' used in the parameter check. Example: sizes 4, 4, 5 give M=1 and SIZEBILL=5.
        For I As Integer = 0 To rs.Rows.Count - 1
            If I = 0 Then
                SIZEBILL = rs.Rows(I).Item("seriessize")
            Else
                'check the current row size of bill series with all above raw .
                If SIZEBILL <> rs.Rows(I).Item("seriessize") Then
                    SIZEBILL = rs.Rows(I).Item("seriessize")
                    M = 1
                    Exit For
                End If
            End If

        Next

        msg = ""

        If M = 1 Then
            msg = "SERIES SIZE IS MISMATCHING IN BILL SERIES TABLE."
        End If

        SQL = "SELECT BillSeriesSize FROM PARAMETER"
        rs = New DataTable
        rs.Clear()
        rs = pmsFillTable(SQL, myConn)

        Dim ParameterSeriesSize As Integer = 0
        ' Only the first PARAMETER row is read.
        ParameterSeriesSize = rs.Rows(0).Item("BillSeriesSize")


        ' Example: a series size of 4 needs BillSeriesSize 5. A stored 4 or 6 adds the parameter
        ' message.
        If ParameterSeriesSize <> SIZEBILL + 1 Then
            If msg = "" Then
                msg = "1. BILL SERIES SIZE (BillSeriesSize) IN PARAMETER TABLE SHOULD BE 1 (ONE) GREATER TO BILL SERIES SIZE."
            Else
                msg = "1. " & msg & vbNewLine & "2. BILL SERIES SIZE (BillSeriesSize) IN PARAMETER TABLE SHOULD BE 1 (ONE) GREATER TO BILL SERIES SIZE OF BILL SERIES TABLE."
            End If
        End If

        ' The connection is closed before any message box is shown, so it is not held open while
        ' the user reads.
        myConn.Close()

        If msg <> "" Then
            MsgBox(msg, MsgBoxStyle.Information, ttL)
            Exit Sub
        End If

        MsgBox("BILL SERIES VERIFIED, NO PROBLEM FOUND.", MsgBoxStyle.Information, ttL)

    End Sub
#Region "B2CS invoice Limit and Show Invoices"
    ''' <summary>
    ''' Puts the GST_B2CSLIMIT value into txtB2CSLimit, or 0 when no row exists. If fieldvalue1
    ''' cannot be converted to Double, On Error Resume Next skips the assignment and 0 is shown.
    ''' </summary>
    Private Function asLoadB2CSLimit(ByVal asCon As OleDbConnection) As Boolean
        On Error Resume Next
        Dim SQL As String = ""
        SQL = "select * from PARAMETER2 where ucase(FIELDNAME1)='GST_B2CSLIMIT'"
        Dim rs As New DataTable
        rs = pmsFillTable(SQL, asCon)

        Dim B2CSLimit As Double = 0
        If rs.Rows.Count > 0 Then
            B2CSLimit = rs.Rows(0).Item("fieldvalue1")
        End If
        Me.txtB2CSLimit.Text = B2CSLimit.ToString()


    End Function
    ''' <summary>
    ''' Replaces the GST_B2CSLIMIT row. When Val of the text box is 0 (blank, non-numeric or zero),
    ''' 250000 is stored. Example: 'abc' saves 250000 and '100000' saves 100000. Only the insert is
    ''' inside the Try, so True means the insert raised no exception. An exception from the delete
    ''' propagates to the caller.
    ''' </summary>
    Private Function asSaveB2CSLimit(ByVal asCon As OleDbConnection) As Boolean
        Dim SQL As String = ""

        SQL = "Delete from Parameter2 where ucase(fieldname1)='GST_B2CSLIMIT'"
        pmsRunQuery(SQL, asCon)

        Dim b2csLimit As Double = 0
        If Val(Me.txtB2CSLimit.Text) = 0 Then
            b2csLimit = 250000
        Else
            b2csLimit = Val(Me.txtB2CSLimit.Text)
        End If


        SQL = "INSERT INTO PARAMETER2 (FIELDNAME1,FIELDVALUE1)VALUES('GST_B2CSLIMIT'," & b2csLimit.ToString() & ")"
        Try
            pmsRunQuery(SQL, asCon)
            asSaveB2CSLimit = True
        Catch ex As Exception
            asSaveB2CSLimit = False
        End Try

    End Function
    ''' <summary>
    ''' Saves through asSaveB2CSLimit and reports the result. If the call throws, On Error Resume
    ''' Next skips the assignment, b2csLimit stays False and the failure message is shown. The text
    ''' box is left as typed, so a blank entry stays blank even when 250000 was stored.
    ''' </summary>
    Private Sub btnB2CSLimit_Click(sender As Object, e As EventArgs) Handles btnB2CSLimit.Click
        On Error Resume Next
        Dim myCon As New OleDbConnection
        pmsOpenConnection(myCon)

        Dim b2csLimit As Boolean = False
        b2csLimit = asSaveB2CSLimit(myCon)

        myCon.Close()


        If b2csLimit = True Then
            MsgBox("B2CS (Small Invoices) Has Been Created/Seted.", MsgBoxStyle.Information, ttL)
        Else
            MsgBox("Can Not Save/Create B2CS Limit Amount. Problem Found.", MsgBoxStyle.Information, ttL)
        End If
    End Sub

#End Region


#Region "Bill Series With Dash/Slash/Other Seperator"
    Private Sub cbDashSlash_CheckedChanged(sender As Object, e As EventArgs) Handles cbDashSlash.CheckedChanged

    End Sub

    Private Sub cbDashSlash_CheckStateChanged(sender As Object, e As EventArgs) Handles cbDashSlash.CheckStateChanged

    End Sub
    ''' <summary>
    ''' Validates the non-empty bill series prefixes, then strips any old separator and adds a new
    ''' one according to the check box: Checked adds '-', Indeterminate adds '/', Unchecked adds
    ''' none. The prefixes must have equal lengths and distinct names. If either check fails, a
    ''' message is shown and the texts are not changed.
    ''' </summary>
    Private Sub cbDashSlash_Click(sender As Object, e As EventArgs) Handles cbDashSlash.Click

        Dim LocalSeries
        Dim ISeries As String
        Dim BSeries As String
        Dim billverify As Boolean = True
        ISeries = ""
        BSeries = ""

        LocalSeries = txtBillSeriesLocal.Text.Trim()
        ISeries = txtBillSeriesI.Text.Trim()
        BSeries = txtBillSeriesB.Text.Trim()

        If LocalSeries = "" And ISeries = "" And BSeries = "" Then
            MsgBox("Please Enter Atleast One Bill Series.", MsgBoxStyle.Information, ttL)
            Exit Sub
        End If
        If LocalSeries <> "" Then
            If ISeries <> "" And LocalSeries.Length <> ISeries.Length Then
                billverify = False
                GoTo BillverifyMsg
            End If
            If BSeries <> "" And LocalSeries.Length <> BSeries.Length Then
                billverify = False
                GoTo BillverifyMsg
            End If
        End If

        If ISeries <> "" Then
            If LocalSeries <> "" And LocalSeries.Length <> ISeries.Length Then
                billverify = False
                GoTo BillverifyMsg
            End If
            If BSeries <> "" And ISeries.Length <> BSeries.Length Then
                billverify = False
                GoTo BillverifyMsg
            End If
        End If


        If BSeries <> "" Then
            If LocalSeries <> "" And LocalSeries.Length <> BSeries.Length Then
                billverify = False
                GoTo BillverifyMsg
            End If
            If ISeries <> "" And ISeries.Length <> BSeries.Length Then
                billverify = False
                GoTo BillverifyMsg
            End If


        Else

            'Nothing Happens.
        End If


BillverifyMsg:
        If billverify = False Then
            MsgBox("Please Check Bill Series. Bill Series Size Must No Be Mismatched.", MsgBoxStyle.Information, ttL)
            Exit Sub
        End If


        ' Any two equal non-empty prefixes fail the uniqueness check. Example: local 'AB' and B
        ' series 'AB'.
        If LocalSeries <> "" Then
            If ISeries <> "" And LocalSeries = ISeries Then billverify = False
            If BSeries <> "" And LocalSeries = BSeries Then billverify = False
        End If
        If ISeries <> "" Then
            If LocalSeries <> "" And LocalSeries = ISeries Then billverify = False
            If BSeries <> "" And ISeries = BSeries Then billverify = False
        End If

        If BSeries <> "" Then
            If LocalSeries <> "" And LocalSeries = BSeries Then billverify = False
            If ISeries <> "" And BSeries = ISeries Then billverify = False
        End If

        If billverify = False Then
            MsgBox("Please Check Bill Series Name. Bill Series Name Must Be Unique.", MsgBoxStyle.Information, ttL)
            If Me.cbDashSlash.CheckState = CheckState.Checked Then Me.cbDashSlash.Checked = False
            If Me.cbDashSlash.CheckState = CheckState.Indeterminate Then Me.cbDashSlash.CheckState = CheckState.Checked
            Exit Sub
        End If


        ' A trailing '-' or '/' is removed first, so toggling switches separators instead of
        ' stacking them. Example: 'AB-' becomes 'AB', then '/' is added to give 'AB/'. A
        ' one-character prefix is never shortened.
        Dim length As Integer = 0

        length = txtBillSeriesLocal.Text.Trim().Length
        If length > 0 Then
            If txtBillSeriesLocal.Text.Trim().Length > 1 And (txtBillSeriesLocal.Text.Trim().Substring(length - 1, 1) = "-" Or txtBillSeriesLocal.Text.Trim().Substring(length - 1, 1) = "/") Then
                txtBillSeriesLocal.Text = Mid(txtBillSeriesLocal.Text, 1, txtBillSeriesLocal.Text.Length - 1)
            End If
        End If

        length = txtBillSeriesI.Text.Trim().Length
        If length > 0 Then
            If txtBillSeriesI.Text.Trim().Length > 1 And (txtBillSeriesI.Text.Trim().Substring(length - 1, 1) = "-" Or txtBillSeriesI.Text.Trim().Substring(length - 1, 1) = "/") Then
                txtBillSeriesI.Text = Mid(txtBillSeriesI.Text, 1, txtBillSeriesI.Text.Length - 1)
            End If
        End If

        length = txtBillSeriesB.Text.Trim().Length
        If length > 0 Then
            If txtBillSeriesB.Text.Trim().Length > 1 And (txtBillSeriesB.Text.Trim().Substring(length - 1, 1) = "-" Or txtBillSeriesB.Text.Trim().Substring(length - 1, 1) = "/") Then
                txtBillSeriesB.Text = Mid(txtBillSeriesB.Text, 1, txtBillSeriesB.Text.Length - 1)
            End If
        End If

        ' Only boxes that still hold text receive a separator.
        Select Case Me.cbDashSlash.CheckState
            Case CheckState.Unchecked
                Exit Sub
            Case CheckState.Checked
                If txtBillSeriesLocal.Text.Trim().Length > 0 Then txtBillSeriesLocal.Text = txtBillSeriesLocal.Text & "-"
                If txtBillSeriesI.Text.Trim().Length > 0 Then txtBillSeriesI.Text = txtBillSeriesI.Text & "-"
                If txtBillSeriesB.Text.Trim().Length > 0 Then txtBillSeriesB.Text = txtBillSeriesB.Text & "-"


            Case CheckState.Indeterminate
                If txtBillSeriesLocal.Text.Trim().Length > 0 Then txtBillSeriesLocal.Text = txtBillSeriesLocal.Text & "/"
                If txtBillSeriesI.Text.Trim().Length > 0 Then txtBillSeriesI.Text = txtBillSeriesI.Text & "/"
                If txtBillSeriesB.Text.Trim().Length > 0 Then txtBillSeriesB.Text = txtBillSeriesB.Text & "/"
        End Select

    End Sub


#End Region

#Region "Button Only """
    ''' <summary>
    ''' One handler serves two buttons, and sender picks which Party rows get lblStateName and
    ''' cmbStateCode: accounttype=1 for btnUpdateParty, or accounttype=2 with Supplier=-1 for
    ''' btnUpdateSupplier. Nothing happens unless the matching check box is Checked. After an
    ''' update, a marker row stores fieldvalue1=1 and the state name in FiledValue2. The next run
    ''' reads that marker to warn about a repeat update.
    ''' </summary>
    Private Sub btnUpdateParty_Click(sender As Object, e As EventArgs) Handles btnUpdateParty.Click, btnUpdateSupplier.Click
        Dim SQL As String = ""
        Dim msg As String = ""

        msg = "Are You Sure To Update State Name With " & Me.lblStateName.Text

        Dim myConn As New OleDbConnection
        pmsOpenConnection(myConn)

        Dim rs As New DataTable
        Dim QRY As String = ""

        ' When a marker row exists, its prompt (default button No) replaces the general one.
        ' Answering Yes takes GoTo past the second confirmation straight into the update. Without
        ' a marker, the user confirms once with msg.
        If sender Is Me.btnUpdateParty Then
            If Me.cbPartyState.CheckState = CheckState.Checked Then
                QRY = "SELECT * FROM PARAMETER2 WHERE UCASE(FIELDNAME1)='GST_PARTYSTATEUPDATE'"
                rs = pmsFillTable(QRY, myConn)
                If rs.Rows.Count > 0 Then
                    If rs.Rows(0).Item("fieldvalue1") = 1 Then
                        Dim updatedState As String = ""
                        updatedState = "Parties/Consumers Were Updated In Past With State Name: " & rs.Rows(0).Item("FiledValue2") & "." & vbNewLine & "Do You Want To Update The State Name: " & Me.lblStateName.Text & " Again?"
                        If MsgBox(updatedState, MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, ttL) = MsgBoxResult.No Then myConn.Close() : Exit Sub
                        GoTo PartyUPDATESTATE
                    End If
                Else
                End If
                If MsgBox(msg & " For All The Parties/Consumers?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, ttL) = MsgBoxResult.Yes Then
PartyUPDATESTATE:
                    ' Single quotes are doubled so that a state name or code containing an
                    ' apostrophe stays inside the SQL string literal.
                    QRY = "Update Party Set [state]='" & Replace(Me.lblStateName.Text, "'", "''") & "' , statecode='" & Replace(Me.cmbStateCode.Text, "'", "''") & "' where accounttype=1"
                    pmsRunQuery(QRY, myConn)
                    ' The marker is replaced by delete-then-insert, so only the latest state name
                    ' is remembered.
                    QRY = "Delete from parameter2 where ucase(fieldname1)='GST_PARTYSTATEUPDATE'"
                    pmsRunQuery(QRY, myConn)
                    QRY = "INSERT INTO PARAMETER2(FIELDNAME1,FIELDVALUE1,FiledValue2)VALUES('GST_PARTYSTATEUPDATE',1,'" & Replace(Me.lblStateName.Text, "'", "''") & "')"
                    pmsRunQuery(QRY, myConn)
                    MsgBox("All The Party's/Consumer's State Name Has Been Upated Successfully.")
                End If

            End If
        End If
        ' Same flow for suppliers, using the GST_SUPPLIERSTATEUPDATE marker.
        If sender Is Me.btnUpdateSupplier Then
            If Me.cbSupplierState.CheckState = CheckState.Checked Then
                QRY = "SELECT * FROM PARAMETER2 WHERE UCASE(FIELDNAME1)='GST_SUPPLIERSTATEUPDATE'"
                ' The previous table is cleared and disposed before it is refilled for the
                ' supplier marker.
                rs.Clear()
                rs.Dispose()
                rs = New DataTable
                rs = pmsFillTable(QRY, myConn)
                If rs.Rows.Count > 0 Then
                    If rs.Rows(0).Item("fieldvalue1") = 1 Then
                        Dim updatedState As String = ""
                        updatedState = "Suppliers Were Updated In Past With State Name: " & rs.Rows(0).Item("FiledValue2") & "." & vbNewLine & "Do You Want To Update The State Name: " & Me.lblStateName.Text & " Again?"
                        If MsgBox(updatedState, MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, ttL) = MsgBoxResult.No Then myConn.Close() : Exit Sub
                        GoTo SupplierUPDATESTATE
                    End If
                Else
                End If
                If MsgBox(msg & " For All The Suppliers?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, ttL) = MsgBoxResult.Yes Then
SupplierUPDATESTATE:
                    QRY = "Update Party Set [state]='" & Replace(Me.lblStateName.Text, "'", "''") & "' , statecode='" & Replace(Me.cmbStateCode.Text, "'", "''") & "' where accounttype=2 and Supplier=-1"
                    pmsRunQuery(QRY, myConn)
                    QRY = "Delete from parameter2 where ucase(fieldname1)='GST_SUPPLIERSTATEUPDATE'"
                    pmsRunQuery(QRY, myConn)
                    QRY = "INSERT INTO PARAMETER2(FIELDNAME1,FIELDVALUE1,FiledValue2)VALUES('GST_SUPPLIERSTATEUPDATE',1,'" & Replace(Me.lblStateName.Text, "'", "''") & "')"
                    pmsRunQuery(QRY, myConn)

                    MsgBox("All The Supplier's State Name Has Been Upated Successfully.")
                End If

            End If
        End If
        ' Early No answers close the connection before Exit Sub. Every other path reaches this
        ' close.
        myConn.Close()


    End Sub

#End Region


#Region "Make Tax Plan and Refresh Structure Insert New tax Plan in Parameter and Parameter2 Table"
    Private Sub btnOpenFile_Click(sender As Object, e As EventArgs)

    End Sub
    ''' <summary>
    ''' Runs asPrepare_RefreshTaxPlanStructure and shows the message of any exception, so the
    ''' exception does not escape the click handler.
    ''' </summary>
    Private Sub btnRefreshTaxStructure_Click(sender As Object, e As EventArgs) Handles btnRefreshTaxStructure.Click

        Try
            asPrepare_RefreshTaxPlanStructure()

        Catch ex As Exception
            MsgBox(ex.Message.ToString)

        End Try

    End Sub

#End Region

End Class
