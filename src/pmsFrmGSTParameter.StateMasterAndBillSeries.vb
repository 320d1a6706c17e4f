' Builds and maintains a GST parameter form's state master, bill series and party account pickers,
' all read and written through OleDb against tables named in the SQL. StateMaster1 fills the
' form-level dtState with a fixed list of states, and btn5 compares it with the stored StateMaster
' rows loaded into dtStateMaster by BindStateMaster before rewriting the table. The bill series
' binders lock each series textbox whose series already exists, so btn6 inserts only the series
' still open for entry. The party binders load account lists into combo boxes, and MaxPCode sets
' the shared Pcode field to the next free party code.
Imports System.Data.OleDb

Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

#Region "StateMaster"
    ''' <summary>
    ''' Rebuilds dtState from scratch on every call with four string columns, then adds 35 rows
    ''' coded "01" through "35" in ascending order. Column names must match the ones btn5 reads by
    ''' name when it builds its inserts. The row order here becomes the insert order in StateMaster.
    ''' </summary>
    Private Function StateMaster1() As String
        dtState = New DataTable
        dtState.Columns.Add(New DataColumn("StateName", GetType(String)))
        dtState.Columns.Add(New DataColumn("StateType", GetType(String)))
        dtState.Columns.Add(New DataColumn("StateCode", GetType(String)))
        dtState.Columns.Add(New DataColumn("StateShortCode", GetType(String)))
        Dim drState As DataRow
        drState = dtState.NewRow
        drState(0) = "JAMMU AND KASHMIR"
        drState(1) = "STATE"
        drState(2) = "01"
        drState(3) = "JK"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "HIMACHAL PRADESH"
        drState(1) = "STATE"
        drState(2) = "02"
        drState(3) = "HP"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "PUNJAB"
        drState(1) = "STATE"
        drState(2) = "03"
        drState(3) = "PB"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "CHANDIGARH"
        drState(1) = "UT"
        drState(2) = "04"
        drState(3) = "CH"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "UTTARAKHAND"
        drState(1) = "STATE"
        drState(2) = "05"
        drState(3) = "UA"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "HARYANA"
        drState(1) = "STATE"
        drState(2) = "06"
        drState(3) = "HR"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "DELHI"
        drState(1) = "UT"
        drState(2) = "07"
        drState(3) = "DL"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "RAJASTHAN"
        drState(1) = "STATE"
        drState(2) = "08"
        drState(3) = "RJ"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "UTTAR PRADESH"
        drState(1) = "STATE"
        drState(2) = "09"
        drState(3) = "UP"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "BIHAR"
        drState(1) = "STATE"
        drState(2) = "10"
        drState(3) = "BR"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "SIKKIM"
        drState(1) = "STATE"
        drState(2) = "11"
        drState(3) = "SK"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "ARUNACHAL PRADESH"
        drState(1) = "STATE"
        drState(2) = "12"
        drState(3) = "AR"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "NAGALAND"
        drState(1) = "STATE"
        drState(2) = "13"
        drState(3) = "NL"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "MANIPUR"
        drState(1) = "STATE"
        drState(2) = "14"
        drState(3) = "MN"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "MIZORAM"
        drState(1) = "STATE"
        drState(2) = "15"
        drState(3) = "MZ"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "TRIPURA"
        drState(1) = "STATE"
        drState(2) = "16"
        drState(3) = "TR"
        dtState.Rows.Add(drState)

        drState = dtState.NewRow
        drState(0) = "MEGHALAYA"
        drState(1) = "STATE"
        drState(2) = "17"
        drState(3) = "ML"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "ASSAM"
        drState(1) = "STATE"
        drState(2) = "18"
        drState(3) = "AS"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "WEST BENGAL"
        drState(1) = "STATE"
        drState(2) = "19"
        drState(3) = "WB"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "JHARKHAND"
        drState(1) = "STATE"
        drState(2) = "20"
        drState(3) = "JH"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "ORISSA"
        drState(1) = "STATE"
        drState(2) = "21"
        drState(3) = "OR"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "CHHATTISGARH"
        drState(1) = "STATE"
        drState(2) = "22"
        drState(3) = "CG"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "MADHYA PRADESH"
        drState(1) = "STATE"
        drState(2) = "23"
        drState(3) = "MP"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "GUJARAT"
        drState(1) = "STATE"
        drState(2) = "24"
        drState(3) = "GJ"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "DAMAN AND DIU"
        drState(1) = "UT"
        drState(2) = "25"
        drState(3) = "DD"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "DADRA AND NAGAR HAVELI"
        drState(1) = "UT"
        drState(2) = "26"
        drState(3) = "DN"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "MAHARASHTRA"
        drState(1) = "STATE"
        drState(2) = "27"
        drState(3) = "MH"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "ANDHRA PRADESH"
        drState(1) = "STATE"
        drState(2) = "28"
        drState(3) = "AP"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "KARNATAKA"
        drState(1) = "STATE"
        drState(2) = "29"
        drState(3) = "KA"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "GOA"
        drState(1) = "STATE"
        drState(2) = "30"
        drState(3) = "GA"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "LAKSHADWEEP"
        drState(1) = "UT"
        drState(2) = "31"
        drState(3) = "LD"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "KERALA"
        drState(1) = "STATE"
        drState(2) = "32"
        drState(3) = "KL"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "TAMIL NADU"
        drState(1) = "STATE"
        drState(2) = "33"
        drState(3) = "TN"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "PUDUCHERRY"
        drState(1) = "UT"
        drState(2) = "34"
        drState(3) = "PY"

        dtState.Rows.Add(drState)
        drState = dtState.NewRow
        drState(0) = "ANDAMAN AND NICOBAR ISLANDS"
        drState(1) = "UT"
        drState(2) = "35"
        drState(3) = "AN"

        dtState.Rows.Add(drState)

    End Function
    ''' <summary>
    ''' Reloads the whole StateMaster table into the form-level dtStateMaster, whose row count btn5
    ''' compares against dtState. It then selects the company's state in cmbStateCode. The caller
    ''' owns the connection and must pass it already open.
    ''' </summary>
    Private Function BindStateMaster(ByVal asCon As OleDbConnection) As String
        dtStateMaster = New DataTable
        Dim st As String = ""
        st = "Select * from StateMaster"
        dtStateMaster = pmsFillTable(st, asCon)
        ' With no rows, the combo keeps its previous binding and txtStateNo is left unchanged.
        If dtStateMaster.Rows.Count > 0 Then
            txtStateNo.Text = dtStateMaster.Rows.Count.ToString
            ' The value member is the table's first column and the display member is its third, so
            ' the combo lists whatever StateMaster stores in those positions. Both members are set
            ' before DataSource, so the SelectedIndexChanged raised by binding already reads a
            ' configured value.
            cmbStateCode.ValueMember = dtStateMaster.Columns(0).ColumnName
            cmbStateCode.DisplayMember = dtStateMaster.Columns(2).ColumnName
            cmbStateCode.DataSource = dtStateMaster
        End If
        If dtStateMaster.Rows.Count > 0 Then
            ' The left join keeps the company row even when its state code has no match in
            ' StateMaster. Only the first company row is used below.
            st = "Select company.StateCode, statemaster.statename from [company] left join statemaster on company.statecode=statemaster.statecode"
            Dim dtStateCode As New DataTable
            dtStateCode = pmsFillTable(st, asCon)
            If dtStateCode.Rows.Count > 0 Then
                ' Setting Text picks the list item whose display text equals the stored code. An
                ' empty code leaves the combo on whatever item binding selected.
                If dtStateCode.Rows(0).Item("statecode").ToString <> "" Then
                    cmbStateCode.Text = dtStateCode.Rows(0).Item("statecode")
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Copies the selected row's value member into lblStateName. It fires on every selection
    ''' change, including the one raised when the combo is bound.
    ''' </summary>
    Private Sub cmbStateCode_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbStateCode.SelectedIndexChanged
        lblStateName.Text = cmbStateCode.SelectedValue.ToString
    End Sub

    ''' <summary>
    ''' The outcome depends on two row counts. When dtStateMaster and dtState hold equal numbers of
    ''' rows, the user is told the table is already updated, and it is still rewritten. When
    ''' StateMaster holds fewer rows, it is rewritten and a success message follows. When
    ''' StateMaster holds more rows than dtState, nothing is done.
    ''' </summary>
    Private Sub btn5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn5.Click
        StateMaster()
        Dim cmd

        If dtStateMaster.Rows.Count = dtState.Rows.Count Then
            MsgBox("State Master is already updated...")
            Dim st As String = ""
            Dim asCon As OleDbConnection
            asCon = New OleDbConnection
            Try
            pmsOpenConnection(asCon)
            ' Clearing the table first means the loop below leaves exactly one row per dtState row
            ' rather than adding to existing ones.
            st = "Delete From StateMaster"
            cmd = New OleDbCommand
            cmd = New OleDbCommand(st, asCon)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            ' Each row is a separate command on the same open connection, built by concatenating
            ' the four column values into the SQL text.
            For i As Integer = 0 To dtState.Rows.Count - 1
                st = "Insert into StateMaster (StateName,StateType,StateCode,StateShortCode)values('" & dtState.Rows(i).Item("StateName").ToString & "','" & dtState.Rows(i).Item("StateType").ToString & "','" & dtState.Rows(i).Item("StateCode").ToString & "','" & dtState.Rows(i).Item("StateShortCode").ToString & "')"
                cmd = New OleDbCommand
                cmd = New OleDbCommand(st, asCon)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Next
            ' Rebinding while the connection is still open refreshes dtStateMaster, txtStateNo and
            ' the combo from the rewritten table. The Finally block closes the connection only
            ' after this.
            BindStateMaster(asCon)
            Finally
                asCon.Close()
                asCon.Dispose()
            End Try
        ElseIf dtStateMaster.Rows.Count < dtState.Rows.Count Then
            '***********************************State Master*******************************
            Dim st As String = ""
            Dim asCon As OleDbConnection
            asCon = New OleDbConnection
            Try
            pmsOpenConnection(asCon)
            ' Same delete-then-insert sequence as the equal-count branch. Only the message order
            ' differs: here the success message is shown after the inserts finish.
            st = "Delete From StateMaster"
            cmd = New OleDbCommand
            cmd = New OleDbCommand(st, asCon)
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            For i As Integer = 0 To dtState.Rows.Count - 1
                st = "Insert into StateMaster (StateName,StateType,StateCode,StateShortCode)values('" & dtState.Rows(i).Item("StateName").ToString & "','" & dtState.Rows(i).Item("StateType").ToString & "','" & dtState.Rows(i).Item("StateCode").ToString & "','" & dtState.Rows(i).Item("StateShortCode").ToString & "')"
                cmd = New OleDbCommand
                cmd = New OleDbCommand(st, asCon)
                cmd.ExecuteNonQuery()
                cmd.Dispose()
            Next
            MsgBox("State Master is updated...")
            BindStateMaster(asCon)
            Finally
                asCon.Close()
                asCon.Dispose()
            End Try
        End If
    End Sub
