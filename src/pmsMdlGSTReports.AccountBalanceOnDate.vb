' Computes the balance of one ledger account as it stands at the start of a given day.
' ReturnBalance reads the party and company rows and the opening balance. Unless the financial
' year starts on or after that day, it then adds the debit-side totals and subtracts the
' credit-side totals of each transaction table, from the year start through the previous day. Some
' account codes also pick up whole-book totals from the purchase, transfer, sale, credit or debit
' tables. Every query goes through pmsFillTable on one OleDb connection, which the function opens
' itself and closes on success or error.
Imports System.Data.OleDb
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.SqlClient

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' acc is the party code matched against pcode, and cdtt is the day whose opening balance is
    ''' wanted. A showsale or showtout of 1 counts sales or transfers-out; any other value puts a
    ''' constant 0 in their place. The result is a Double held in an Object, positive when debits
    ''' exceed credits.
    ''' </summary>
    Public Function ReturnBalance(ByRef acc As Integer, ByRef cdtt As Date, Optional ByRef showsale As Object = 1, Optional ByRef showtout As Object = 1) As Object
        ' Any failing query or a missing first row jumps to DataFailed, which shows the message
        ' and leaves the result as Nothing.
        On Error GoTo DataFailed
        Dim cn As New OleDbConnection
        pmsOpenConnection(cn)
        ' dt and dt2a stay Nothing, so the party row and the company row are read below.
        Dim dt, dt2a As DataTable
        Dim dt1, dt2, dt2b, dt2e As New DataTable
        Dim dt3, dt4, dt5, dt6, dt7, dt8 As New DataTable
        Dim dt9, dt10, dt11, dt12 As New DataTable
        Dim dt13, dt14, dt15, dt16 As New DataTable
        Dim dt17, dt18, dt19, dt20 As New DataTable
        Dim frmdate, tdt As Date
        Dim accty As Integer
        Dim bcp, billtot, ocr, ocr1, tount, ptotal, tvtotal, oadjst, dropos As Double
        Dim olbillam, olbillam1, olbillam2, olbillam3 As Double
        Dim stsql As String
        Dim dt21, dt23 As New DataTable
        Dim ocr2, ocr3 As Double
        Dim ocr4, ocr5, ocr6 As Double
        Dim ocr7, ocr8, ocr9, ocr10, ocr11, ocr12 As Double
        Dim q1, q2 As New DataTable
        ' i is never changed, so every Rows(i) below reads row 0, the single row an aggregate SUM
        ' query returns.
        Dim i As Integer
        ocr1 = 0
        ocr2 = 0
        ocr5 = 0
        olbillam2 = 0
        bcp = 0
        billtot = 0
        dropos = 0
        If IsNothing(dt) = False Then
            dt23 = dt.Clone
        Else
            stsql = "select * from party where pcode=" & acc & " order by pname"
            dt23 = pmsFillTable(stsql, cn)
        End If
        If IsNothing(dt2a) = False Then
            dt11 = dt2a.Clone
        Else
            stsql = "select * from company"
            dt11 = pmsFillTable(stsql, cn)
        End If

        ' With no party row for acc, nothing is computed and the function returns Nothing.
        If dt23.Rows.Count > 0 Then
            accty = dt23.Rows(i)("accounttype")
            ' The range ends the day before cdtt, so transactions dated on cdtt itself are left
            ' out. If cdtt is the 10th, the range runs through the 9th.
            tdt = cdtt.AddDays(-1)
            frmdate = dt11.Rows(i)("yearfrom")
            ' txcNum turns the two opening columns into numbers; a party with 500 debit and 200
            ' credit opening starts at 300.
            dropos = txcNum(dt23.Rows(i)("dropening")) - txcNum(dt23.Rows(i)("cropening"))
            If acc = 4 Then
                dt1 = pmsFillTable("Select sum((quantity+quantityfree) *purchaserate) As ss2 from prodstockopening ", cn)
                ' SUM over no rows gives DBNull, which IsNumeric rejects, so an empty stock table
                ' adds nothing.
                If IsNumeric(dt1.Rows(i)("ss2")) = True Then
                    ' Format rounds to two decimals and returns text, which Option Strict Off
                    ' converts back to a number for the addition; 1234.567 becomes 1234.57.
                    dropos = dropos + Format(dt1.Rows(i)("ss2"), "#########0.00")
                End If
            End If
            ' When the year starts on or after cdtt there is no range to scan, so only the opening
            ' balance is returned, and the connection is still open at this exit.
            If frmdate >= cdtt Then
                bcp = dropos
                ReturnBalance = bcp
                Exit Function
            End If
            ' Party totals for sales, transfers, purchases and credit and debit notes are read
            ' only for account types 1 and 2; for other types these stay 0.
            If dt23.Rows(i)("accounttype") = 1 Or dt23.Rows(i)("accounttype") = 2 Then
                If showsale = 1 Then
                    ' The date is turned into text and rearranged by character position: positions
                    ' 4-5, then 1-2, then 7-10. When the text form is day/month/year, this yields
                    ' the month-day-year order that Access # literals read. The same pattern is
                    ' used in every query below.
                    dt2 = pmsFillTable("Select sum(sale.gross) As billtot from sale where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# And #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# And pcode = " & LTrim(Str(acc)), cn)
                Else
                    dt2 = pmsFillTable("Select 0 As billtot from sale where invno='0' and pcode = " & LTrim(Str(acc)), cn)
                End If

                If showtout = 1 Then
                    dt2b = pmsFillTable("select sum(transferout.gross) as billtot from transferout where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), cn)
                Else
                    dt2b = pmsFillTable("select 0 as billtot from transferout where invno='0'  and postinginaccount = true and pcode = " & LTrim(Str(acc)), cn)
                End If


                dt5 = pmsFillTable("select sum(purchase.invamt) as purtot from purchase where sdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and pcode = " & LTrim(Str(acc)), cn)

                dt7 = pmsFillTable("select sum(transferin.invamt) as purtot from transferin where sdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), cn)

                dt8 = pmsFillTable("select sum(credit.gross) as purtot from credit where creditdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true", cn)

                dt9 = pmsFillTable("select sum(debit.gross) as purtot from debit where creditdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)), cn)

                ' Each SUM returns one row whose value is DBNull when nothing matched, so DBNull
                ' is mapped to 0 before the figure is used.
                If IsDBNull(dt2.Rows(i)("billtot")) = True Then
                    billtot = 0
                Else
                    billtot = Format(dt2.Rows(i)("billtot"), "#########0.00")
                End If


                If IsDBNull(dt8.Rows(i)("purtot")) = True Then
                    ocr = 0
                Else
                    ocr = Format(dt8.Rows(i)("purtot"), "#########0.00")
                End If


                If IsDBNull(dt9.Rows(i)("purtot")) = True Then
                    ocr3 = 0
                Else
                    ocr3 = Format(dt9.Rows(i)("purtot"), "#########0.00")
                End If
                If IsDBNull(dt2b.Rows(i)("billtot")) = True Then
                    tount = 0
                Else
                    tount = Format(dt2b.Rows(i)("billtot"), "#########0.00")
                End If

                If IsDBNull(dt5.Rows(i)("purtot")) = True Then
                    ptotal = 0
                Else
                    ptotal = Format(dt5.Rows(i)("purtot"), "#########0.00")
                End If


                If IsDBNull(dt7.Rows(i)("purtot")) = True Then
                    tvtotal = 0
                Else
                    tvtotal = Format(dt7.Rows(i)("purtot"), "#########0.00")
                End If
            End If
            ocr4 = 0
            olbillam = 0
            ' Account code 2 adds book-wide purchase and posted transfer-in totals, with excise
            ' and kot added and product discount removed, without a pcode filter.
            If acc = 2 Then
                dt10 = pmsFillTable("select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#", cn)
                If IsDBNull(dt10.Rows(i)("puractot")) = False Then
                    ocr4 = Format(dt10.Rows(i)("puractot"), "#########0.00")
                End If

                dt12 = pmsFillTable("select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and postinginaccount = true ", cn)

                If IsDBNull(dt12.Rows(i)("puractot")) = False Then
                    ocr7 = Format(dt12.Rows(i)("puractot"), "#########0.00")
                End If

            Else
                ' For account code 6, a non-null purchase otheradj sum replaces the debit-note
                ' figure in oadjst, and its sign is dropped, so -150 and 150 both give 150.
                If acc = 6 Then
                    'debit
                    dt13 = pmsFillTable("select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and postinginaccount = true ", cn)
                    If IsDBNull(dt13.Rows(i)("puractot")) = False Then
                        oadjst = Format(dt13.Rows(i)("puractot"), "#########0.00")
                    End If
                    'prodadj
                    dt13 = pmsFillTable("select sum(purchase.otheradj) as puractot from purchase where sdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# ", cn)
                    If IsDBNull(dt13.Rows(i)("puractot")) = False Then
                        If dt13.Rows(i)("puractot") > 0 Then
                            oadjst = Format(dt13.Rows(i)("puractot"), "#########0.00")
                        Else
                            oadjst = Format(dt13.Rows(i)("puractot") * -1, "#########0.00")
                        End If

                    End If
                Else
                    ' Account code 7 adds the book-wide posted credit-note amounts, net of
                    ' discount, to the debit side through ocr6.
                    If acc = 7 Then
                        'credit
                        dt14 = pmsFillTable("select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and postinginaccount = true", cn)
                        If IsDBNull(dt14.Rows(i)("saleactot")) = False Then
                            ocr6 = Format(dt14.Rows(i)("saleactot"), "#########0.00")
                        End If
                    Else
                        ' Account code 3 collects book-wide sale and posted transfer-out totals
                        ' net of product discount. The showsale and showtout flags can zero them,
                        ' as they do for party sales above.
                        If acc = 3 Then
                            'Sale
                            If showsale = 0 Then
                                dt15 = pmsFillTable("select 0 as saleactot from sale where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#", cn)
                            Else
                                dt15 = pmsFillTable("select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#", cn)
                            End If

                            If IsDBNull(dt15.Rows(i)("saleactot")) = False Then
                                olbillam = Format(dt15.Rows(i)("saleactot"), "#########0.00")
                            End If
                            'Transferout
                            If showtout = 0 Then
                                dt16 = pmsFillTable("select 0 as saleactot from transferout where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and postinginaccount = true ", cn)
                            Else
                                dt16 = pmsFillTable("select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "# and postinginaccount = true ", cn)
                            End If

                            If IsDBNull(dt16.Rows(i)("saleactot")) = False Then
                                olbillam1 = Format(dt16.Rows(i)("saleactot"), "#########0.00")
                            End If
                        End If
                    End If
                End If
            End If
            Dim adjqln, adjqlt As String
            Dim dtjt As New DataTable
            ' Each list starts as '0' so the NOT IN clauses below never get an empty list.
            adjqln = "'0'"
            adjqlt = "'0'"
            ' These are the fromno values of adjustments tied to transfers-out not posted to
            ' accounts. The UNION also contributes a 0 row whenever ADJUSTVALUE has rows, so
            ' values 12 and 15 give '0','0','12','15'.
            stsql = "SELECT 0  AS FROMNO FROM ADJUSTVALUE UNION SELECT adjustvalue.fromno FROM adjustvalue LEFT JOIN transferout ON transferout.invno=adjustvalue.tono WHERE transferout.postinginaccount=false and UCASE(adjustvalue.totype)='TRANSFEROUT'"
            dtjt = pmsFillTable(stsql, cn)
            For n As Integer = 0 To dtjt.Rows.Count - 1
                If adjqln = "" Then
                    adjqln = "'" & dtjt.Rows(n)("FROMNO") & "'"
                Else
                    adjqln = adjqln & ",'" & dtjt.Rows(n)("FROMNO") & "'"
                End If
            Next

            ' The same list is built for unposted transfers-in. It excludes voucher entries below,
            ' while the transfer-out list excludes money entries.
            stsql = " SELECT 0  AS FROMNO FROM ADJUSTVALUE UNION SELECT adjustvalue.fromno FROM adjustvalue LEFT JOIN TRANSFERIN ON TRANSFERIN.invno=adjustvalue.tono WHERE TRANSFERIN.postinginaccount=false and UCASE(adjustvalue.totype)='TRANSFERIN'"
            dtjt = pmsFillTable(stsql, cn)
            For n As Integer = 0 To dtjt.Rows.Count - 1
                If adjqlt = "" Then
                    adjqlt = "'" & dtjt.Rows(n)("FROMNO") & "'"
                Else
                    adjqlt = adjqlt & ",'" & dtjt.Rows(n)("FROMNO") & "'"
                End If
            Next

            ' Money, voucher, journal, footer and mjournal detail rows are read for this party in
            ' both cramount and dramount. Only the money and voucher queries skip the adjustment
            ' numbers collected above.
            dt3 = pmsFillTable("select sum(moneydetail.cramount) as mfromtot from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#) and moneydetail.mno not in(" & adjqln & ") and moneydetail.pcode = " & LTrim(Str(acc)), cn)

            dt4 = pmsFillTable("select sum(moneydetail.dramount) as mtotot from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#)and moneydetail.mno not in(" & adjqln & ") and moneydetail.pcode = " & LTrim(Str(acc)), cn)

            dt6 = pmsFillTable("select sum(voucherdetail.cramount) as vfromtot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#)AND VOUCHERDETAIL.MNO NOT IN (" & adjqlt & ") and voucherdetail.pcode = " & LTrim(Str(acc)), cn)

            dt2e = pmsFillTable("select sum(voucherdetail.dramount) as vtotot from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#) AND VOUCHERDETAIL.MNO NOT IN (" & adjqlt & ") and voucherdetail.pcode = " & LTrim(Str(acc)), cn)

            dt17 = pmsFillTable("select sum(journaldetail.cramount) as vfromtot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#) and journaldetail.pcode = " & LTrim(Str(acc)), cn)

            dt18 = pmsFillTable("select sum(journaldetail.dramount) as vtotot from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#) and journaldetail.pcode = " & LTrim(Str(acc)), cn)

            dt19 = pmsFillTable("select sum(footerdetail.cramount) as vfromtot from footerdetail where (mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#) and footerdetail.pcode = " & LTrim(Str(acc)), cn)

            dt20 = pmsFillTable("select sum(footerdetail.dramount) as vtotot from footerdetail where (mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#) and footerdetail.pcode = " & LTrim(Str(acc)), cn)

            q1 = pmsFillTable("select sum(mjournaldetail.cramount) as vfromtot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#) and mjournaldetail.pcode = " & LTrim(Str(acc)), cn)

            q2 = pmsFillTable("select sum(mjournaldetail.dramount) as vtotot from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between #" & Mid(frmdate, 4, 2) & "-" & Mid(frmdate, 1, 2) & "-" & Mid(frmdate, 7, 4) & "# and #" & Mid(tdt, 4, 2) & "-" & Mid(tdt, 1, 2) & "-" & Mid(tdt, 7, 4) & "#) and mjournaldetail.pcode = " & LTrim(Str(acc)), cn)

            If IsDBNull(dt3.Rows(i)("mfromtot")) = True Then
                ocr1 = 0
            Else
                ocr1 = Format(dt3.Rows(i)("mfromtot"), "#########0.00")
            End If

            If IsDBNull(dt6.Rows(i)("vfromtot")) = True Then
                ocr2 = 0
            Else
                ocr2 = Format(dt6.Rows(i)("vfromtot"), "#########0.00")
            End If

            If IsDBNull(dt4.Rows(i)("mtotot")) = True Then
                ocr8 = 0
            Else
                ocr8 = Format(dt4.Rows(i)("mtotot"), "#########0.00")
            End If

            If IsDBNull(dt2e.Rows(i)("vtotot")) = True Then
                ocr9 = 0
            Else
                ocr9 = Format(dt2e.Rows(i)("vtotot"), "#########0.00")
            End If
            If IsDBNull(dt17.Rows(i)("vfromtot")) = True Then
                ocr5 = 0
            Else
                ocr5 = Format(dt17.Rows(i)("vfromtot"), "#########0.00")
            End If
            If IsDBNull(dt18.Rows(i)("vtotot")) = True Then
                ocr10 = 0
            Else
                ocr10 = Format(dt18.Rows(i)("vtotot"), "#########0.00")
            End If
            If IsDBNull(dt19.Rows(i)("vfromtot")) = True Then
                ocr11 = 0
            Else
                ocr11 = Format(dt19.Rows(i)("vfromtot"), "#########0.00")
            End If
            If IsDBNull(dt20.Rows(i)("vtotot")) = True Then
                ocr12 = 0
            Else
                ' This format string has one more # than the others, which does not change the
                ' two-decimal rounding.
                ocr12 = Format(dt20.Rows(i)("vtotot"), "##########0.00")
            End If
            If IsDBNull(q1.Rows(i)("vfromtot")) = True Then
                olbillam2 = 0
            Else
                olbillam2 = Format(q1.Rows(i)("vfromtot"), "#########0.00")
            End If
            If IsDBNull(q2.Rows(i)("vtotot")) = True Then
                olbillam3 = 0
            Else
                olbillam3 = Format(q2.Rows(i)("vtotot"), "##########0.00")
            End If
            ' Debit-side figures are the opening balance, sales, transfers-out, debit notes, the
            ' dramount sums, and the account-code totals ocr4, ocr7 and ocr6. Credit-side figures
            ' are the cramount sums, purchases, transfers-in, credit notes, oadjst, olbillam and
            ' olbillam1. For example, an opening of 1000, sales of 500 and money received of 300
            ' give 1200.
            bcp = Val(CStr(ocr8)) + Val(CStr(ocr9)) + Val(CStr(ocr10)) + Val(CStr(ocr12)) + Val(CStr(olbillam3)) + Val(CStr(billtot)) + Val(CStr(tount)) + Val(CStr(dropos)) + Val(CStr(ocr3)) + Val(CStr(ocr4)) + Val(CStr(ocr7)) + Val(CStr(ocr6)) _
                    - (Val(CStr(ocr1)) + Val(CStr(ocr2)) + Val(CStr(ocr5)) + Val(CStr(ocr11)) + Val(CStr(olbillam2)) + Val(CStr(ptotal)) + Val(CStr(tvtotal)) + Val(CStr(olbillam1)) + Val(CStr(olbillam)) + Val(CStr(ocr)) + Val(CStr(oadjst)))
            ' The connection is closed here only on the normal path. The early return above and
            ' the no-party case leave it open.
            If cn.State = ConnectionState.Open Then
                cn.Close()
                cn = Nothing
            Else
                cn = Nothing
            End If
            ReturnBalance = bcp
        End If
        Exit Function
DataFailed:
        ' The error path shows the message and closes the connection; the function's value stays
        ' Nothing.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        cn.Close()
    End Function

End Module
