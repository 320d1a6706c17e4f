' Fills a DataGridView with advance-payment vouchers and splits each voucher's amount across
' columns by payment mode. ar_AdvancepaymentUnAdjusted runs one master query over an OleDb
' connection. For each result row it runs further queries for the received amount and for
' adjustment links, and writes into the grid row with the same index. A second pass over the
' finished grid copies each amount into the cash, cheque, card, ECS or draft column and carries
' running totals into rows labelled "Total-". ar_AdvancepaymentAll_Main sets the caption label and
' hands a fresh table and the grid to ar_AdvancepaymentAll.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbConnection

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Builds the unadjusted advance receipt grid in place. The date window comes from
    ''' JK_ModCommonForAll.P_Dt1 and P_Dt2, which every query below embeds. Row i of the master
    ''' result always maps to grid row i. Any column layout already on dg is discarded first.
    ''' </summary>
    Friend Sub ar_AdvancepaymentUnAdjusted(frm1 As Object, dtMain As DataTable, dg As DataGridView, FromDate As Date, ToDate As Date, ByVal artype As Integer, exemptrate As Boolean, nilrate As Boolean, nongstrate As Boolean, oninvdt As Boolean, Optional useCusParty As Boolean = True, Optional lcr As Boolean = False, Optional lcrall As Boolean = False, Optional pflag As Boolean = False)
        ' Any failing statement is skipped and execution resumes at the next line. This covers a
        ' follow-up query that returns no row or a cell that cannot convert. The grid can then end
        ' partly filled instead of the call raising an error.
        On Error Resume Next

        Dim conn As New OleDbConnection
        ' The one connection opened here is reused by the master query and by every per-row query
        ' in the loop.
        mdlCommon.pmsOpenConnection(conn)

        ' Unbinding the source before clearing rows and columns lets the grid be rebuilt by hand
        ' with 18 fixed columns.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        Dim str As String
        Dim cols As Integer
        Dim dt As New DataTable
        str = ""
        Dim rsnet, rsAmount, rsAdjust, rsDoc As New DataTable
        Dim salesmanname As String
        Dim stot, dyat As Double
        Dim cardamount As Double
        Dim ordersp As String
        Dim sodr As String

        sodr = ""
        ordersp = ""
        Dim qorder As String

        ' ordersp is set to empty just above, so the ordering is voucher date, then voucher number
        ' taken numerically with val(), which puts 9 before 10.
        If (ordersp <> "") Then
            qorder = " and  VOUCHER.SalesPersonNo in (" & ordersp & ")" & " order by  PARTY1.PNAME,VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno) "
        Else
            qorder = " order by VOUCHERDETAIL.[mdate],val(VOUCHERDETAIL.mno) "
        End If
        ' Joins each detail line to its voucher header by MNO, to PARTY for the line's party name,
        ' and to PARTY again as PARTY1 for the salesperson's name. Only debit lines of
        ' advance-payment vouchers with paid=0 inside the window are kept. The dates sit between #
        ' marks as Jet/Access date literals. MRECNO is the constant empty string.
        str = "SELECT VOUCHERdetail.*, VOUCHER.MOP, VOUCHER.MOPNO, VOUCHER.MOPDATE, PARTY.PNAME,VOUCHER.salespersonno,VOUCHER.narration , PARTY1.PNAME AS SALESMAN,'' as MRECNO FROM ((VOUCHERdetail LEFT JOIN VOUCHER ON VOUCHER.MNO=VOUCHERDETAIL.MNO) LEFT JOIN PARTY ON VOUCHERDETAIL.PCODE=PARTY.PCODE) LEFT JOIN PARTY AS PARTY1 ON VOUCHER.salespersonno=PARTY1.PCODE where VOUCHER.isAdvancePayment=1 and VOUCHERDETAIL.mdate between # " & JK_ModCommonForAll.P_Dt1 & "# and # " & JK_ModCommonForAll.P_Dt2 & "# AND VOUCHERDETAIL.acctype='Dr' and VOUCHERdetail.paid=0 " & qorder & " "
        rsnet = mdlCommon.pmsFillTable(str, conn)  'reads accounting related information

        ' Rows are added before the loop and again after each query, so the grid always holds at
        ' least i+1 rows when dg.Rows(i) is written. The grid therefore ends with spare blank rows
        ' after the data.
        dg.Rows.Add()

        ' Column keys are the strings "0" to "17", so positional indexes in the code below match
        ' the key numbers.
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
        Dim i As Integer
        Dim m As String
        Dim sno As String
        Dim j As String = ""
        Dim vamt As Long
        Dim r As String
        Dim v As String
        Dim gst As String
        Dim cashamount As Double
        ' escamount and draftamount are Integer, so each addition is rounded to a whole number on
        ' assignment. For example, 0 plus "10.5" gives 10. cashamount and cardamount stay Double.
        Dim escamount As Integer
        Dim n As Integer
        Dim cnt As Integer
        Dim draftamount As Integer


        ' One pass per master row. Each pass writes date, party, voucher number, amount, payment
        ' mode, adjustment lists, narration and MBOOK NO into grid row i.
        For i = 0 To (rsnet.Rows.Count - 1)
            ' With ordersp empty, this grouping block is skipped. When it runs, a change of
            ' salesman name writes a subtotal line and resets the per-group counters dyat and
            ' vamt.
            If (ordersp <> "") Then
                sodr = rsnet.Rows(i)("SALESMAN").ToString
                If (sodr <> j) Then
                    If (vamt > 1) Then
                        dg.Rows(i).Cells(1).Value = "S Total : "
                        dg.Rows(i).Cells(3).Value = rsnet.Rows(i)("stot")
                        dg.Rows.Add()
                    End If
                    dyat = 0
                    vamt = 0
                    salesmanname = rsnet.Rows(i)("SALESMAN").ToString
                    dg.Rows.Add()
                End If
                j = rsnet.Rows(i)("SALESMAN").ToString

            End If

            dg.Rows(i).Cells(0).Value = rsnet.Rows(i)("mdate").ToString
            ' m holds the voucher number used as the key for all follow-up queries for this row.
            ' It is trimmed and has its quotes doubled before it goes into SQL.
            m = rsnet.Rows(i)("mno").ToString
            If ((rsnet.Rows(i)("acctype").ToString = "Dr")) Then

                dg.Rows(i).Cells(1).Value = rsnet.Rows(i)("pname").ToString

                ' Sums the credit amounts posted in this voucher to parties whose accounttype is
                ' 16 or 17, within the same date window. This is the amount shown in column 3 for
                ' a debit row.
                str = "select sum(Cramount) as qa from VOUCHERdetail where  (mdate between # " & JK_ModCommonForAll.P_Dt1 & "# and # " & JK_ModCommonForAll.P_Dt2 & "# " & " and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & Replace(LTrim(RTrim(m)), "'", "''") & "')) AND VOUCHERDETAIL.acctype='Cr'"
                rsAmount = mdlCommon.pmsFillTable(str, conn)
                dg.Rows.Add()
                ' qa is compared with False before use. When the comparison or conversion fails,
                ' the error handler skips to the next line and column 3 stays blank until the
                ' later query fills it.
                If (rsAmount.Rows(0)("QA") = False) Then
                    dg.Rows(i).Cells(3).Value = rsAmount.Rows(0)("qa").ToString
                    stot = stot + rsAmount.Rows(0)("qa").ToString
                    dyat = dyat + rsAmount.Rows(0)("qa").ToString
                End If
            End If
            dg.Rows(i).Cells(2).Value = rsnet.Rows(i)("mno").ToString

            ' Maps the one-letter mode of payment to a label: C Cash, D Draft, H Chq., E ECS, R
            ' Card. Every mode except Cash also copies the instrument number and date into columns
            ' 5 and 6. An unknown letter leaves column 4 blank, and the later pass then skips the
            ' row.
            If (rsnet.Rows(i)("mop").ToString = "C") Then
                dg.Rows(i).Cells(4).Value = "Cash"
            ElseIf (rsnet.Rows(i)("mop").ToString = "D") Then
                dg.Rows(i).Cells(4).Value = "Draft"
                dg.Rows(i).Cells(5).Value = rsnet.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = rsnet.Rows(i)("mopdate").ToString
            ElseIf (rsnet.Rows(i)("mop").ToString = "H") Then
                dg.Rows(i).Cells(4).Value = "Chq."
                dg.Rows(i).Cells(5).Value = rsnet.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = rsnet.Rows(i)("mopdate").ToString
            ElseIf (rsnet.Rows(i)("mop").ToString = "E") Then
                dg.Rows(i).Cells(4).Value = "ECS"
                dg.Rows(i).Cells(5).Value = rsnet.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = rsnet.Rows(i)("mopdate").ToString
            ElseIf (rsnet.Rows(i)("mop").ToString = "R") Then
                dg.Rows(i).Cells(4).Value = "Card"
                dg.Rows(i).Cells(5).Value = rsnet.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = rsnet.Rows(i)("mopdate").ToString
            End If

            If (rsnet.Rows(i)("paid").ToString > 0) Then    ' Check received or not ?
                r = ""
                v = ""
                gst = ""
                ' any adjustment which is done earlier for this invoice from other voucher which is recived later....
                str = "select adjustvalue.* from adjustvalue where ((tono ='" & Replace(LTrim(RTrim(m)), "'", "''") & "' and type=7) or (fromno ='" & Replace(LTrim(RTrim(m)), "'", "''") & "' and type=4)) order by orderby"
                ' Gathers adjustments that link this voucher to other documents. Type 7 rows have
                ' the voucher as tono, with the other document in fromno. Type 4 rows have it as
                ' fromno, with the other document in tono. Rows come back in the stored orderby
                ' sequence.
                rsAdjust = mdlCommon.pmsFillTable(str, conn)
                dg.Rows.Add()
                ' Builds three parallel comma-separated lists: r holds document numbers, v their
                ' dates, gst the adjusted amounts. For example, a type 7 Purchase link from 12 for
                ' 500, then a type 4 opening link to 3 for 200, gives r = "D12,O3" and gst =
                ' "500,200".
                For n = 0 To (rsAdjust.Rows.Count - 1)

                    If CDbl(rsAdjust.Rows(n).Item("Type").ToString) = 7 Then
                        If Len(LTrim(RTrim(r))) > 0 Then
                            r = r & ","
                        End If
                        If Len(LTrim(RTrim(v))) > 0 Then
                            v = v & ","
                        End If
                        ' An opening-balance link gets the prefix O and takes its date from the
                        ' openingbalance row of type Purchase with the same no1.
                        If rsAdjust.Rows(n).Item("totype").ToString = "Opening" Then     ' 1 Advanced amount pending for this invoice means no more outstanding
                            r = r & "O" & LTrim(RTrim(rsAdjust.Rows(n).Item("fromno").ToString))
                            sno = rsAdjust.Rows(n).Item("fromno").ToString
                            str = "select openingbalance.* from openingbalance where no1='" & Replace(LTrim(RTrim(sno)), "'", "''") & "' and type='Purchase'"
                            rsDoc = mdlCommon.pmsFillTable(str, conn)
                            dg.Rows.Add()
                            v = v & Format(CDate(rsDoc.Rows(0).Item("date")), "")
                        ElseIf rsAdjust.Rows(n).Item("totype").ToString = "" Or rsAdjust.Rows(n).Item("totype").ToString = "Purchase" Then

                            r = r & "D" & LTrim(RTrim(rsAdjust.Rows(n).Item("fromno").ToString))
                            str = "SELECT * FROM PURCHASE WHERE PURCHASE.SNO='" & Replace(rsAdjust.Rows(n)("fromno").ToString, "'", "''") & "'"
                            rsDoc = mdlCommon.pmsFillTable(str, conn)
                            dg.Rows.Add()
                            v = v & Format(CDate(rsDoc.Rows(0).Item("sdate")), "")
                        Else
                            r = r & LTrim(RTrim(rsAdjust.Rows(n).Item("fromno").ToString))
                        End If
                        If Len(LTrim(RTrim(gst))) > 0 Then
                            gst = gst & ","
                        End If
                        gst = gst & rsAdjust.Rows(n).Item("amount").ToString

                    ElseIf CDbl(rsAdjust.Rows(n).Item("Type").ToString) = 4 Then
                        If Len(LTrim(RTrim(r))) > 0 Then
                            r = r & ","
                        End If
                        If Len(LTrim(RTrim(v))) > 0 Then
                            v = v & ","
                        End If
                        ' Unlike the type 7 branch, this test checks for the lowercase "opening".
                        If rsAdjust.Rows(n).Item("totype").ToString = "opening" Then
                            r = r & "O" & LTrim(RTrim(rsAdjust.Rows(n).Item("tono").ToString))
                            sno = rsAdjust.Rows(n).Item("tono").ToString
                            str = "select openingbalance.* from openingbalance where no1='" & Replace(LTrim(RTrim(sno)), "'", "''") & "' and type='Purchase'"
                            rsDoc = mdlCommon.pmsFillTable(str, conn)
                            dg.Rows.Add()
                            v = v & Format(CDate(rsDoc.Rows(0).Item("date").ToString), "")
                        ElseIf rsAdjust.Rows(n).Item("totype").ToString = "Purchase" Then
                            r = r & "D" & LTrim(RTrim(rsAdjust.Rows(n).Item("tono").ToString))

                            str = "SELECT * FROM PURCHASE WHERE PURCHASE.SNO ='" & Replace(rsAdjust.Rows(n)("tono").ToString, "'", "''") & "'"
                            rsDoc = mdlCommon.pmsFillTable(str, conn)
                            dg.Rows.Add()
                            v = v & Format(CDate(rsDoc.Rows(0).Item("sdate").ToString), "")
                        Else
                            r = r & LTrim(RTrim(rsAdjust.Rows(n).Item("tono").ToString))
                        End If

                        If Len(LTrim(RTrim(gst))) > 0 Then
                            gst = gst & ","
                        End If
                        gst = gst & Format(Val(rsAdjust.Rows(n).Item("amount").ToString), "")
                    End If

                Next n

                ' The joined lists land in AGT INV, INV DATE and INV AMT. When no adjustment rows
                ' exist, these cells are set to empty strings.
                dg.Rows(i).Cells(7).Value = r
                dg.Rows(i).Cells(8).Value = v
                dg.Rows(i).Cells(9).Value = gst
            End If
            If (Not IsDBNull(rsnet.Rows(i)("Narration").ToString)) Then
                dg.Rows(i).Cells(10).Value = rsnet.Rows(i)("narration").ToString
            End If

            ' Same sum as above but without the Cr filter, so debit and credit lines of the
            ' qualifying parties are both counted. It unconditionally overwrites column 3, and
            ' this is the value the payment-mode pass reads.
            str = "select sum(Cramount) as qa from VOUCHERdetail where (mdate between # " & JK_ModCommonForAll.P_Dt1 & "# and # " & JK_ModCommonForAll.P_Dt2 & "# " & " and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & Replace(LTrim(RTrim(m)), "'", "''") & "'))"
            rsAmount = mdlCommon.pmsFillTable(str, conn)
            dg.Rows.Add()
            dg.Rows(i).Cells(3).Value = rsAmount.Rows(0)("qa").ToString
            ' MRECNO is always the empty string from the master query, so column 12 is blank.
            dg.Rows(i).Cells(12).Value = IIf(IsDBNull(rsnet.Rows(i)("mrecno").ToString), "", rsnet.Rows(i)("mrecno").ToString)

            ' vamt counts rows in the current salesman group. The subtotal check above only writes
            ' a subtotal when more than one row has been seen.
            vamt = vamt + 1
        Next i

        ' Running totals restart before the split pass. cashamount is not reset here and starts at
        ' zero from its declaration.
        stot = 0
        cardamount = 0
        cnt = 1
        escamount = 0
        draftamount = 0

        Dim ifcount As Integer

        ' Walks every grid row. Cash, card, ECS and draft amounts go to
        ' columns 13, 15, 16 and 17. Any other non-blank mode, such as "Chq.", goes to column 14
        ' and adds to stot.
        For ifcount = 0 To (dg.Rows.Count - 1)
            If (dg.Rows(ifcount).Cells(4).Value = "Cash") Then
                dg.Rows(ifcount).Cells(13).Value = dg.Rows(ifcount).Cells(3).Value
                cashamount = cashamount + dg.Rows(ifcount).Cells(3).Value
            ElseIf (dg.Rows(ifcount).Cells(4).Value = "Card") Then
                dg.Rows(ifcount).Cells(15).Value = dg.Rows(ifcount).Cells(3).Value
                cardamount = cardamount + dg.Rows(ifcount).Cells(3).Value
            ElseIf (dg.Rows(ifcount).Cells(4).Value = "ECS") Then
                dg.Rows(ifcount).Cells(16).Value = dg.Rows(ifcount).Cells(3).Value
                escamount = escamount + dg.Rows(ifcount).Cells(3).Value
            ElseIf (dg.Rows(ifcount).Cells(4).Value = "Draft") Then
                dg.Rows(ifcount).Cells(17).Value = dg.Rows(ifcount).Cells(3).Value
                draftamount = draftamount + dg.Rows(ifcount).Cells(3).Value
            ElseIf (Left(dg.Rows(ifcount).Cells(1).Value, 6)) = "Total-" Then
                dg.Rows(ifcount).Cells(13).Value = cashamount.ToString
                dg.Rows(ifcount).Cells(14).Value = stot.ToString
                dg.Rows(ifcount).Cells(15).Value = cardamount.ToString
                dg.Rows(ifcount).Cells(16).Value = escamount.ToString
                dg.Rows(ifcount).Cells(17).Value = draftamount.ToString

                cashamount = 0
                stot = 0
                cardamount = 0
                escamount = 0
                draftamount = 0
            ElseIf dg.Rows(ifcount).Cells(4).Value <> "" Then
                dg.Rows(ifcount).Cells(14).Value = dg.Rows(ifcount).Cells(3).Value
                stot = stot + dg.Rows(ifcount).Cells(3).Value
            End If
        Next
        ' cols is never assigned in this routine, so it stays at zero, this loop does not run, and
        ' row 0 gets no column numbers.
        For i = 0 To (cols - 1)
            dg.Rows(0).Cells(i).Value = (i + 1)
        Next

        ' Wider columns go to particulars, AGT INV and ESC AMT, which hold the longest text. All
        ' others use 150.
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
    ''' Entry point for the all-vouchers advance receipt report. It shows the period on lbl and
    ''' delegates the grid filling to ar_AdvancepaymentAll, passing a new table named SaleTable and
    ''' a set of option flags.
    ''' </summary>
    Public Sub ar_AdvancepaymentAll_Main(ByVal frm1 As Object, dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)
        ' Errors are skipped line by line, so a failed company query or call still lets the
        ' connection close at the end.
        On Error Resume Next

        Dim conn As New OleDbConnection
        mdlCommon.pmsOpenConnection(conn)

        Dim dt As New DataTable
        Dim dtp As New DataTable       'partailly outstanding
        Dim dto As New DataTable
        Dim dtms As New DataTable
        Dim cols As Integer
        Dim noleft, noRight As Boolean
        noleft = False
        noRight = False
        Dim summ As Boolean = False
        Dim markNothingSold As Boolean = False
        Dim AreaWisa As Boolean = False
        Dim AdvAmt As Boolean = False
        Dim DadavAchha As Boolean = False
        dt = New DataTable
        dtp = New DataTable
        dto = New DataTable
        dtms = New DataTable
        dtms.Rows.Clear()
        dtms.Columns.Clear()
        ' Loads the company table into dtms. The reassignment replaces the empty table cleared
        ' just above.
        dtms = mdlCommon.pmsFillTable("Select * from company", conn)

        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "SaleTable"

        cols = 0
        ' Closes the customer/party selection form before the report is built.
        JK_FrmCusparty.Close()
        ' The caption shows JK_ModCommonForAll.cdt1 to cdt2 in day/month/year form, for example
        ' [01/04/2023 To 31/03/2024]. It does not use FromDate and ToDate.
        lbl.Text = " Advanced Receipt Report [All] From : [" & Format(JK_ModCommonForAll.cdt1, "dd/MM/yyyy") & " To " & Format(JK_ModCommonForAll.cdt2, "dd/MM/yyyy") & "]"
        ' cols and the local flags are all passed as zero or False. The remaining positional
        ' values are the literal True and False in the places shown.
        ar_AdvancepaymentAll(frm1, dtMain, dg, FromDate, ToDate, cols, summ, markNothingSold, AreaWisa, AdvAmt, True, noleft, noRight, False)

        ' Closes the connection opened at the top of this routine. The called report is not handed
        ' this connection.
        conn.Close()
    End Sub

End Module
