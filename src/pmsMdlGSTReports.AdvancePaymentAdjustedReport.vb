' Builds an advance-payment report in a DataGridView from OleDb queries: one query lists advance
' receipts, then further queries per receipt find the received amount and the invoices or opening
' balances it was set against. Rows are filled in two passes: the first writes one grid row per
' receipt, and the second copies each row's AMT into a per-payment-mode column and keeps running
' mode totals that are written out and reset at any row whose particulars begin with "Total-".
' Grid row ro always receives data row ro, and the repeated Rows.Add calls only grow the grid so
' that index exists. ar_AdvpaymentUnAdjusted_Main is the public entry point: it sets the caption
' label and hands fixed options to ar_AdvpaymentUnAdjusted.
Partial Module pmsMdlGSTReports
    Private Sub ar_AdvpaymentAdjusted(ByVal frm1 As Object, ByVal dtMain As DataTable, ByVal dg As DataGridView, ByVal FromDate As Date, ByVal ToDate As Date, ByVal artype As Integer, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, ByVal oninvdt As Boolean, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)
        ' Under On Error Resume Next a failing statement, such as reading Rows(0) of an empty
        ' lookup, is skipped and the loop carries on, so the matching cell is left unfilled rather
        ' than stopping the report.
        On Error Resume Next
        Dim cn1 As New OleDb.OleDbConnection
        ' One connection is opened here and shared by every pmsFillTable call in this method.
        pmsOpenConnection(cn1)

        ' The DataSource is cleared first because Rows.Clear on a data-bound DataGridView throws;
        ' the grid is then rebuilt with unbound columns.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()

        Dim strSql As String
        Dim i As Integer
        Dim dRow1, dtAmount, dtAdjust, dtDoc As DataTable
        Dim t1, t2 As Double

        strSql = ""
        dRow1 = New DataTable
        Dim cardb As Double
        Dim stot As Double
        Dim smbal As String
        Dim pno As String
        Dim ordstr, [cstr] As String
        [cstr] = ""
        If [cstr] <> "" Then
            ordstr = " and  money.SalesPersonNo in (" & [cstr] & ") order by  PARTY1.PNAME,MONEYDETAIL.[mdate],val(MONEYDETAIL.mno) "
        Else
            ' Receipts are listed by detail date, then numerically by receipt number through
            ' val(), so "10" sorts after "9".
            ordstr = " order by MONEYDETAIL.[mdate],val(MONEYDETAIL.mno) "
        End If
        ' The date range comes from P_Dt1 and P_Dt2 as #-delimited date literals. Only advance
        ' payments (isAdvancePayment=1) to account-type 1 parties with a positive paid value are
        ' kept. The two PARTY joins give the party name and, under the alias SALESMAN, the
        ' salesperson name.
        strSql = "SELECT moneydetail.*, [MONEY].MOP, [MONEY].MOPNO, [MONEY].MOPDATE, PARTY.PNAME,[MONEY].salespersonno,[money].narration, PARTY1.PNAME AS SALESMAN,[MONEY].MRECNO FROM ((moneydetail LEFT JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO) LEFT JOIN PARTY ON MONEYDETAIL.PCODE=PARTY.PCODE) LEFT JOIN PARTY AS PARTY1 ON [MONEY].salespersonno=PARTY1.PCODE where [MONEY].isAdvancePayment=1 and MONEYDETAIL.mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# AND PARTY.ACCOUNTTYPE=1 and moneydetail.paid>0 " & ordstr & ""

        dRow1 = pmsFillTable(strSql, cn1)

        dg.Rows.Add()


        ' Columns are keyed "0" to "17", and every Cells(n) index below refers to these positions,
        ' so inserting a column shifts all later writes.
        dg.Columns.Add("0", "DATE")
        dg.Columns.Add("1", "PARTICULARS")
        dg.Columns.Add("2", "MNO")
        dg.Columns.Add("3", "AMT")
        dg.Columns.Add("4", "PAY MODE")
        dg.Columns.Add("5", "DD/CH NO")
        dg.Columns.Add("6", "DD/CH DATE")
        dg.Columns.Add("7", "AGT INV")
        dg.Columns.Add("8", "INV DATE")
        dg.Columns.Add("9", "INV AMT")
        dg.Columns.Add("10", "NARRATION")
        dg.Columns.Add("11", "BANK NAME")
        dg.Columns.Add("12", "MBOOK NO")
        dg.Columns.Add("13", "CASH AMT")
        dg.Columns.Add("14", "CHQ AMT")
        dg.Columns.Add("15", "CARD AMT")
        dg.Columns.Add("16", "ESC AMT")
        dg.Columns.Add("17", "DRAFT AMT")


        dg.Rows.Add()

        Dim mn As String
        Dim spname, rspname As String
        Dim tco As Long
        Dim j1 As Integer
        Dim esctot, drb As Integer
        Dim ro As Integer
        tco = 0
        spname = ""
        rspname = ""
        For ro = 0 To dRow1.Rows.Count - 1
            If [cstr] <> "" Then
                spname = dRow1.Rows(ro).Item("SALESMAN").ToString
                If spname <> rspname Then
                    If tco > 1 Then
                        dg.Rows(ro).Cells(1).Value = "S Total : "
                        dg.Rows(ro).Cells(3).Value = dRow1.Rows(ro).Item("stot")
                        dg.Rows.Add()
                    End If
                    stot = 0
                    tco = 0
                    pno = dRow1.Rows(ro).Item("SALESMAN").ToString
                    dg.Rows.Add()
                End If
                rspname = dRow1.Rows(ro).Item("SALESMAN").ToString
            End If
            dg.Rows(ro).Cells(0).Value = dRow1.Rows(ro).Item("mdate").ToString
            mn = dRow1.Rows(ro).Item("mno").ToString
            ' Credit ("Cr") lines show the party name and the sum of dramount for the same receipt
            ' number, counting only lines whose party has account type 16 or 17.
            If dRow1.Rows(ro).Item("acctype").ToString = "Cr" Then
                dg.Rows(ro).Cells(1).Value = dRow1.Rows(ro).Item("pname").ToString
                strSql = "select sum(dramount) as qa from moneydetail where  (mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & LTrim(RTrim(mn)) & "'))"
                dtAmount = pmsFillTable(strSql, cn1)
                dg.Rows.Add()
                If dtAmount.Rows(0).Item("QA") = False Then
                    dg.Rows(ro).Cells(3).Value = dtAmount.Rows(0).Item("qa").ToString
                    t1 = t1 + dtAmount.Rows(0).Item("qa").ToString
                    stot = stot + dtAmount.Rows(0).Item("qa").ToString
                End If
            End If
            ' The receipt number is shown through CInt with an "MRT-" prefix, for example mno
            ' "0042" gives "MRT-42".
            dg.Rows(ro).Cells(2).Value = "MRT-" & CInt(dRow1.Rows(ro).Item("mno").ToString)
            ' Single-letter mode codes map to labels: C Cash, D Draft, H Chq., E ECS and R Card.
            ' Every mode except cash also shows the instrument number and date. The second pass
            ' matches on these exact labels.
            If dRow1.Rows(ro).Item("mop").ToString = "C" Then
                dg.Rows(ro).Cells(4).Value = "Cash"
            ElseIf dRow1.Rows(ro).Item("mop").ToString = "D" Then
                dg.Rows(ro).Cells(4).Value = "Draft"
                dg.Rows(ro).Cells(5).Value = dRow1.Rows(ro).Item("mopno").ToString
                dg.Rows(ro).Cells(6).Value = dRow1.Rows(ro).Item("mopdate").ToString
            ElseIf dRow1.Rows(ro).Item("mop").ToString = "H" Then
                dg.Rows(ro).Cells(4).Value = "Chq."
                dg.Rows(ro).Cells(5).Value = dRow1.Rows(ro).Item("mopno").ToString
                dg.Rows(ro).Cells(6).Value = dRow1.Rows(ro).Item("mopdate").ToString
            ElseIf dRow1.Rows(ro).Item("mop").ToString = "E" Then
                dg.Rows(ro).Cells(4).Value = "ECS"
                dg.Rows(ro).Cells(5).Value = dRow1.Rows(ro).Item("mopno").ToString
                dg.Rows(ro).Cells(6).Value = dRow1.Rows(ro).Item("mopdate").ToString
            ElseIf dRow1.Rows(ro).Item("mop").ToString = "R" Then
                dg.Rows(ro).Cells(4).Value = "Card"
                dg.Rows(ro).Cells(5).Value = dRow1.Rows(ro).Item("mopno").ToString
                dg.Rows(ro).Cells(6).Value = dRow1.Rows(ro).Item("mopdate").ToString
            End If
            If CDbl(dRow1.Rows(ro).Item("paid").ToString) > 0 Then
                Dim aa, ab, ac As String

                aa = ""
                ab = ""
                ac = ""
                ' This fetches adjustment rows where this receipt is the target with type 11, or
                ' the source with type 15, ordered by orderby. They are folded into three parallel
                ' comma lists: aa holds document references, ac their dates and ab their amounts.
                strSql = "select adjustvalue.* from adjustvalue where ((tono ='" & LTrim(RTrim(mn)) & "' and type=11) or (fromno ='" & LTrim(RTrim(mn)) & "' and type=15)) order by orderby"

                dtAdjust = pmsFillTable(strSql, cn1)
                dg.Rows.Add()
                For j1 = 0 To dtAdjust.Rows.Count - 1
                    If CDbl(dtAdjust.Rows(j1).Item("Type").ToString) = 11 Then
                        ' A comma is added only when the list already has text, so the first entry
                        ' has no leading separator.
                        If Len(LTrim(RTrim(aa))) > 0 Then
                            aa = aa & ","
                        End If
                        If Len(LTrim(RTrim(ac))) > 0 Then
                            ac = ac & ","
                        End If
                        ' An "Opening" target is shown as "O" plus its number, and its date comes
                        ' from the matching Distribution row in openingbalance. For example,
                        ' opening 7 for 500 then sale 12 for 300 gives aa "O7,D12" and ab
                        ' "500,300".
                        If dtAdjust.Rows(j1).Item("totype").ToString = "Opening" Then
                            aa = aa & "O" & LTrim(RTrim(dtAdjust.Rows(j1).Item("fromno").ToString))
                            smbal = dtAdjust.Rows(j1).Item("fromno").ToString
                            strSql = "select openingbalance.* from openingbalance where no1='" & LTrim(RTrim(smbal)) & "' and type='Distribution'"
                            dtDoc = pmsFillTable(strSql, cn1)
                            dg.Rows.Add()
                            ' Format with an empty format string renders the date in the general
                            ' date form.
                            ac = ac & Format(CDate(dtDoc.Rows(0).Item("date")), "")
                        ElseIf dtAdjust.Rows(j1).Item("totype").ToString = "" Or dtAdjust.Rows(j1).Item("totype").ToString = "Distribution" Then
                            aa = aa & "D" & LTrim(RTrim(dtAdjust.Rows(j1).Item("fromno").ToString))
                            strSql = "SELECT * FROM SALE WHERE SALE.INVNO='" & dtAdjust.Rows(j1).Item("fromno").ToString & "'"
                            dtDoc = pmsFillTable(strSql, cn1)
                            dg.Rows.Add()
                            ac = ac & Format(CDate(dtDoc.Rows(0).Item("invdate")), "")
                        Else

                            ' Any other type adds the bare number with no date, while ac has
                            ' already received its comma, so ac gets an empty slot at that
                            ' position.
                            aa = aa & LTrim(RTrim(dtAdjust.Rows(j1).Item("fromno").ToString))
                        End If
                        If Len(LTrim(RTrim(ab))) > 0 Then
                            ab = ab & ","
                        End If

                        ab = ab & dtAdjust.Rows(j1).Item("amount").ToString
                    ElseIf CDbl(dtAdjust.Rows(j1).Item("Type").ToString) = 4 Then
                        If Len(LTrim(RTrim(aa))) > 0 Then
                            aa = aa & ","
                        End If
                        If Len(LTrim(RTrim(ac))) > 0 Then
                            ac = ac & ","
                        End If

                        If dtAdjust.Rows(j1).Item("totype").ToString = "opening" Then
                            aa = aa & "O" & LTrim(RTrim(dtAdjust.Rows(j1).Item("tono").ToString))
                            smbal = dtAdjust.Rows(j1).Item("tono").ToString
                            strSql = "select openingbalance.* from openingbalance where no1='" & LTrim(RTrim(smbal)) & "' and type='Distribution'"

                            dtDoc = pmsFillTable(strSql, cn1)
                            dg.Rows.Add()
                            ac = ac & Format(CDate(dtDoc.Rows(0).Item("date").ToString), "")
                        ElseIf dtAdjust.Rows(j1).Item("totype").ToString = "Distribution" Then
                            aa = aa & "D" & LTrim(RTrim(dtAdjust.Rows(j1).Item("tono").ToString))
                            strSql = "SELECT * FROM SALE WHERE SALE.INVNO ='" & dtAdjust.Rows(j1).Item("tono").ToString & "'"
                            dtDoc = pmsFillTable(strSql, cn1)
                            dg.Rows.Add()
                            ac = ac & Format(CDate(dtDoc.Rows(0).Item("invdate").ToString), "")
                        Else

                            aa = aa & LTrim(RTrim(dtAdjust.Rows(j1).Item("tono").ToString))
                        End If
                        If Len(LTrim(RTrim(ab))) > 0 Then
                            ab = ab & ","
                        End If

                        ab = ab & Format(Val(dtAdjust.Rows(j1).Item("amount").ToString), "")
                    End If
                Next


                ' The three lists fill AGT INV, INV DATE and INV AMT, and their entries correspond
                ' by position.
                dg.Rows(ro).Cells(7).Value = aa
                dg.Rows(ro).Cells(8).Value = ac
                dg.Rows(ro).Cells(9).Value = ab

            End If
            If Not IsDBNull(dRow1.Rows(ro)("Narration").ToString) Then
                dg.Rows(ro).Cells(10).Value = dRow1.Rows(ro).Item("narration").ToString
            End If

            ' AMT is written for every receipt as the type 16/17 dramount total for this receipt
            ' number within the range, replacing any value set for credit lines above.
            strSql = "select sum(dramount) as qa from moneydetail where  (mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & LTrim(RTrim(mn)) & "'))"
            dtAmount = pmsFillTable(strSql, cn1)
            dg.Rows.Add()
            dg.Rows(ro).Cells(3).Value = dtAmount.Rows(0).Item("qa").ToString
            ' The MBOOK NO column takes the receipt's MRECNO from the MONEY table.
            dg.Rows(ro).Cells(12).Value = IIf(IsDBNull(dRow1.Rows(ro).Item("mrecno").ToString), "", dRow1.Rows(ro).Item("mrecno").ToString)
            ' tco counts the receipts written since the last salesperson change.
            tco = tco + 1
        Next
        ' t1 was used as a running sum in the first pass, so it is zeroed along with the other
        ' totals before the mode split.
        t1 = 0
        t2 = 0
        esctot = 0
        drb = 0
        ' Second pass: Cash goes to CASH AMT, Card to CARD AMT, ECS to ESC AMT, Draft to DRAFT
        ' AMT, and any other non-empty mode (Chq.) to CHQ AMT. For example, Cash 100, Chq. 50 and
        ' Cash 20 give t1 120 and t2 50.
        For j1 = 0 To dg.Rows.Count - 1
            If dg.Rows(j1).Cells(4).Value = "Cash" Then
                dg.Rows(j1).Cells(13).Value = dg.Rows(j1).Cells(3).Value
                t1 = t1 + dg.Rows(j1).Cells(3).Value
            ElseIf dg.Rows(j1).Cells(4).Value = "Card" Then
                dg.Rows(j1).Cells(15).Value = dg.Rows(j1).Cells(3).Value
                cardb = cardb + dg.Rows(j1).Cells(3).Value
            ElseIf dg.Rows(j1).Cells(4).Value = "ECS" Then
                dg.Rows(j1).Cells(16).Value = dg.Rows(j1).Cells(3).Value
                esctot = esctot + dg.Rows(j1).Cells(3).Value
            ElseIf dg.Rows(j1).Cells(4).Value = "Draft" Then
                dg.Rows(j1).Cells(17).Value = dg.Rows(j1).Cells(3).Value
                drb = drb + dg.Rows(j1).Cells(3).Value
            ElseIf Left(dg.Rows(j1).Cells(1).Value, 6) = "Total-" Then
                dg.Rows(j1).Cells(13).Value = t1.ToString
                dg.Rows(j1).Cells(14).Value = t2.ToString
                dg.Rows(j1).Cells(15).Value = cardb.ToString
                dg.Rows(j1).Cells(16).Value = esctot.ToString
                dg.Rows(j1).Cells(17).Value = drb.ToString
                t1 = 0
                t2 = 0
                cardb = 0
                esctot = 0
                drb = 0
            ElseIf dg.Rows(j1).Cells(4).Value <> "" Then
                dg.Rows(j1).Cells(14).Value = dg.Rows(j1).Cells(3).Value
                t2 = t2 + dg.Rows(j1).Cells(3).Value
            End If
        Next

        Dim j As Integer
        For j = 0 To i - 1
            dg.Rows(0).Cells(j).Value = j + 1
        Next
        ' The widths are fixed pixel sizes, and the particulars, AGT INV and ESC AMT columns are
        ' wider because they hold names or comma lists.
        dg.Columns(0).Width = 150
        dg.Columns(1).Width = 250
        dg.Columns(2).Width = 150
        dg.Columns(3).Width = 150
        dg.Columns(4).Width = 150
        dg.Columns(5).Width = 150
        dg.Columns(6).Width = 150
        dg.Columns(7).Width = 250
        dg.Columns(8).Width = 150
        dg.Columns(9).Width = 150
        dg.Columns(10).Width = 150
        dg.Columns(11).Width = 150
        dg.Columns(12).Width = 150
        dg.Columns(13).Width = 150
        dg.Columns(14).Width = 150
        dg.Columns(15).Width = 150
        dg.Columns(16).Width = 250
        dg.Columns(17).Width = 150

        ' All header captions are aligned middle-left.
        dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(4).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(5).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(6).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(7).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(8).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(9).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(10).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(11).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(12).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(13).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(14).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(15).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(16).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
        dg.Columns(17).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft

    End Sub

    ''' <summary>
    ''' This entry point opens its own connection, writes the report caption into lbl and builds the
    ''' grid through ar_AdvpaymentUnAdjusted.
    ''' </summary>
    Public Sub ar_AdvpaymentUnAdjusted_Main(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)
        On Error Resume Next
        Dim cn1 As New OleDb.OleDbConnection
        pmsOpenConnection(cn1)


        Dim dtab, dtab1, dtab2, dtab3 As New DataTable

        Dim defVal12 As Integer
        Dim isTCS As Boolean = False
        Dim cashExcludeSale As Boolean = False
        Dim cashExcludePurchase As Boolean = False
        Dim cashExcludeSaleCR As Boolean = False
        Dim cashExcludePurchaseDR As Boolean = False
        Dim cashExcludeManual As Boolean = False
        Dim cashExcludeGst As Boolean = False

        dtab = New DataTable
        dtab1 = New DataTable
        dtab2 = New DataTable
        dtab3 = New DataTable
        dtab3.Rows.Clear()
        dtab3.Columns.Clear()
        ' The company table is loaded over the same connection opened above.
        dtab3 = pmsFillTable("Select * from company", cn1)

        Dim dtab7 As New DataTable
        dtab7.Clear()
        dtab7.Columns.Clear()
        dtab7 = New DataTable
        ' The table passed on is new and empty and is named "SaleTable".
        dtab7.TableName = "SaleTable"
        defVal12 = 0
        ' JK_FrmCusparty is closed before the report is built.
        JK_FrmCusparty.Close()
        ' The caption shows the period from cdt1 and cdt2 in dd/MM/yyyy form, for example "From :
        ' [01/04/2023 To 31/03/2024]".
        lbl.Text = " Advance Payment Report [Un-Adjusted] From : [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ' Every option passed is a local set to False or zero, or a literal, so each call runs
        ' with the same fixed settings. The arguments are matched to the callee's parameters by
        ' position.
        ar_AdvpaymentUnAdjusted(frm1, dtab7, dg, FromDate, ToDate, defVal12, cashExcludePurchase, cashExcludeSaleCR, cashExcludePurchaseDR, cashExcludeGst, True, isTCS, cashExcludeSale, False)
        ' The connection opened here is closed once the report has been built.
        cn1.Close()

    End Sub
End Module
