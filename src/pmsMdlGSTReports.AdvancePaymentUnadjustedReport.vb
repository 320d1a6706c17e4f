' Builds advance-payment receipt reports in a DataGridView. The private routine reads advance
' receipts whose detail rows have paid = 0. It writes one grid row per receipt, looks up each
' receipt's bank/cash-side total and any adjustment links, then makes a second pass that spreads
' each amount into a per-mode column. The public routine prepares a connection, an empty table
' named SaleTable and the caption label, then hands off to ar_AdvpaymentAll. Both routines run
' under On Error Resume Next, so a failing statement is skipped and execution goes on. Date bounds
' P_Dt1/P_Dt2 and caption dates cdt1/cdt2 are declared outside these routines.
Imports System.Data
Imports System.Data.OleDb
Imports System.IO.Compression

Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Xml.XPath


Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Fills dg with the unadjusted advance-payment listing for the receipts returned by the main
    ''' query, using its own connection opened through pmsOpenConnection. Grid row i is written from
    ''' query row i throughout the first loop, so the grid must always hold more rows than the
    ''' current index.
    ''' </summary>
    Private Sub ar_AdvpaymentUnAdjusted(ByVal frm1 As Object, ByVal dtMain As DataTable, ByVal dg As DataGridView, ByVal FromDate As Date, ByVal ToDate As Date, ByVal artype As Integer, ByVal exemptrate As Boolean, ByVal nilrate As Boolean, ByVal nongstrate As Boolean, ByVal oninvdt As Boolean, Optional ByVal useCusParty As Boolean = True, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal pflag As Boolean = False)
        ' Any runtime error, for example reading Rows(0) of an empty lookup result, skips only
        ' that statement, so a row can end up partly filled.
        On Error Resume Next
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        ' The data source is detached before rows and columns are cleared, because WinForms will
        ' not clear the rows of a bound grid directly.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        Dim qrystr As String
        Dim colcount As Integer
        Dim dt As New DataTable
        qrystr = ""
        Dim dt1 As DataTable = New DataTable, dtAmount, dtAdjust, dtDoc As DataTable
        Dim PayCashAmt As Double
        Dim PayChqamt As Double
        Dim PayCardAmt As Double
        Dim PayEscAmt As Integer
        Dim PayDraftAmt As Integer
        Dim accode As String
        Dim salespersonfilter As String = ""
        Dim s As String
        ' salespersonfilter, when non-empty, holds a comma-separated list that is placed inside an
        ' IN (...) clause and adds salesman-name ordering. Otherwise, receipts are ordered only by
        ' date and then numerically by receipt number.
        If salespersonfilter <> "" Then
            s = " and  money.SalesPersonNo in (" & salespersonfilter & ") order by  PARTY1.PNAME,MONEYDETAIL.[mdate],val(MONEYDETAIL.mno) "
        Else
            s = " order by MONEYDETAIL.[mdate],val(MONEYDETAIL.mno) "
        End If
        ' Joins each money detail line to its receipt header, to the party, and again to PARTY as
        ' PARTY1 for the salesperson's name. It keeps only advance receipts in the P_Dt1..P_Dt2
        ' range for parties of account type 1 whose detail is not marked paid. Dates are spliced
        ' between # delimiters in the Access/Jet style.
        qrystr = "SELECT moneydetail.*, [MONEY].MOP, [MONEY].MOPNO, [MONEY].MOPDATE, PARTY.PNAME,[MONEY].salespersonno,[money].narration , PARTY1.PNAME AS SALESMAN,[MONEY].MRECNO FROM ((moneydetail LEFT JOIN [MONEY] ON [MONEY].MNO=MONEYDETAIL.MNO)" & _
                " LEFT JOIN PARTY ON MONEYDETAIL.PCODE=PARTY.PCODE) LEFT JOIN PARTY AS PARTY1 ON [MONEY].salespersonno=PARTY1.PCODE where [MONEY].isAdvancePayment=1 and MONEYDETAIL.mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "# AND PARTY.ACCOUNTTYPE=1 and moneydetail.paid=0 " & s & " "


        ' dt1 drives the first loop, and each of its rows becomes the grid row with the same
        ' index.
        dt1 = pmsFillTable(qrystr, cn)

        dg.Rows.Add()

        ' The column keys "0" to "17" match the cell indexes used below; for example, cell 3 is
        ' AMT and cells 13 to 17 are the per-mode amount columns filled in the second pass.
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


        Dim acctype, aname As String
        Dim totalpend As Double

        Dim saleramt As Double
        Dim totalsaler As Double
        Dim invcheck As String = ""
        Dim billcheck As String = ""
        Dim totalbill As Long
        ' Every pass adds at least one grid row at the amount lookup near the end. Together with
        ' the two rows added before, this keeps dg.Rows(i) in range for the next iteration.
        For i As Integer = 0 To dt1.Rows.Count - 1
            ' Salesman grouping writes a subtotal row when the SALESMAN value changes after more
            ' than one bill. It then resets the per-salesman counters and adds a spacer row.
            If salespersonfilter <> "" Then
                aname = dt1.Rows(i)("SALESMAN").ToString
                If aname <> billcheck Then
                    If totalbill > 1 Then
                        dg.Rows(i).Cells(1).Value = "S Total : "
                        dg.Rows(i).Cells(3).Value = dt1.Rows(i)("stot")
                        dg.Rows.Add()
                    End If
                    totalsaler = 0
                    totalbill = 0
                    aname = dt1.Rows(i)("SALESMAN").ToString
                    dg.Rows.Add()
                End If
                billcheck = dt1.Rows(i)("SALESMAN").ToString
            End If
            dg.Rows(i).Cells(0).Value = dt1.Rows(i)("mdate").ToString
            ' acctype holds the receipt number (mno), not an account type. It is trimmed and
            ' reused as the key in the amount and adjustment lookups below.
            acctype = dt1.Rows(i)("mno").ToString
            accode = dt1.Rows(i)("acctype").ToString
            ' For credit-side detail lines, the party name fills PARTICULARS. The same receipt's
            ' total on parties of account type 16 or 17 is then queried.
            If accode = "Cr" Then
                dg.Rows(i).Cells(1).Value = dt1.Rows(i)("pname").ToString
                ' Sums dramount over detail lines of this receipt number whose party has account
                ' type 16 or 17, within the same date range. The result comes back as a single row
                ' named qa.
                qrystr = "select sum(dramount) as qa from moneydetail where  (mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & LTrim(RTrim(acctype)) & "'))"
                dtAmount = pmsFillTable(qrystr, cn)
                dg.Rows.Add()

                If dtAmount.Rows(0)("QA") = False Then
                    dg.Rows(i).Cells(3).Value = dtAmount.Rows(0)("qa").ToString
                    PayCashAmt += dtAmount.Rows(0)("qa").ToString
                    totalsaler += dtAmount.Rows(0)("qa").ToString
                End If
            End If

            ' Receipt numbers are shown with an "MRT-" prefix, so receipt 57 appears as MRT-57.
            dg.Rows(i).Cells(2).Value = "MRT-" & dt1.Rows(i)("mno").ToString
            ' Maps the one-letter mode of payment to its label: C Cash, D Draft, H Chq., E ECS, R
            ' Card. Every mode except cash also copies the instrument number and date. Any other
            ' letter leaves PAY MODE blank, which the second pass treats as no amount to
            ' distribute.
            If dt1.Rows(i)("mop").ToString = "C" Then
                dg.Rows(i).Cells(4).Value = "Cash"
            ElseIf dt1.Rows(i)("mop").ToString = "D" Then
                dg.Rows(i).Cells(4).Value = "Draft"
                dg.Rows(i).Cells(5).Value = dt1.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = dt1.Rows(i)("mopdate").ToString
            ElseIf dt1.Rows(i)("mop").ToString = "H" Then
                dg.Rows(i).Cells(4).Value = "Chq."
                dg.Rows(i).Cells(5).Value = dt1.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = dt1.Rows(i)("mopdate").ToString
            ElseIf dt1.Rows(i)("mop").ToString = "E" Then
                dg.Rows(i).Cells(4).Value = "ECS"
                dg.Rows(i).Cells(5).Value = dt1.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = dt1.Rows(i)("mopdate").ToString
            ElseIf dt1.Rows(i)("mop").ToString = "R" Then
                dg.Rows(i).Cells(4).Value = "Card"
                dg.Rows(i).Cells(5).Value = dt1.Rows(i)("mopno").ToString
                dg.Rows(i).Cells(6).Value = dt1.Rows(i)("mopdate").ToString
            End If

            ' When the detail line is marked paid, the linked adjustments are collected into three
            ' parallel comma-separated strings: document references, document dates and adjusted
            ' amounts.
            If dt1.Rows(i)("paid").ToString > 0 Then
                Dim straginv, strtype, strName As String
                straginv = ""
                strtype = ""
                strName = ""
                ' Selects adjustments that point to this receipt as their target with type 11, or
                ' as their source with type 15, in the order given by orderby.
                qrystr = "select adjustvalue.* from adjustvalue where ((tono ='" & LTrim(RTrim(acctype)) & "' and type=11) or " & _
                         "(fromno ='" & LTrim(RTrim(acctype)) & "' and type=15)) order by orderby"
                dtAdjust = pmsFillTable(qrystr, cn)
                dg.Rows.Add()
                Dim itm As Integer
                For itm = 0 To dtAdjust.Rows.Count - 1
                    If dtAdjust.Rows(itm)("Type").ToString = 11 Then
                        ' A separator is added only once the string already holds non-blank text,
                        ' so the first entry has no leading comma.
                        If Len(LTrim(RTrim(straginv))) > 0 Then
                            straginv = straginv & ","
                        End If
                        If Len(LTrim(RTrim(strName))) > 0 Then
                            strName = strName & ","
                        End If
                        ' Type-11 rows take the reference from fromno. An opening-balance
                        ' reference gets an "O" prefix and its date from openingbalance. A blank
                        ' or Distribution reference gets a "D" prefix and its date from
                        ' SALE.invdate. Any other kind is added bare with no date. For example,
                        ' Opening 12 for 500 followed by Distribution 45 for 300 gives "O12,D45"
                        ' and "500,300".
                        If dtAdjust.Rows(itm)("totype").ToString = "Opening" Then
                            straginv = straginv & "O" & LTrim(RTrim(dtAdjust.Rows(itm)("fromno").ToString))


                            aname = dtAdjust.Rows(itm)("fromno").ToString
                            qrystr = "select openingbalance.* from openingbalance where no1='" & LTrim(RTrim(aname)) & "' and type='Distribution'"
                            dtDoc = pmsFillTable(qrystr, cn)
                            dg.Rows.Add()

                            strName = strName & Format(CDate(dtDoc.Rows(0)("date")), "")

                        ElseIf dtAdjust.Rows(itm)("totype").ToString = "" Or dtAdjust.Rows(itm)("totype").ToString = "Distribution" Then
                            ' A blank totype is treated the same as Distribution.
                            straginv = straginv & "D" & LTrim(RTrim(dtAdjust.Rows(itm)("fromno").ToString))

                            qrystr = "SELECT * FROM SALE WHERE SALE.INVNO='" & dtAdjust.Rows(itm)("fromno").ToString & "'"

                            dtDoc = pmsFillTable(qrystr, cn)
                            dg.Rows.Add()
                            strName = strName & Format(CDate(dtDoc.Rows(0)("invdate")), "")

                        Else
                            straginv = straginv & LTrim(RTrim(dtAdjust.Rows(itm)("fromno").ToString))
                        End If
                        If Len(LTrim(RTrim(strtype))) > 0 Then
                            strtype = strtype & ","
                        End If
                        strtype = strtype & dtAdjust.Rows(itm)("amount").ToString

                    ElseIf dtAdjust.Rows(itm)("Type").ToString = 4 Then
                        ' Type-4 rows follow the same pattern but read the reference from tono.
                        ' They match "opening" in lowercase and accept only "Distribution", not
                        ' blank, for the "D" prefix.
                        If Len(LTrim(RTrim(straginv))) > 0 Then
                            straginv = straginv & ","
                        End If
                        If Len(LTrim(RTrim(strName))) > 0 Then
                            strName = strName & ","
                        End If
                        If dtAdjust.Rows(itm)("totype").ToString = "opening" Then
                            straginv = straginv & "O" & LTrim(RTrim(dtAdjust.Rows(itm)("tono").ToString))
                            aname = dtAdjust.Rows(itm)("tono").ToString
                            qrystr = "select openingbalance.* from openingbalance where no1='" & LTrim(RTrim(aname)) & "' and type='Distribution'"

                            dtDoc = pmsFillTable(qrystr, cn)
                            dg.Rows.Add()
                            strName = strName & Format(CDate(dtDoc.Rows(0)("date").ToString), "")

                        ElseIf dtAdjust.Rows(itm)("totype").ToString = "Distribution" Then
                            straginv = straginv & "D" & LTrim(RTrim(dtAdjust.Rows(itm)("tono").ToString))

                            qrystr = "SELECT * FROM SALE WHERE SALE.INVNO ='" & dtAdjust.Rows(itm)("tono").ToString & "'"

                            dtDoc = pmsFillTable(qrystr, cn)
                            dg.Rows.Add()
                            strName = strName & Format(CDate(dtDoc.Rows(0)("invdate").ToString), "")
                        Else
                            straginv = straginv & LTrim(RTrim(dtAdjust.Rows(itm)("tono").ToString))
                        End If
                        If Len(LTrim(RTrim(strtype))) > 0 Then
                            strtype = strtype & ","
                        End If
                        ' Type-4 amounts go through Val before formatting, whereas type-11 amounts
                        ' are added as their raw text.
                        strtype = strtype & Format(Val(dtAdjust.Rows(itm)("amount").ToString), "")
                    End If
                Next
                ' The three joined strings land in AGT INV, INV DATE and INV AMT.
                dg.Rows(i).Cells(7).Value = straginv
                dg.Rows(i).Cells(8).Value = strName
                dg.Rows(i).Cells(9).Value = strtype

            End If
            If IsDBNull(dt1.Rows(i)("Narration").ToString) = False Then
                dg.Rows(i).Cells(10).Value = dt1.Rows(i)("narration").ToString
            End If
            ' This is the same account-type 16/17 sum as the credit-side lookup. It runs for every
            ' row, so its result in AMT replaces whatever the credit branch wrote in cell 3.
            qrystr = "select sum(dramount) as qa from moneydetail where  (mdate between # " & P_Dt1 & "# and # " & P_Dt2 & "#  and (pcode in (select party.pcode from party where (accounttype=16 or accounttype=17)) and mno='" & LTrim(RTrim(acctype)) & "'))"

            dtAmount = pmsFillTable(qrystr, cn)
            dg.Rows.Add()


            dg.Rows(i).Cells(3).Value = dtAmount.Rows(0)("qa").ToString
            ' MBOOK NO is filled from MRECNO.
            dg.Rows(i).Cells(12).Value = IIf(IsDBNull(dt1.Rows(i)("mrecno").ToString), "", dt1.Rows(i)("mrecno").ToString)
            ' totalbill counts receipts since the last salesman change; the subtotal check reads
            ' it.
            totalbill = totalbill + 1


        Next

        ' Only the grid contents carry into the second pass; the per-mode running totals start
        ' again from zero here.
        PayCashAmt = 0
        Dim tot As Integer = 1
        PayChqamt = 0
        PayEscAmt = 0
        PayDraftAmt = 0
        ' This second pass walks the grid rows and copies AMT into the column for its mode. Cheque
        ' rows and any other non-blank mode go to CHQ AMT.
        For i As Integer = 0 To dg.Rows.Count - 1
            ' The comparisons test the PAY MODE text set in the first loop, so those labels must
            ' stay in step with these strings.
            If dg.Rows(i).Cells(4).Value = "Cash" Then
                dg.Rows(i).Cells(13).Value = dg.Rows(i).Cells(3).Value
                PayCashAmt = PayCashAmt + dg.Rows(i).Cells(3).Value
            ElseIf dg.Rows(i).Cells(4).Value = "Card" Then
                dg.Rows(i).Cells(15).Value = dg.Rows(i).Cells(3).Value
                PayCardAmt = PayCardAmt + dg.Rows(i).Cells(3).Value
            ElseIf dg.Rows(i).Cells(4).Value = "ECS" Then
                dg.Rows(i).Cells(16).Value = dg.Rows(i).Cells(3).Value
                PayEscAmt = PayEscAmt + dg.Rows(i).Cells(3).Value
            ElseIf dg.Rows(i).Cells(4).Value = "Draft" Then
                dg.Rows(i).Cells(17).Value = dg.Rows(i).Cells(3).Value
                ' PayEscAmt and PayDraftAmt are Integer, so each running sum is rounded to a whole
                ' number on assignment. For example, 0 + 250.5 stores 250.
                PayDraftAmt = PayDraftAmt + dg.Rows(i).Cells(3).Value
            Else
                ' A row whose PARTICULARS starts with "Total-" receives all five running totals
                ' and then resets them. Each such row therefore shows only the amounts since the
                ' previous total row.
                If Left(dg.Rows(i).Cells(1).Value, 6) = "Total-" Then

                    dg.Rows(i).Cells(13).Value = PayCashAmt.ToString
                    dg.Rows(i).Cells(14).Value = PayChqamt.ToString
                    dg.Rows(i).Cells(15).Value = PayCardAmt.ToString
                    dg.Rows(i).Cells(16).Value = PayEscAmt.ToString
                    dg.Rows(i).Cells(17).Value = PayDraftAmt.ToString
                    PayCashAmt = 0
                    PayChqamt = 0
                    PayCardAmt = 0
                    PayEscAmt = 0
                    PayDraftAmt = 0
                Else
                    ' Only a non-blank mode reaches CHQ AMT, so rows without a payment mode add
                    ' nothing to any total.
                    If dg.Rows(i).Cells(4).Value <> "" Then
                        dg.Rows(i).Cells(14).Value = dg.Rows(i).Cells(3).Value
                        PayChqamt = PayChqamt + dg.Rows(i).Cells(3).Value
                    End If
                End If
            End If
        Next
        ' Writes 1-based column numbers into the first grid row for the first colcount columns.
        For i As Integer = 0 To colcount - 1
            dg.Rows(0).Cells(i).Value = i + 1
        Next
        ' PARTICULARS, AGT INV and DRAFT AMT are set to 250 pixels; every other column is 150.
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
    ''' Entry point for the all-receipts advance payment report. It sets the caption on lbl and
    ''' delegates grid filling to ar_AdvpaymentAll with a fresh, empty table.
    ''' </summary>
    Public Sub ar_AdvpaymentAll_Main(ByVal frm1 As Object, ByVal dg As DataGridView, ByVal lbl As Label, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal defval As Integer = 1)
        ' Errors are suppressed here too, so a failed company lookup or form close does not stop
        ' the report call.
        On Error Resume Next
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        Dim dtMain As DataTable = New DataTable
        Dim dtmainAdjust As DataTable = New DataTable
        Dim dtmainrtdr As DataTable = New DataTable
        Dim dttmp As DataTable = New DataTable
        Dim i As Integer
        Dim sgstcgst As Boolean = False
        Dim nongstrate As Boolean = False
        Dim shortnow As Boolean = False
        Dim oninvdt As Boolean = False
        Dim artype As Integer
        Dim lcr As Boolean = False
        Dim rateflag As Boolean = False
        Dim sgst As Boolean = False

        dtMain = New DataTable
        dtmainAdjust = New DataTable
        dtmainrtdr = New DataTable
        dttmp = New DataTable

        dttmp.Rows.Clear()
        dttmp.Columns.Clear()
        ' Loads the company table through the same connection; the caption and the call below do
        ' not read it.
        dttmp = pmsFillTable("Select * from company", cn)
        Dim dtg As DataTable = New DataTable
        dtg.Clear()
        dtg.Columns.Clear()
        dtg = New DataTable
        ' The table passed on is empty apart from its name, SaleTable.
        dtg.TableName = "SaleTable"
        artype = 0
        ' The JK_FrmCusparty form is closed before the report is built.
        JK_FrmCusparty.Close()
        ' The caption dates are formatted day/month/year from cdt1 and cdt2, independent of the
        ' FromDate and ToDate arguments.
        lbl.Text = " Advance Payment Report [All] From : [" & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy") & "]"
        ' artype is 0 and every flag passed here is False except the one True argument, so
        ' ar_AdvpaymentAll runs with a fixed option set.
        ar_AdvpaymentAll(frm1, dtg, dg, FromDate, ToDate, artype, nongstrate, sgst, sgstcgst, oninvdt, True, rateflag, lcr, False)
        ' The connection opened at the start is closed only after the report call returns.
        cn.Close()

        Exit Sub


    End Sub


End Module