#End Region

#Region "Bind Bill Series"
    ''' <summary>
    ''' Looks up the series tagged SALEGST-LOCAL. If one exists, its name is shown and the textbox
    ''' is locked. Otherwise the textbox is left editable so btn6 can create it. When several rows
    ''' match, only the first name is shown.
    ''' </summary>
    Private Function BindBillSeriesLocal(ByVal asCon As OleDbConnection) As String
        Dim st As String = ""
        Dim dtBillSeries As New DataTable
        st = "Select * from BillSeries where PrintRecordNameWin='SALEGST-LOCAL'"
        dtBillSeries = pmsFillTable(st, asCon)
        If dtBillSeries.Rows.Count > 0 Then
            txtBillSeriesLocal.Enabled = False
            txtBillSeriesLocal.Text = dtBillSeries.Rows(0).Item("SeriesName")
        Else
            txtBillSeriesLocal.Enabled = True
        End If
    End Function

    ''' <summary>
    ''' Same lookup-and-lock rule as the local series, for rows tagged SALEGST-I, driving
    ''' txtBillSeriesI.
    ''' </summary>
    Private Function BindBillSeriesI(ByVal asCon As OleDbConnection) As String
        Dim st As String = ""
        Dim dtBillSeries As New DataTable
        st = "Select * from BillSeries where PrintRecordNameWin='SALEGST-I'"
        dtBillSeries = pmsFillTable(st, asCon)
        If dtBillSeries.Rows.Count > 0 Then
            txtBillSeriesI.Enabled = False
            txtBillSeriesI.Text = dtBillSeries.Rows(0).Item("SeriesName")
        Else
            txtBillSeriesI.Enabled = True
        End If
    End Function
    ''' <summary>
    ''' Same lookup-and-lock rule, for rows tagged SALEGST-B, driving txtBillSeriesB.
    ''' </summary>
    Private Function BindBillSeriesB(ByVal asCon As OleDbConnection) As String
        Dim st As String = ""
        Dim dtBillSeries As New DataTable
        st = "Select * from BillSeries where PrintRecordNameWin='SALEGST-B'"
        dtBillSeries = pmsFillTable(st, asCon)
        If dtBillSeries.Rows.Count > 0 Then
            txtBillSeriesB.Enabled = False
            txtBillSeriesB.Text = dtBillSeries.Rows(0).Item("SeriesName")
        Else
            txtBillSeriesB.Enabled = True
        End If
    End Function
    ''' <summary>
    ''' Refreshes all three series textboxes on one caller-supplied open connection. btn6 calls it
    ''' after inserting, so a newly created series becomes locked.
    ''' </summary>
    Private Function BindBillSeries(ByVal asCon As OleDbConnection) As String
        BindBillSeriesLocal(asCon)
        BindBillSeriesI(asCon)
        BindBillSeriesB(asCon)
    End Function
