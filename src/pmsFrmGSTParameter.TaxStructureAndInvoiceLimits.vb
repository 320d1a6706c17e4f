' Sets up GST tax records and two GST limits in an OleDb database for this form, and builds an
' in-memory table of Indian states and union territories. A rate CheckBox supplies the rate label
' in Text and the percent in Tag, where a Tag of "0" means the exempted plan. asCheckTAxMade_1
' looks for a marker row in parameter2. The create functions add party accounts, TAXPLAN rows and
' taxplanstructure rows through asMakeTaxStructure, and write that marker last. The two limit
' buttons replace a single keyed parameter2 row and then reload it into its textbox, while
' KeyValidate restricts what those textboxes accept.
Imports System.Data.OleDb
Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

#Region " Code Added"
    ''' <summary>
    ''' Returns False when the rate's marker row already exists in parameter2 and True when it does
    ''' not. For example, Text "18%" with Tag "18" looks for "GSTTAX_18%", and any CheckBox whose
    ''' Tag is "0" looks for "GSTEXEMPTED". Only the column is upper-cased in the query, so a key
    ''' built from a Text that holds lower-case letters never matches.
    ''' </summary>
    Private Function asCheckTAxMade_1(ByVal obj As CheckBox) As Boolean
        Dim strSQL As String = ""
        Dim asCon As New OleDbConnection
        pmsOpenConnection(asCon)

        Dim dt As New DataTable
        Dim strTaxName As String = ""
        ' Tag is an Object and is compared with the string "0" here, so only a Tag of exactly "0"
        ' selects the exempted marker.
        If obj.Tag = "0" Then
            strTaxName = "GSTEXEMPTED"
        Else
            strTaxName = "GSTTAX_" & obj.Text
        End If

        strSQL = "Select * from parameter2 where ucase(fieldname1)='" & strTaxName & "'"
        dt = pmsFillTable(strSQL, asCon)
        Dim strFieldname1 As String = ""
        ' Only the first matching row is read, and a row whose fieldname1 is an empty string
        ' counts as not made.
        If dt.Rows.Count > 0 Then strFieldname1 = dt.Rows(0)("fieldname1")

        If strFieldname1 <> "" Then
            asCon.Close()
            Return False
        End If

        asCon.Close()
        Return True

    End Function
    ''' <summary>
    ''' Creates a full GST plan for one rate and returns 1, or returns 0 without writing anything
    ''' when the "GSTTAX_" marker for obj.Text already exists. It adds three party accounts with
    ''' consecutive pcodes, in the order SGST, CGST, IGST. Each account gets a taxplanstructure row
    ''' and two TAXPLAN rows. For Text "18%" and Tag "18", it creates accounts SGST18%, CGST18% and
    ''' IGST18%, with percents 9, 9 and 18.
    ''' </summary>
    Private Function asCreateTaxPlan_1(ByVal obj As CheckBox) As Integer
        Dim strSQL As String = ""
        Dim asCon As New OleDbConnection
        pmsOpenConnection(asCon)

        Dim dt As New DataTable
        Dim strTaxName As String = ""
        ' Unlike asCheckTAxMade_1, this function always uses the "GSTTAX_" key, even when Tag is
        ' "0".
        strTaxName = "GSTTAX_" & obj.Text

        strSQL = "Select * from parameter2 where ucase(fieldname1)='" & strTaxName & "'"
        dt = pmsFillTable(strSQL, asCon)
        Dim strFieldname1 As String = ""
        If dt.Rows.Count > 0 Then strFieldname1 = dt.Rows(0)("fieldname1")

        If strFieldname1 <> "" Then
            asCon.Close()
            Return 0
        End If


        Dim arrOnetoaccno As New ArrayList
        Dim arrOnetoTaxname As New ArrayList
        Dim arrTaxtoAssmt As New ArrayList

        Dim strSGSTTAXName As String = ""
        Dim strCgstTAxName As String = ""
        Dim strIGSTTAxName As String = ""

        strSGSTTAXName = "SGST" & obj.Text
        strCgstTAxName = "CGST" & obj.Text
        strIGSTTAxName = "IGST" & obj.Text

        Dim accno As Long = 0

        ' New account numbers continue from the highest existing pcode. An empty party table gives
        ' a Null maximum, which does not convert to Long, so at least one party row must already
        ' exist.
        strSQL = "select max(pcode) as tot from party"
        dt.Clear()
        dt = New DataTable
        dt = pmsFillTable(strSQL, asCon)
        If dt.Rows.Count > 0 Then
            accno = dt.Rows(0).Item(0)
        End If
        ' If the highest pcode is 500, the SGST account becomes 501, the CGST account 502 and the
        ' IGST account 503.
        accno = accno + 1

        Dim cmd As New OleDbCommand
        Dim remBalanceAmount As Double = 0
        Dim strninesurname As String = ""
        strninesurname = "GST" & obj.Text

        ' Every account created here uses accounttype 20. The pname is the component prefix joined
        ' to the rate label.
        strSQL = "Insert into party(pcode, pname,accounttype) values(" & accno.ToString & ",'" & strSGSTTAXName & "',20)"
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()

        cmd.Dispose()
        ' The structure row refers to the pcode just inserted, so this call must follow the party
        ' insert and come before accno is incremented.
        asMakeTaxStructure("SGST", accno, asCon)

        ' Val reads the leading number from Tag, and the state and central components each carry
        ' half of the rate. A Tag of "18" gives 9, and a Tag of "5" gives 2.5.
        remBalanceAmount = Val(obj.Tag) / 2

        ' The first row of each pair uses applicablefor 1 and taxplanaccount 3. The second row,
        ' whose name starts with "P", uses applicablefor 2 and taxplanaccount 2. Every row sets
        ' taxsur 1, afterbefore 1, reimbursable 0, TaxOnRate 1, TaxOnFree 0, CalculateOn 2 and
        ' interstatetax 0.
        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',1," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,1,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()

        cmd.Dispose()

        strninesurname = "PGST" & obj.Text
        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',2," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,1,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ' Moves to the next pcode for the CGST account.
        accno = accno + 1
        strSQL = "Insert into party(pcode, pname,accounttype) values(" & accno.ToString & ",'" & strCgstTAxName & "',20)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        asMakeTaxStructure("CGST", accno, asCon)

        strninesurname = "GST" & obj.Text
        ' Reuses the same GST and PGST tax names as the SGST pair. It differs only by pointing at
        ' the CGST account and using orderby 2, so both halves sit under one plan name.
        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',1," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,2,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        strninesurname = "PGST" & obj.Text
        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',2," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,2,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ' Moves to the third pcode for the IGST account.
        accno = accno + 1
        strSQL = "Insert into party(pcode, pname,accounttype) values(" & accno.ToString & ",'" & strIGSTTAxName & "',20)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        asMakeTaxStructure("IGST", accno, asCon)

        ' The IGST component carries the whole rate, so a Tag of "18" gives 18 here.
        remBalanceAmount = Val(obj.Tag)

        strninesurname = "IGST" & obj.Text
        ' The IGST pair has its own names, IGST and PIGST plus the rate label, and goes back to
        ' orderby 1.
        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',1," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,1,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        strninesurname = "PIGST" & obj.Text
        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',2," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,1,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ' The marker is written only after every account, structure and plan insert has run. Until
        ' then, asCheckTAxMade_1 reports the rate as not made and this function would run again.
        ' FiledValue2 gets the current time as an invariant-format date literal in #...#
        ' delimiters.
        strSQL = "Insert into parameter2 (fieldname1,fieldvalue1,FiledValue2)values('" & strTaxName & "',1,#" & Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "#)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        asCon.Close()
        Return 1

    End Function

    ''' <summary>
    ''' Creates the zero-rate exempted plan, or returns 0 when the "GSTEXEMPTED" marker already
    ''' exists. It adds only two party accounts, SEXMPT0% and then IEXMPT0%, on consecutive pcodes,
    ''' with no central component. Each account gets a structure row and a TAXPLAN pair named
    ''' SEXEMPT/PEXEMPT or IEXEMPT/PIEXEMPT, all at percent 0. Nothing is read from obj.
    ''' </summary>
    Private Function asCreateTaxPlanExempted_1(ByVal obj As CheckBox) As Integer
        Dim strSQL As String = ""
        Dim asCon As New OleDbConnection
        pmsOpenConnection(asCon)

        Dim dt As New DataTable
        Dim strTaxName As String = ""
        strTaxName = "GSTEXEMPTED"

        strSQL = "Select * from parameter2 where ucase(fieldname1)='" & strTaxName & "'"
        dt = pmsFillTable(strSQL, asCon)
        Dim strFieldname1 As String = ""
        If dt.Rows.Count > 0 Then strFieldname1 = dt.Rows(0)("fieldname1")

        If strFieldname1 <> "" Then
            asCon.Close()
            Return 0
        End If


        Dim arrOnetoaccno As New ArrayList
        Dim arrOnetoTaxname As New ArrayList
        Dim arrTaxtoAssmt As New ArrayList

        Dim strSGSTTAXName As String = ""
        Dim strCgstTAxName As String = ""
        Dim strIGSTTAxName As String = ""

        strSGSTTAXName = "SEXMPT0%"
        strIGSTTAxName = "IEXMPT0%"

        Dim accno As Long = 0

        ' Uses the same numbering as the rate plan, so the same precondition applies: the party
        ' table must already hold a row.
        strSQL = "select max(pcode) as tot from party"
        dt.Clear()
        dt = New DataTable
        dt = pmsFillTable(strSQL, asCon)
        If dt.Rows.Count > 0 Then
            accno = dt.Rows(0).Item(0)
        End If
        accno = accno + 1
        Dim cmd As New OleDbCommand
        Dim remBalanceAmount As Double = 0
        Dim strninesurname As String = ""
        strninesurname = "SEXEMPT"

        strSQL = "Insert into party(pcode, pname,accounttype) values(" & accno.ToString & ",'" & strSGSTTAXName & "',20)"
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()

        cmd.Dispose()
        asMakeTaxStructure("SGST", accno, asCon)

        ' Every exempted TAXPLAN row is written with percent 0, including the IGST pair, because
        ' this value is never changed afterwards.
        remBalanceAmount = 0

        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',1," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,1,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()

        cmd.Dispose()

        strninesurname = "PEXEMPT"
        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',2," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,1,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        accno = accno + 1
        strSQL = "Insert into party(pcode, pname,accounttype) values(" & accno.ToString & ",'" & strIGSTTAxName & "',20)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        asMakeTaxStructure("IGST", accno, asCon)

        strninesurname = "IEXEMPT"
        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',1," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,1,3,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        strninesurname = "PIEXEMPT"
        strSQL = "INSERT INTO TAXPLAN ([taxname],[applicablefor],[account],[percent],[taxsur],[afterbefore],[orderby],[taxplanaccount],[reimbursable], [TaxOnRate],[TaxOnFree],[CalculateOn],[interstatetax]) VALUES('" & strninesurname & "',2," & accno.ToString & "," & remBalanceAmount.ToString & ",1,1,1,2,0,1,0,2,0)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        ' The marker key matches the one asCheckTAxMade_1 uses for a Tag of "0", so the check and
        ' this function agree on whether the exempted plan exists.
        strSQL = "Insert into parameter2 (fieldname1,fieldvalue1,FiledValue2)values('" & strTaxName & "',1,#" & Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "#)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(strSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        asCon.Close()
        Return 1

    End Function


    ''' <summary>
    ''' Records that an account belongs to a GST component, mapping "SGST" to gsttype 0, "IGST" to 1
    ''' and "CGST" to 2. Any other name keeps 0. It inserts only when no row already pairs this
    ''' structure name with this account, so calling it again for the same pair adds nothing. The
    ''' caller's Long pcode arrives as a String and is placed unquoted, so it must be numeric. It
    ''' uses the caller's open connection and leaves closing it to the caller.
    ''' </summary>
    Private Sub asMakeTaxStructure(ByVal STructureName As String, ByVal accountNo As String, ByVal asCon As OleDbConnection)
        Dim strSql As String = ""

        Dim intgsttype As Integer = 0


        If STructureName = "SGST" Then
            intgsttype = 0
        ElseIf STructureName = "IGST" Then
            intgsttype = 1
        ElseIf STructureName = "CGST" Then
            intgsttype = 2
        End If

        strSql = "Select * from taxplanstructure where structurename='" & STructureName & "' and accountno=" & accountNo
        Dim dt As New DataTable

        dt = pmsFillTable(strSql, asCon)
        If dt.Rows.Count = 0 Then


            strSql = "insert into taxplanstructure (structurename,AccountNo,gsttype)values('" & STructureName & "'," & accountNo & "," & intgsttype.ToString & ")"
            Dim cmd As New OleDbCommand
            cmd = New OleDbCommand(strSql, asCon)
            cmd.ExecuteNonQuery()
            cmd.Dispose()

        End If


    End Sub
