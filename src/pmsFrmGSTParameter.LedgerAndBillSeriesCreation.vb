' Manages the GST parameter form's account combos and its sale bill series. BindPartyAccount loads
' five saved account codes from parameter2 into the combos. CheckPartyTransaction then locks each
' combo whose saved account already appears in the journal, voucher or money detail tables. Every
' selection change runs PartyAccountDuplicate, which warns when two combos show the same text.
' btnCreateBillSeries_Click validates up to three series names, refuses once any sale exists, and
' calls asCheckPreviousSeries and then asCheckAndMakeNewBillSeries on one shared connection to
' insert rows into billseries.
Imports System.Data.OleDb
Partial Public Class pmsFrmGSTParameter
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs five lookups against parameter2, one per fixed fieldname1 key, and takes fieldvalue1
    ''' from the first matching row. When a key has no row, its combo keeps whatever selection it
    ''' already had, so this only ever sets selections and never clears them.
    ''' </summary>
    Private Function BindPartyAccount() As String
        Dim dtParameter2 As New DataTable
        Dim dtInterstAccount As New DataTable
        Dim dtPenaltyAccount As New DataTable
        Dim dtFeeAccount As New DataTable
        Dim dtOtherAccount As New DataTable

        Dim sqlStr As String = ""

        Dim Con As New OleDb.OleDbConnection
        ' One connection is opened here and reused by all five queries below.
        pmsOpenConnection(Con)

        '------------------------------FILL GST INTEREST LIABILITY A/C, PENALTY A/C, FEE A/C, OTHER A/C
        sqlStr = "Select fieldvalue1 from parameter2 where fieldname1='GST_ELCASHLEDGER_AC'"
        ' If parameter2 holds several rows for the same key, only Rows(0) is used and the rest are
        ' ignored.
        dtParameter2 = pmsFillTable(sqlStr, Con)
        If dtParameter2.Rows.Count > 0 Then
            ' Each account is set as a number through Val: the combos' values are numbers.
            cmbElcashLedger.SelectedValue = Val(dtParameter2.Rows(0)("fieldvalue1"))
        End If

        sqlStr = "Select fieldvalue1 from parameter2 where fieldname1='GST_INTEREST_AC_LIABILITY'"
        dtInterstAccount = pmsFillTable(sqlStr, Con)
        If dtInterstAccount.Rows.Count > 0 Then
            ' Val reads leading digits, so a stored "45" selects the item whose value is 45. Text
            ' with no leading digits yields 0.
            cmbInterst.SelectedValue = Val(dtInterstAccount.Rows(0)("fieldvalue1"))

        End If

        sqlStr = "Select fieldvalue1 from parameter2 where fieldname1='GST_PENALTY_AC_LIABILITY'"
        dtPenaltyAccount = pmsFillTable(sqlStr, Con)
        If dtPenaltyAccount.Rows.Count > 0 Then
            cmbPenalty.SelectedValue = Val(dtPenaltyAccount.Rows(0)("fieldvalue1"))

        End If

        sqlStr = "Select fieldvalue1 from parameter2 where fieldname1='GST_FEE_AC_LIABILITY'"
        dtFeeAccount = pmsFillTable(sqlStr, Con)
        If dtFeeAccount.Rows.Count > 0 Then
            cmbFee.SelectedValue = Val(dtFeeAccount.Rows(0)("fieldvalue1"))

        End If

        sqlStr = "Select fieldvalue1 from parameter2 where fieldname1='GST_OTHERS_AC_LIABILITY'"
        dtOtherAccount = pmsFillTable(sqlStr, Con)
        If dtOtherAccount.Rows.Count > 0 Then
            ' The Other account goes through a string first, but Val gives the same number it
            ' would give for the raw field.
            Dim tmpText As String = dtOtherAccount.Rows(0)("fieldvalue1").ToString()

            cmbOther.SelectedValue = Val(tmpText)
        End If


    End Function

    ''' <summary>
    ''' Decides which account combos stay editable. A combo is disabled once its saved account code
    ''' matches any party code already used in a detail table. Each of the five accounts has its own
    ''' 0/1 flag. After a hit, the flag is set and later party codes skip that account's query. A
    ''' miss only re-enables the combo while it has not yet been flagged. For example, with party
    ''' codes 10 then 20 and the interest account stored as 20: at code 10 cmbInterst is enabled,
    ''' and at code 20 it is disabled and stays disabled.
    ''' </summary>
    Private Function CheckPartyTransaction() As String
        Dim dtchkParty As New DataTable

        Dim sqlStr As String = ""

        Dim tmpElcash As Integer

        Dim tmpInterst As Integer
        Dim tmpPenalty As Integer
        Dim tmpFee As Integer
        Dim tmpOther As Integer

        Dim Con As New OleDb.OleDbConnection
        pmsOpenConnection(Con)
        'START---------------CHECK CURRENT GST DUE PARTY IS USE DIFFERENT PARTY-----------------------
        sqlStr = "select DISTINCT pcode from journaldetail union All SELECT DISTINCT PCODE FROM Mjournaldetail union " & _
                "All SELECT DISTINCT PCODE FROM voucherdetail union All SELECT DISTINCT PCODE FROM moneydetail "
        ' DISTINCT removes duplicates only within each of the four tables, because UNION ALL keeps
        ' repeats across them. A code used in two tables is therefore checked twice, which costs
        ' extra queries but does not change the result.
        dtchkParty = pmsFillTable(sqlStr, Con)
        ' When no detail table has any party code, no combo's Enabled state is touched.
        If dtchkParty.Rows.Count > 0 Then
            ' The flags start at 0 so that every account is queried for the first party code.
            tmpElcash = 0
            tmpInterst = 0
            tmpPenalty = 0
            tmpFee = 0
            tmpOther = 0
            For i = 0 To dtchkParty.Rows.Count - 1

                If tmpElcash = 0 Then
                    ' Each row can issue up to five parameter2 queries, one for each account not
                    ' yet flagged.
                    Dim sql As String = "Select fieldname1,fieldvalue1 from parameter2 where fieldvalue1=" & _
                            dtchkParty.Rows(i)("pcode").ToString() & " and fieldname1='GST_ELCASHLEDGER_AC'"
                    Dim dtInterestParty2 As DataTable = pmsFillTable(sql, Con)
                    If dtInterestParty2.Rows.Count > 0 Then
                        cmbElcashLedger.Enabled = False
                        tmpElcash = 1
                    Else
                        cmbElcashLedger.Enabled = True
                    End If
                End If


                If tmpInterst = 0 Then
                    Dim sql As String = "Select fieldname1,fieldvalue1 from parameter2 where fieldvalue1=" & _
                            dtchkParty.Rows(i)("pcode").ToString() & " and fieldname1='GST_INTEREST_AC_LIABILITY'"
                    Dim dtInterestParty2 As DataTable = pmsFillTable(sql, Con)
                    If dtInterestParty2.Rows.Count > 0 Then
                        cmbInterst.Enabled = False
                        tmpInterst = 1
                    Else
                        cmbInterst.Enabled = True
                    End If
                End If

                If tmpPenalty = 0 Then
                    Dim sql As String = "Select fieldname1,fieldvalue1 from parameter2 where fieldvalue1=" &
                            dtchkParty.Rows(i)("pcode").ToString() & " and fieldname1='GST_PENALTY_AC_LIABILITY'"
                    Dim dtPenaltyParty2 As DataTable = pmsFillTable(sql, Con)
                    If dtPenaltyParty2.Rows.Count > 0 Then
                        cmbPenalty.Enabled = False
                        tmpPenalty = 1
                    Else
                        cmbPenalty.Enabled = True
                    End If
                End If

                If tmpFee = 0 Then
                    Dim sql As String = "Select fieldname1,fieldvalue1 from parameter2 where fieldvalue1=" &
                        dtchkParty.Rows(i)("pcode").ToString() & " and fieldname1='GST_FEE_AC_LIABILITY'"
                    Dim dtFeeParty2 As DataTable = pmsFillTable(sql, Con)
                    If dtFeeParty2.Rows.Count > 0 Then
                        cmbFee.Enabled = False
                        tmpFee = 1
                    Else
                        cmbFee.Enabled = True
                    End If
                End If

                If tmpOther = 0 Then
                    Dim sql As String = "Select fieldname1,fieldvalue1 from parameter2 where fieldvalue1=" &
                        dtchkParty.Rows(i)("pcode").ToString() & " and fieldname1='GST_OTHERS_AC_LIABILITY'"
                    Dim dtOtherParty2 As DataTable = pmsFillTable(sql, Con)
                    If dtOtherParty2.Rows.Count > 0 Then
                        cmbOther.Enabled = False
                        tmpOther = 1
                    Else
                        cmbOther.Enabled = True
                    End If
                End If

            Next
        End If

    End Function



    ''' <summary>
    ''' The Other combo's text and value are captured before the save path runs, so the combo can be
    ''' restored once CheckExitsParty and BindParty have run.
    ''' </summary>
    Private Sub btn7_Click(sender As Object, e As EventArgs) Handles btn7.Click
        Dim xTextValue As String = cmbOther.Text
        Dim cTextV As Object = cmbOther.SelectedValue

        Dim sqlStr As String = ""

        Dim Con As New OleDb.OleDbConnection
        pmsOpenConnection(Con)

        Dim ans As Integer
        ans = MessageBox.Show("Do You Want To Save Records?", "Alert message", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        ' MessageBox.Show returns a DialogResult, and its Yes value equals vbYes. Any other answer
        ' leaves everything untouched.
        If ans = vbYes Then
            CheckExitsParty()
            BindParty(Con)

            ' Nothing is restored when the combo was blank. When no item was selected, the typed
            ' text is put back. Otherwise the previous item is reselected by value.
            If xTextValue <> "" Then
                If cTextV = Nothing Then
                    cmbOther.Text = xTextValue
                Else
                    cmbOther.SelectedValue = cTextV
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Compares the displayed Text of the five account combos pair by pair, in the order Elcash,
    ''' Interest, Penalty, Fee, Other. The first equal pair shows one message, sets v to 0, focuses
    ''' the combo being checked and exits, so a call shows at most one message. A blank combo is
    ''' never the left side of a comparison, and a blank right side cannot equal a non-blank left
    ''' side, so two blank combos never count as duplicates. Example: if Interest and Fee both show
    ''' the same account and Elcash differs, the check at the Interest-versus-Fee test fires and
    ''' focus goes to cmbInterst.
    ''' </summary>
    Private Function PartyAccountDuplicate() As String
        'START---------DUPLICATE ELCASH LEDGER-------------------------

        If cmbElcashLedger.Text <> "" Then
            If cmbElcashLedger.Text = cmbInterst.Text Then
                MsgBox("Duplicate Electronic Cash Ledger Account With GST Interest Account")
                v = 0
                cmbElcashLedger.Focus()
                Exit Function
            End If

            If cmbElcashLedger.Text = cmbPenalty.Text Then
                MsgBox("Duplicate Electronic Cash Ledger Account With GST Penalty  Account")
                v = 0
                cmbElcashLedger.Focus()
                Exit Function
            End If

            If cmbElcashLedger.Text = cmbFee.Text Then
                MsgBox("Duplicate Electronic Cash Ledger Account With GST Fee Account")
                v = 0
                cmbElcashLedger.Focus()
                Exit Function
            End If

            If cmbElcashLedger.Text = cmbOther.Text Then
                MsgBox("Duplicate Electronic Cash Ledger Account With GST Other Account")
                v = 0
                cmbElcashLedger.Focus()
                Exit Function
            End If
        End If
        'END--------------------------------------------------------------------------------------------


        'START---------DUPLICATE INTEREST ACCOUNT-------------------------
        If cmbInterst.Text <> "" Then
            If cmbInterst.Text = cmbElcashLedger.Text Then
                MsgBox("Duplicate GST Interest Account With Electronic Cash Ledger Account ")
                v = 0
                cmbInterst.Focus()
                Exit Function
            End If

            If cmbInterst.Text = cmbPenalty.Text Then
                MsgBox("Duplicate GST Interest Account Account With GST Penalty  Account")
                v = 0
                cmbInterst.Focus()
                Exit Function
            End If

            If cmbInterst.Text = cmbFee.Text Then
                MsgBox("Duplicate GST Interest Account Account With GST Fee Account")
                v = 0
                cmbInterst.Focus()
                Exit Function
            End If

            If cmbInterst.Text = cmbOther.Text Then
                MsgBox("Duplicate GST Interest Account Account With GST Other Account")
                v = 0
                cmbInterst.Focus()
                Exit Function
            End If
        End If
        'END---------DUPLICATE INTEREST ACCOUNT-------------------------

        'START--------------DUPLICATE PENALTY ACCOUNT----------------------------
        If cmbPenalty.Text <> "" Then
            If cmbPenalty.Text = cmbElcashLedger.Text Then
                MsgBox("Duplicate GST Penalty  Account With Electronic Cash Ledger Account ")
                v = 0
                cmbPenalty.Focus()
                Exit Function
            End If
            If cmbPenalty.Text = cmbInterst.Text Then
                MsgBox("Duplicate GST Penalty Account With GST Interest Account")
                v = 0
                cmbPenalty.Focus()
                Exit Function
            End If
            If cmbPenalty.Text = cmbFee.Text Then
                MsgBox("Duplicate GST Penalty Account With GST Fee Account")
                v = 0
                cmbPenalty.Focus()
                Exit Function
            End If
            If cmbPenalty.Text = cmbOther.Text Then
                MsgBox("Duplicate GST Penalty Account With GST Other Account")
                v = 0
                cmbPenalty.Focus()
                Exit Function
            End If
        End If
        'END--------------DUPLICATE PENALTY ACCOUNT----------------------------

        'START---------DUPLICATE FEE ACCOUNT-------------------------
        If cmbFee.Text <> "" Then
            If cmbFee.Text = cmbElcashLedger.Text Then
                MsgBox("Duplicate GST Fee Account With Electronic Cash Ledger Account ")
                v = 0
                cmbFee.Focus()
                Exit Function
            End If
            If cmbFee.Text = cmbInterst.Text Then
                MsgBox("Duplicate GST Fee Account With GST Interest Account")
                v = 0
                cmbFee.Focus()
                Exit Function
            End If
            If cmbFee.Text = cmbPenalty.Text Then
                MsgBox("Duplicate GST Fee Account With GST Penalty Account")
                v = 0
                cmbFee.Focus()
                Exit Function
            End If
            If cmbFee.Text = cmbOther.Text Then
                MsgBox("Duplicate GST Fee Account With GST Other Account")
                v = 0
                cmbFee.Focus()
                Exit Function
            End If
        End If
        'END---------DUPLICATE FEE ACCOUNT-------------------------

        'START---------DUPLICATE OTHER ACCOUNT-------------------------
        If cmbOther.Text <> "" Then
            If cmbOther.Text = cmbElcashLedger.Text Then
                MsgBox("Duplicate GST Other Account With Electronic Cash Ledger Account ")
                v = 0
                cmbOther.Focus()
                Exit Function
            ElseIf cmbOther.Text = cmbInterst.Text Then
                MsgBox("Duplicate GST Other Account With GST Interest Account")
                v = 0
                cmbOther.Focus()
                Exit Function
            ElseIf cmbOther.Text = cmbPenalty.Text Then
                MsgBox("Duplicate GST Other Account With GST Penalty Account")
                v = 0
                cmbOther.Focus()
                Exit Function
            ElseIf cmbOther.Text = cmbFee.Text Then
                MsgBox("Duplicate GST Other Account With GST Fee Account")
                v = 0
                cmbOther.Focus()
                Exit Function
            End If
        End If
        'END---------DUPLICATE OTHER ACCOUNT-------------------------
    End Function

    ''' <summary>
    ''' The check runs on every index change, including changes made in code. Setting SelectedValue
    ''' in BindPartyAccount can therefore show a duplicate message while saved accounts load.
    ''' </summary>
    Private Sub cmbElcashLedger_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbElcashLedger.SelectedIndexChanged
        PartyAccountDuplicate()
    End Sub

    Private Sub cmbInterst_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbInterst.SelectedIndexChanged
        PartyAccountDuplicate()
    End Sub

    Private Sub cmbPenalty_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPenalty.SelectedIndexChanged
        PartyAccountDuplicate()
    End Sub

    Private Sub cmbFee_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFee.SelectedIndexChanged
        PartyAccountDuplicate()
    End Sub

    Private Sub cmbOther_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOther.SelectedIndexChanged
        PartyAccountDuplicate()
    End Sub

    ''' <summary>
    ''' A single handler serves seven panels. sender is used late-bound, and its BackColor turns
    ''' Snow on enter and back to White on leave.
    ''' </summary>
    Private Sub Panel8_MouseEnter(sender As Object, e As EventArgs) Handles Panel8.MouseEnter, Panel7.MouseEnter, Panel6.MouseEnter, Panel5.MouseEnter, Panel3.MouseEnter, Panel9.MouseEnter, Panel2.MouseEnter
        sender.BackColor = Color.Snow
    End Sub

    Private Sub Panel8_MouseHover(sender As Object, e As EventArgs) Handles Panel8.MouseHover

    End Sub

    Private Sub Panel8_MouseLeave(sender As Object, e As EventArgs) Handles Panel8.MouseLeave, Panel7.MouseLeave, Panel6.MouseLeave, Panel5.MouseLeave, Panel3.MouseLeave, Panel9.MouseLeave, Panel2.MouseLeave
        sender.BackColor = Color.White

    End Sub

    Private Sub Panel8_Paint(sender As Object, e As PaintEventArgs) Handles Panel8.Paint

    End Sub

    ''' <summary>
    ''' Runs in this order: confirm, check names, refuse if any sale exists, handle other existing
    ''' series, insert up to three series, then report. Each early exit leaves billseries unchanged.
    ''' </summary>
    Private Sub btnCreateBillSeries_Click(sender As Object, e As EventArgs) Handles btnCreateBillSeries.Click
        Dim msg As String = ""
        Dim cnt As MsgBoxResult

        msg = "Do You Want To Create Bill Series?"
        ' vbDefaultButton2 makes No the default answer.
        cnt = MsgBox(msg, MsgBoxStyle.Question + vbYesNo + vbDefaultButton2, ttL)
        If cnt = MsgBoxResult.No Then Exit Sub

        Dim LocalSerName As String = ""
        Dim InterSerName As String = ""
        Dim BothSerName As String = ""

        LocalSerName = txtBillSeriesLocal.Text.Trim
        InterSerName = txtBillSeriesI.Text.Trim
        BothSerName = txtBillSeriesB.Text.Trim

        Dim MatchSeri As Boolean
        MatchSeri = True

        ' At least one of the three boxes must be filled. Names are trimmed before every check
        ' below.
        If LocalSerName = "" And InterSerName = "" And BothSerName = "" Then
            MsgBox("Please Enter Atleast One Bill Series.", MsgBoxStyle.Information, ttL)
            Exit Sub
        End If

        ' All non-blank names must have the same length. Example: "AB" and "CD" with the Both box
        ' blank passes, while "AB" with a Both name of "XYZ" jumps to FinishSeri with MatchSeri
        ' False.
        If Not LocalSerName = "" Then
            If Not InterSerName = "" And Not LocalSerName.Length = InterSerName.Length Then
                MatchSeri = False
                GoTo FinishSeri
            End If

            If Not BothSerName = "" And Not LocalSerName.Length = BothSerName.Length Then
                MatchSeri = False
                GoTo FinishSeri
            End If
        End If


        If Not InterSerName = "" Then
            If Not LocalSerName = "" And Not LocalSerName.Length = InterSerName.Length Then
                MatchSeri = False
                GoTo FinishSeri
            End If

            If Not BothSerName = "" And Not InterSerName.Length = BothSerName.Length Then
                MatchSeri = False
                GoTo FinishSeri
            End If
        End If

        ' This block also leaves MatchSeri False on any length mismatch. It has no GoTo because
        ' FinishSeri follows directly.
        If Not BothSerName = "" Then
            If Not LocalSerName = "" And Not LocalSerName.Length = BothSerName.Length Then
                MatchSeri = False
            Else
                If Not InterSerName = "" And Not InterSerName.Length = BothSerName.Length Then
                    MatchSeri = False
                End If
            End If
        End If