#End Region

    ''' <summary>
    ''' Inserts a BillSeries row for each series textbox that is both enabled and non-empty. A
    ''' series already found by the binders is disabled and therefore never inserted twice from this
    ''' button.
    ''' </summary>
    Private Sub btn6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn6.Click
        Dim cmd
        Dim st As String = ""
        Dim asCon As OleDbConnection
        asCon = New OleDbConnection
        Try
        pmsOpenConnection(asCon)

        If txtBillSeriesLocal.Enabled AndAlso txtBillSeriesLocal.Text <> "" Then
            ' OleDb binds the ? placeholders by position, not by name, so the parameters must be
            ' added in the same order as the placeholders appear. The two record-name tags are
            ' fixed per series kind.
            st = "Insert into BillSeries (SeriesName,PrintRecordNameWin,PrintRecordName,SeriesSize)values(?,'SALEGST-LOCAL','DF10-LOCAL',?)"
            cmd = New OleDbCommand
            cmd = New OleDbCommand(st, asCon)
            cmd.Parameters.AddWithValue("@SeriesName", txtBillSeriesLocal.Text)
            ' SeriesSize is the typed name's length sent as a string. For example, "GST/" gives
            ' "4".
            cmd.Parameters.AddWithValue("@SeriesSize", CStr(txtBillSeriesLocal.Text.Length))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        End If
        If txtBillSeriesI.Enabled AndAlso txtBillSeriesI.Text <> "" Then
            st = "Insert into BillSeries (SeriesName,PrintRecordNameWin,PrintRecordName,SeriesSize)values(?,'SALEGST-I','DF10-I',?)"
            cmd = New OleDbCommand
            cmd = New OleDbCommand(st, asCon)
            cmd.Parameters.AddWithValue("@SeriesName", txtBillSeriesI.Text)
            cmd.Parameters.AddWithValue("@SeriesSize", CStr(txtBillSeriesI.Text.Length))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        End If
        If txtBillSeriesB.Enabled AndAlso txtBillSeriesB.Text <> "" Then
            st = "Insert into BillSeries (SeriesName,PrintRecordNameWin,PrintRecordName,SeriesSize)values(?,'SALEGST-B','DF10-B',?)"
            cmd = New OleDbCommand
            cmd = New OleDbCommand(st, asCon)
            cmd.Parameters.AddWithValue("@SeriesName", txtBillSeriesB.Text)
            cmd.Parameters.AddWithValue("@SeriesSize", CStr(txtBillSeriesB.Text.Length))
            cmd.ExecuteNonQuery()
            cmd.Dispose()
        End If
        ' Rebinding after the inserts disables every textbox whose series now exists.
        BindBillSeries(asCon)
        Finally
            asCon.Close()
            asCon.Dispose()
        End Try


    End Sub

#Region "Bind Party Account Type Five (Fine and Fee Accounts)"
    ''' <summary>
    ''' Fills four combo boxes from the same query but with four separate DataTables. Binding one
    ''' table to several combos would share a single currency manager, so their selections would
    ''' move together.
    ''' </summary>
    Private Function BindPartyAccountType5(ByVal asCon As OleDbConnection) As String
        Dim dtFee As New DataTable
        Dim dtFine As New DataTable
        Dim dt As New DataTable
        Dim dtType5 As New DataTable

        Dim st As String = ""
        ' The first half of the UNION yields one blank row with code 0, and UNION removes
        ' duplicate rows. Ordering by name puts the blank entry first. If Party has no rows at
        ' all, even the blank row is absent, the count checks below fail, and the combos keep
        ' their old binding.
        st = "select '' as pname,0 as pcode from Party union Select pname,pcode from Party where accounttype=5 order by pname asc"

        dtFee = pmsFillTable(st, asCon)
        dtFine = pmsFillTable(st, asCon)
        dt = pmsFillTable(st, asCon)
        dtType5 = pmsFillTable(st, asCon)

        If dtFee.Rows.Count > 0 Then
            ' Here DataSource is assigned before the members, unlike cmbStateCode. Column 1 is the
            ' code and column 0 is the name, following the select list order.
            cmbInterst.DataSource = dtFee
            cmbInterst.ValueMember = dtFee.Columns(1).ColumnName
            cmbInterst.DisplayMember = dtFee.Columns(0).ColumnName

        End If
        If dtFine.Rows.Count > 0 Then
            cmbPenalty.DataSource = dtFine
            cmbPenalty.ValueMember = dtFine.Columns(1).ColumnName
            cmbPenalty.DisplayMember = dtFine.Columns(0).ColumnName
        End If
        If dt.Rows.Count > 0 Then
            cmbFee.DataSource = dt
            cmbFee.ValueMember = dt.Columns(1).ColumnName
            cmbFee.DisplayMember = dt.Columns(0).ColumnName
        End If
        If dtType5.Rows.Count > 0 Then
            cmbOther.DataSource = dtType5
            cmbOther.ValueMember = dtType5.Columns(1).ColumnName
            cmbOther.DisplayMember = dtType5.Columns(0).ColumnName
        End If
    End Function