#End Region
    ''' <summary>
    ''' Closes the form, and On Error Resume Next stops any error during closing from reaching the
    ''' user.
    ''' </summary>
    Private Sub btnReject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReject.Click
        On Error Resume Next
        Me.Close()

    End Sub

    ''' <summary>
    ''' Lets only digits, backspace, carriage return and the dot through. Any other key is replaced
    ''' with Chr(0), so the textbox ignores it. Several dots are accepted, so "1.2.3" can be typed,
    ''' and text pasted in is not checked here. The return value is never assigned, so it is always
    ''' 0, and the handlers ignore it.
    ''' </summary>
    Public Function KeyValidate(ByVal Intkeyvalue As System.Windows.Forms.KeyPressEventArgs) As Integer
        On Error Resume Next
        Dim strKeyValue As String
        ' Chr(8) keeps backspace working, and vbCr lets Enter through.
        strKeyValue = "0123456789" & Chr(8) & vbCr & ("."c)

        ' InStr returns 0 when the typed character is not in the allowed set.
        If InStr(strKeyValue, Intkeyvalue.KeyChar) = 0 Then
            Intkeyvalue.KeyChar = Chr(0) '"eats out" the keypress, cleaning suppression- 
            'ss the keystroke as far as windows controls are 
            'concerned. 
        End If
    End Function

    ''' <summary>
    ''' Saves the unregistered invoice value. It first removes every row with this key, then inserts
    ''' one row, so exactly one value remains. The value goes in as an OleDb positional parameter,
    ''' stored as the textbox text. An empty textbox stops here with a message before any database
    ''' work.
    ''' </summary>
    Private Sub btn3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn3.Click
        If txtUnRegValue.Text = "" Then
            MsgBox("Enter GST UN-REGISTER INVOICE VALUE")
            Exit Sub
        End If


        Dim asStrSQL As String = ""
        Dim asCon As New OleDbConnection
        pmsOpenConnection(asCon)

        asStrSQL = "Delete From parameter2 where fieldname1='GSTUNREGINVOICEVALUE'"
        Dim cmd = New OleDbCommand
        cmd = New OleDbCommand(asStrSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        asStrSQL = "Insert into parameter2 (fieldname1,fieldvalue1)values('GSTUNREGINVOICEVALUE',?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(asStrSQL, asCon)
        cmd.Parameters.AddWithValue("?", txtUnRegValue.Text)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        MsgBox("UN-REGISTER INVOICE VALUE has been created successfully")

        ' Reloads the stored value into the textbox on the same open connection before it is
        ' closed.
        BindUnRegInvval(asCon)
        asCon.Close()

    End Sub

    ''' <summary>
    ''' Puts the stored unregistered invoice value into txtUnRegValue and leaves the textbox
    ''' unchanged when no row exists. If several rows exist, the one that sorts first by fieldvalue1
    ''' descending wins. The return value is never assigned, so it is Nothing.
    ''' </summary>
    Private Function BindUnRegInvval(ByVal asCon As OleDbConnection) As String
        Dim asStrSQL As String = ""
        
        Dim dt As New DataTable
        Dim asfieldname1 As String = ""
        asfieldname1 = "GSTUNREGINVOICEVALUE"


        asStrSQL = "Select * from parameter2 where ucase(fieldname1)='" & asfieldname1 & "' order by fieldvalue1 desc"
        dt = pmsFillTable(asStrSQL, asCon)
        If dt.Rows.Count > 0 Then
            txtUnRegValue.Text = dt.Rows(0).Item("fieldvalue1")
        End If

    End Function

    ''' <summary>
    ''' Saves the cash receipt limit by the same delete-then-insert steps as btn3_Click, under the
    ''' key GSTCASHRECEIPTLIMIT, and refuses an empty textbox.
    ''' </summary>
    Private Sub btn4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn4.Click

        If txtCashReceiptLimit.Text = "" Then
            MsgBox("Enter Cash Receipt Limit")
            Exit Sub
        End If


        Dim asStrSQL As String = ""
        Dim asCon As New OleDbConnection
        pmsOpenConnection(asCon)

        asStrSQL = "Delete From parameter2 where fieldname1='GSTCASHRECEIPTLIMIT'"
        Dim cmd = New OleDbCommand
        cmd = New OleDbCommand(asStrSQL, asCon)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        asStrSQL = "Insert into parameter2 (fieldname1,fieldvalue1)values('GSTCASHRECEIPTLIMIT',?)"
        cmd = New OleDbCommand
        cmd = New OleDbCommand(asStrSQL, asCon)
        cmd.Parameters.AddWithValue("?", txtCashReceiptLimit.Text)
        cmd.ExecuteNonQuery()
        cmd.Dispose()

        MsgBox("Cash Receipt Linit has been created successfully")

        ' Reloads the saved limit into its textbox before the connection is closed.
        BindCashReceiptLimit(asCon)
        asCon.Close()

    End Sub

    ''' <summary>
    ''' Puts the stored cash receipt limit into txtCashReceiptLimit, choosing the row that sorts
    ''' first by fieldvalue1 descending. It leaves the textbox alone when the key is absent.
    ''' </summary>
    Private Function BindCashReceiptLimit(ByVal asCon As OleDbConnection) As String
        Dim asStrSQL As String = ""

        Dim dt As New DataTable
        Dim asfieldname1 As String = ""
        asfieldname1 = "GSTCASHRECEIPTLIMIT"


        asStrSQL = "Select * from parameter2 where ucase(fieldname1)='" & asfieldname1 & "' order by fieldvalue1 desc"
        dt = pmsFillTable(asStrSQL, asCon)
        If dt.Rows.Count > 0 Then
            txtCashReceiptLimit.Text = dt.Rows(0).Item("fieldvalue1")
        End If

    End Function
    ''' <summary>
    ''' Filters each keystroke in the unregistered invoice value box through KeyValidate.
    ''' </summary>
    Private Sub txtUnRegValue_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txtUnRegValue.KeyPress
        KeyValidate(e)
    End Sub

    ''' <summary>
    ''' Filters each keystroke in the cash receipt limit box the same way.
    ''' </summary>
    Private Sub txtCashReceiptLimit_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles txtCashReceiptLimit.KeyPress
        KeyValidate(e)
    End Sub

#Region "CodeForStateMaster"
    ''' <summary>
    ''' Replaces dtState with a new table each time it runs, so repeated calls do not add duplicate
    ''' rows. There are four string columns: name, type ("STATE" or "UT"), two-digit code and
    ''' two-letter short code. Rows follow the order written here, and the final row has code 98.
    ''' Codes are kept as strings so leading zeros such as "01" survive. The return value is never
    ''' assigned, so it is Nothing.
    ''' </summary>
    Private Function StateMaster() As String
        dtState = New DataTable
        dtState.Columns.Add(New System.Data.DataColumn("StateName", GetType(String)))
        dtState.Columns.Add(New System.Data.DataColumn("StateType", GetType(String)))
        dtState.Columns.Add(New System.Data.DataColumn("StateCode", GetType(String)))
        dtState.Columns.Add(New System.Data.DataColumn("StateShortCode", GetType(String)))
        Dim dRow As DataRow
        ' Each entry repeats the same steps: take a new row from dtState, fill the four columns by
        ' position, then add the row.
        dRow = dtState.NewRow
        dRow(0) = ("JAMMU AND KASHMIR")
        dRow(1) = "STATE"
        dRow(2) = ("01")
        dRow(3) = ("JK")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("HIMACHAL PRADESH")
        dRow(1) = "STATE"
        dRow(2) = ("02")
        dRow(3) = ("HP")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("PUNJAB")
        dRow(1) = "STATE"
        dRow(2) = ("03")
        dRow(3) = ("PB")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("CHANDIGARH")
        dRow(1) = "UT"
        dRow(2) = ("04")
        dRow(3) = ("CH")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("UTTARAKHAND")
        dRow(1) = "STATE"
        dRow(2) = ("05")
        dRow(3) = ("UA")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("HARYANA")
        dRow(1) = "STATE"
        dRow(2) = ("06")
        dRow(3) = ("HR")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("DELHI")
        dRow(1) = "UT"
        dRow(2) = ("07")
        dRow(3) = ("DL")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("RAJASTHAN")
        dRow(1) = "STATE"
        dRow(2) = ("08")
        dRow(3) = ("RJ")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("UTTAR PRADESH")
        dRow(1) = "STATE"
        dRow(2) = ("09")
        dRow(3) = ("UP")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("BIHAR")
        dRow(1) = "STATE"
        dRow(2) = ("10")
        dRow(3) = ("BR")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("SIKKIM")
        dRow(1) = "STATE"
        dRow(2) = ("11")
        dRow(3) = ("SK")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("ARUNACHAL PRADESH")
        dRow(1) = "STATE"
        dRow(2) = ("12")
        dRow(3) = ("AR")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("NAGALAND")
        dRow(1) = "STATE"
        dRow(2) = ("13")
        dRow(3) = ("NL")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("MANIPUR")
        dRow(1) = "STATE"
        dRow(2) = ("14")
        dRow(3) = ("MN")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("MIZORAM")
        dRow(1) = "STATE"
        dRow(2) = ("15")
        dRow(3) = ("MZ")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("TRIPURA")
        dRow(1) = "STATE"
        dRow(2) = ("16")
        dRow(3) = ("TR")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("MEGHALAYA")
        dRow(1) = "STATE"
        dRow(2) = ("17")
        dRow(3) = ("ML")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("ASSAM")
        dRow(1) = "STATE"
        dRow(2) = ("18")
        dRow(3) = ("AS")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("WEST BENGAL")
        dRow(1) = "STATE"
        dRow(2) = ("19")
        dRow(3) = ("WB")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("JHARKHAND")
        dRow(1) = "STATE"
        dRow(2) = ("20")
        dRow(3) = ("JH")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("ORISSA")
        dRow(1) = "STATE"
        dRow(2) = ("21")
        dRow(3) = ("OR")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("CHHATTISGARH")
        dRow(1) = "STATE"
        dRow(2) = ("22")
        dRow(3) = ("CG")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("MADHYA PRADESH")
        dRow(1) = "STATE"
        dRow(2) = ("23")
        dRow(3) = ("MP")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("GUJARAT")
        dRow(1) = "STATE"
        dRow(2) = ("24")
        dRow(3) = ("GJ")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("DAMAN AND DIU")
        dRow(1) = "UT"
        dRow(2) = ("25")
        dRow(3) = ("DD")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("DADRA AND NAGAR HAVELI")
        dRow(1) = "UT"
        dRow(2) = ("26")
        dRow(3) = ("DN")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("MAHARASHTRA")
        dRow(1) = "STATE"
        dRow(2) = ("27")
        dRow(3) = ("MH")
        dtState.Rows.Add(dRow)

        ' The entry after code 27 has code 29, so codes here are not a continuous sequence and a
        ' code should not be computed from a row's position.
        dRow = dtState.NewRow
        dRow(0) = ("KARNATAKA")
        dRow(1) = "STATE"
        dRow(2) = ("29")
        dRow(3) = ("KA")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("GOA")
        dRow(1) = "STATE"
        dRow(2) = ("30")
        dRow(3) = ("GA")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("LAKSHADWEEP")
        dRow(1) = "UT"
        dRow(2) = ("31")
        dRow(3) = ("LD")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("KERALA")
        dRow(1) = "STATE"
        dRow(2) = ("32")
        dRow(3) = ("KL")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("TAMIL NADU")
        dRow(1) = "STATE"
        dRow(2) = ("33")
        dRow(3) = ("TN")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("PUDUCHERRY")
        dRow(1) = "UT"
        dRow(2) = ("34")
        dRow(3) = ("PY")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("ANDAMAN AND NICOBAR ISLANDS")
        dRow(1) = "UT"
        dRow(2) = ("35")
        dRow(3) = ("AN")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("TELENGANA")
        dRow(1) = "STATE"
        dRow(2) = ("36")
        dRow(3) = ("TL")
        dtState.Rows.Add(dRow)

        dRow = dtState.NewRow
        dRow(0) = ("ANDHRA PRADESH")
        dRow(1) = "STATE"
        dRow(2) = ("37")
        dRow(3) = ("AP")
        dtState.Rows.Add(dRow)

        ' This catch-all entry is typed "STATE" and comes last, after all the numbered states and
        ' union territories.
        dRow = dtState.NewRow
        dRow(0) = ("OTHER TERRITORY")
        dRow(1) = "STATE"
        dRow(2) = ("98")
        dRow(3) = ("OT")
        dtState.Rows.Add(dRow)

    End Function

#End Region

End Class