FinishSeri:
        ' MatchSeri is still True when this test passes, so the uniqueness checks below start from
        ' True.
        If MatchSeri = False Then
            MsgBox("Please Check Bill Series. Bill Series Size Must No Be Mismatched.", MsgBoxStyle.Information, ttL)
            Exit Sub
        End If


        ' Non-blank names must also be distinct from one another. For example, Local "AB" and Both
        ' "AB" fail even though their lengths match.
        If Not LocalSerName = "" Then
            If Not InterSerName = "" And InterSerName = LocalSerName Then
                MatchSeri = False
            End If

            If Not BothSerName = "" And BothSerName = LocalSerName Then
                MatchSeri = False
            End If
        End If

        If Not InterSerName = "" Then
            If Not LocalSerName = "" And InterSerName = LocalSerName Then
                MatchSeri = False
            End If
            If Not BothSerName = "" And BothSerName = InterSerName Then
                MatchSeri = False
            End If
        End If

        If Not BothSerName = "" Then
            If Not LocalSerName = "" And BothSerName = LocalSerName Then
                MatchSeri = False
            End If
            If Not InterSerName = "" And BothSerName = InterSerName Then
                MatchSeri = False
            End If
        End If

        If MatchSeri = False Then
            MsgBox("Please Check Bill Series Name. Bill Series Name Must Be Unique.", MsgBoxStyle.Information, ttL)
            Exit Sub
        End If

        Dim Con As New OleDb.OleDbConnection
        pmsOpenConnection(Con)

        'CHECK INVOICE IMPOSSIBLE
        Dim sqlstr As String = ""
        ' Any row at all in sale blocks creation, whatever its series.
        sqlstr = "Select count(*) as tot from sale"
        Dim dtchk As New DataTable
        dtchk = pmsFillTable(sqlstr, Con)
        Dim tmpCntSale As Integer = 0
        If dtchk.Rows.Count > 0 Then
            ' A NULL count is treated as 0.
            tmpCntSale = IIf(IsDBNull(dtchk.Rows(0)("tot")) = True, 0, dtchk.Rows(0)("tot"))
        End If
        If tmpCntSale > 0 Then
            MsgBox("Can Not Create Bill Series. Sale Invoice Exists.", MsgBoxStyle.Information, "PMS GST Parameter")
            ' The connection is closed before each early exit that follows its opening.
            Con.Close()
            Exit Sub
        End If
        'END----------CHECK INVOICE IMPOSSIBLE----------------------------------------------------

        ' This runs after the sale count check, so billseries is emptied only when creation goes
        ' on. A Yes answer empties it, including any targeted names. A No answer keeps the other
        ' series and carries on.
        If asCheckPreviousSeries(Con) = False Then
            ' Yes deletes every billseries row before inserting. No keeps the existing rows and
            ' adds the new names alongside them. Cancel, the default button, stops without
            ' changes.
            msg = "Bill Series Exists Other Than Targeted Bill Series." & vbCrLf &
         "1. Press/Click YES To Delete And Create Targeted/Current Bill Series." & vbCrLf &
         "2. Press/Click NO To Make Another Bill Series." & vbCrLf &
         "3. Press/Click CANCEL To Discard Bill Series Creation."

            cnt = MsgBox(msg, MsgBoxStyle.Critical + MsgBoxStyle.YesNoCancel + MsgBoxStyle.DefaultButton3, ttL)

            If cnt = MsgBoxResult.Cancel Then
                Con.Close()
                Exit Sub
            End If
            If cnt = MsgBoxResult.Yes Then
                msg = "Delete from billseries"
                pmsRunQuery(msg, Con)
            End If
        End If

        Dim isSeriesCreated As Boolean = False
        Dim CreatedSerName As String = ""
        Dim FailedSerName As String = ""

        ' The Local and Inter series are created with invoicetype 1 and the Both series with
        ' invoicetype 2. Each call sees the rows inserted by the previous calls on the same
        ' connection. A blank box returns False and follows the failed branch.
        isSeriesCreated = asCheckAndMakeNewBillSeries(txtBillSeriesLocal.Text.Trim, 1, Con)
        If isSeriesCreated Then
            If CreatedSerName = "" Then
                CreatedSerName = txtBillSeriesLocal.Text
            Else
                CreatedSerName = CreatedSerName & ", " & txtBillSeriesLocal.Text
            End If
        Else
            If FailedSerName = "" Then
                FailedSerName = txtBillSeriesLocal.Text
            Else
                FailedSerName = FailedSerName & ", " & txtBillSeriesLocal.Text
            End If
        End If

        isSeriesCreated = False
        isSeriesCreated = asCheckAndMakeNewBillSeries(txtBillSeriesI.Text.Trim, 1, Con)
        If isSeriesCreated Then
            If CreatedSerName = "" Then
                CreatedSerName = txtBillSeriesI.Text
            Else
                CreatedSerName = CreatedSerName & ", " & txtBillSeriesI.Text
            End If
        Else
            If FailedSerName = "" Then
                FailedSerName = txtBillSeriesI.Text
            Else
                FailedSerName = FailedSerName & ", " & txtBillSeriesI.Text
            End If
        End If

        isSeriesCreated = False
        isSeriesCreated = asCheckAndMakeNewBillSeries(txtBillSeriesB.Text.Trim, 2, Con)
        If isSeriesCreated Then
            If CreatedSerName = "" Then
                CreatedSerName = txtBillSeriesB.Text
            Else
                CreatedSerName = CreatedSerName & ", " & txtBillSeriesB.Text
            End If
        Else
            If FailedSerName = "" Then
                FailedSerName = txtBillSeriesB.Text
            Else
                FailedSerName = FailedSerName & ", " & txtBillSeriesB.Text
            End If
        End If

        ' The final message lists failures first, then successes on a new line. It appears only
        ' when at least one list has text.
        If Not CreatedSerName = "" Or Not FailedSerName = "" Then
            Dim msgFina As String = ""
            If Not FailedSerName = "" Then
                msgFina = "Failed Bill Series: " + FailedSerName
            End If
            If Not CreatedSerName = "" Then
                If msgFina = "" Then
                    msgFina = "Successfully Created Bill Series: " + CreatedSerName
                Else
                    msgFina = msgFina + vbCrLf + "Successfully Created Bill Series: " + CreatedSerName
                End If
                ' parameter.BillSeriesSize is written only when at least one series was created.
                ' It is 3 when cbDashSlash is checked or indeterminate and 2 otherwise, always one
                ' more than the per-row seriessize asCheckAndMakeNewBillSeries stores (2 or 1).
                Dim tmpSerSize As Integer = 0
                If cbDashSlash.CheckState <> CheckState.Unchecked Then
                    tmpSerSize = 3
                Else
                    tmpSerSize = 2
                End If
                sqlstr = "Update parameter set BillSeriesSize=" + tmpSerSize.ToString()
                pmsRunQuery(sqlstr, Con)
            End If

            MsgBox(msgFina, MsgBoxStyle.Information, "PMS GST Parameter")
        End If
        Con.Close()
    End Sub

    ''' <summary>
    ''' Builds one "?" placeholder for each non-blank box, such as "?,?" for two names, and adds the
    ''' values in the same order. OleDb binds parameters by position, so that order must match.
    ''' Returns False when billseries holds any row whose name is not among the entered names, and
    ''' True otherwise, including when all three boxes are blank.
    ''' </summary>
    Private Function asCheckPreviousSeries(asCon As OleDb.OleDbConnection)
        Dim stmt As String = ""

        Dim tmpAllSeriesStr As String = ""
        Dim tmpAllSeriesVal As New List(Of String)

        If Not txtBillSeriesLocal.Text.Trim = "" Then
            If tmpAllSeriesStr = "" Then
                tmpAllSeriesStr = "?"
            Else
                tmpAllSeriesStr = tmpAllSeriesStr + ",?"
            End If
            tmpAllSeriesVal.Add(txtBillSeriesLocal.Text)
        End If

        If Not txtBillSeriesI.Text.Trim = "" Then
            If tmpAllSeriesStr = "" Then
                tmpAllSeriesStr = "?"
            Else
                tmpAllSeriesStr = tmpAllSeriesStr + ",?"
            End If
            tmpAllSeriesVal.Add(txtBillSeriesI.Text)
        End If

        If Not txtBillSeriesB.Text.Trim = "" Then
            If tmpAllSeriesStr = "" Then
                tmpAllSeriesStr = "?"
            Else
                tmpAllSeriesStr = tmpAllSeriesStr + ",?"
            End If
            tmpAllSeriesVal.Add(txtBillSeriesB.Text)
        End If

        If Not tmpAllSeriesStr = "" Then
            stmt = "select * from billseries where seriesname not in (" + tmpAllSeriesStr + ")"
            Dim dinfo As New DataTable
            Dim cmdSeries As New OleDbCommand(stmt, asCon)
            For Each tmpSeries As String In tmpAllSeriesVal
                ' The parameter name is ignored by OleDb, and only the position of each value
                ' matters.
                cmdSeries.Parameters.AddWithValue("?", tmpSeries)
            Next
            Dim daSeries As New OleDbDataAdapter(cmdSeries)
            daSeries.Fill(dinfo)
            daSeries.Dispose()
            cmdSeries.Dispose()
            Dim cntSeries As Integer = 0

            ' The loop ends with cntSeries equal to dinfo.Rows.Count, so one row outside the
            ' entered names is enough to return False.
            For i = 0 To dinfo.Rows.Count - 1
                cntSeries = cntSeries + 1
            Next

            If cntSeries > 0 Then Return False
            If cntSeries = 0 Then Return True

        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the name is blank or already exists in billseries. Otherwise it inserts
    ''' one SALE row and returns True. serialno is the current maximum plus one, and starts at 1
    ''' when the table is empty or the maximum is NULL or 0. Example: existing serial numbers 1, 2
    ''' and 5 give 6. After the Yes-delete path, three successful calls give Local 1, Inter 2 and
    ''' Both 3.
    ''' </summary>
    Private Function asCheckAndMakeNewBillSeries(SeriesName As String, invtype As Integer, asCon As OleDb.OleDbConnection) As Boolean
        Dim stmt As String = ""
        Dim dinfo As New DataTable
        If Not SeriesName = "" Then
            ' The lookup matches the name exactly as passed. The caller passes trimmed text.
            Dim cmdFind As New OleDbCommand("Select * from billseries where seriesname=?", asCon)
            cmdFind.Parameters.AddWithValue("?", SeriesName)
            Dim daFind As New OleDbDataAdapter(cmdFind)
            daFind.Fill(dinfo)
            daFind.Dispose()
            cmdFind.Dispose()
            If dinfo.Rows.Count > 0 Then
                Return False
            Else
                stmt = "Select max(SerialNo) as tot from billseries"
                dinfo.Clear()
                dinfo.Dispose()
                dinfo = New DataTable
                dinfo = pmsFillTable(stmt, asCon)

                Dim stmtSerNo As Integer = 0

                If dinfo.Rows.Count > 0 Then
                    ' A NULL maximum, which happens on an empty table, becomes 0 and is turned
                    ' into 1 below.
                    stmtSerNo = IIf(IsDBNull(dinfo.Rows(0)("tot")) = True, 0, dinfo.Rows(0)("tot"))
                End If

                ' seriessize is 2 when cbDashSlash is checked or indeterminate and 1 when
                ' unchecked.
                Dim tmpSerSize As Integer = 1
                If cbDashSlash.CheckState <> CheckState.Unchecked Then
                    tmpSerSize = 2
                End If

                If stmtSerNo = 0 Then
                    stmtSerNo = 1
                Else
                    stmtSerNo = stmtSerNo + 1
                End If

                ' Only the series name is a bound parameter. The size, invoice type and serial
                ' number are integers converted to text and written into the statement.
                stmt = "Insert into billseries(seriesname,billtype,seriessize,invoicetype,serialno)values(?,'SALE'," +
                    tmpSerSize.ToString + "," + invtype.ToString + "," + stmtSerNo.ToString + ")"


                Dim cmd As New OleDbCommand

                cmd = New OleDbCommand(stmt, asCon)
                cmd.Parameters.AddWithValue("?", SeriesName)
                cmd.ExecuteNonQuery()
                cmd.Dispose()

                Return True
            End If
        Else
            Return False
        End If

    End Function

End Class