#End Region

#Region "Bind Party Account Type16 (Electronic Cash Ledger)"

    ''' <summary>
    ''' Loads the blank entry plus accounts of type 16 into cmbElcashLedger, using the same UNION
    ''' pattern and empty-table rule as the type 5 lists.
    ''' </summary>
    Private Function BindPartyAccountType16(ByVal asCon As OleDbConnection) As String
        Dim dtLedger As New DataTable
        Dim st As String = ""
        st = "select ''as pname,0 as pcode from Party union Select pname,pcode from Party where accounttype=16 order by pname asc"
        dtLedger = pmsFillTable(st, asCon)
        If dtLedger.Rows.Count > 0 Then
            cmbElcashLedger.ValueMember = dtLedger.Columns(1).ColumnName
            cmbElcashLedger.DisplayMember = dtLedger.Columns(0).ColumnName
            cmbElcashLedger.DataSource = dtLedger
        End If
    End Function
#End Region

    ''' <summary>
    ''' Runs the two account-type binders on the caller's open connection, then calls
    ''' BindPartyAccount and CheckPartyTransaction, which take no connection.
    ''' </summary>
    Private Function BindParty(ByVal asCon As OleDbConnection) As String

        BindPartyAccountType5(asCon)
        BindPartyAccountType16(asCon)
        BindPartyAccount()
        CheckPartyTransaction()
    End Function

    ''' <summary>
    ''' Opens and closes its own connection rather than taking one. Its result is stored in the
    ''' Pcode field, not returned.
    ''' </summary>
    Private Function MaxPCode() As String
        Dim dtName As New DataTable
        Dim st As String = ""

        Dim asCon As OleDbConnection
        asCon = New OleDbConnection
        Try
        pmsOpenConnection(asCon)

        ' MAX over an empty Party table returns a single row holding DBNull. The check below then
        ' leaves Pcode at 0, so the next code becomes 1.
        st = "Select max(pcode) from Party"
        dtName = pmsFillTable(st, asCon)
        Pcode = 0
        If dtName.Rows.Count > 0 Then
            If Not IsDBNull(dtName.Rows(0).Item(0)) Then Pcode = dtName.Rows(0).Item(0)
        End If
        If IsDBNull(Pcode) = True Then Pcode = 0
        ' The next party code is one past the highest stored code. For example, a maximum of 57
        ' yields 58.
        Pcode = Pcode + 1
        Finally
            asCon.Close()
            asCon.Dispose()
        End Try
    End Function

End Class
