' Builds the "documents issued" section of a GSTR-1 report by running Jet/Access SQL through
' pmsFillTable on the given OleDb connection. Each document kind gets one labelled row in dtMain,
' holding the first number, last number, document count and (for sales only) cancelled count
' within the period. The kinds are outward invoices, reverse-charge inward vouchers, debit and
' credit notes, receipt, payment and refund vouchers, and two kinds of delivery challan. Sales and
' credit notes get one row per bill series, with the series name prefixed to the numbers, whenever
' the billseries table has any rows; a few rows carry only a label. Running totals of all counts
' are then written into the row at index 1 of dtMain, and the table is named DOCS DETAIL and added
' to gsthsn.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports brimeRa.JK_ModCommonForAll
Imports System.Data.OleDb
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports

    '19-Aug-2021
    Private Sub MR_PrepairDataTableWithqueryGSTR12_Vr1_5(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDbConnection)

        ' Under On Error Resume Next a failing statement is skipped and execution carries on with
        ' the next one. For example, reading Rows(0) from a lookup that returned no rows just
        ' leaves that cell unset, and the row is still added. dtMain must already have at least
        ' five columns: 0 label, 1 first number, 2 last number, 3 document count, 4 cancelled
        ' count.
        On Error Resume Next


        Dim dtBillSeries As New DataTable
        Dim dtTemp As New DataTable
        Dim dtT2 As New DataTable
        Dim dtPos As New DataTable
        Dim dRw As DataRow

        Dim dtTemp1 As New DataTable
        Dim dtTemp2 As New DataTable
        Dim dtTemp3 As New DataTable
        Dim dtTemp4 As New DataTable
        Dim dtTemp5 As New DataTable
        Dim dtPR As New DataTable

        ' tCount6 accumulates the document count of every row added below and tCount7 the
        ' cancelled counts; both are written into row index 1 of dtMain at the end. tCount5 holds
        ' the number of reverse-charge vouchers in the period.
        Dim tCount5, tCount6, tCount7 As Double
        ' InvCount1 is the index into the series list in both series loops and is reset to zero
        ' before the second one.
        Dim InvCount1, InvCount2 As Integer
        Dim Qry1, Qry2, Qry3, Qry4, Qry5, Qry6 As String
        Dim dtTax As New DataTable
        Dim dtTaxSTr As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        ' Cnt is set by each section's checks and decides whether that section appends its row.
        Dim Cnt As Boolean = False

        dtTax = pmsFillTable("Select * from taxplan", asCon)
        dtTaxSTr = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)

        ' The FromDate and ToDate arguments are overwritten with P_Dt1 and P_Dt2, so every query
        ' below uses those two values as the period regardless of what the caller passed.
        FromDate = P_Dt1
        ToDate = P_Dt2
        InvCount2 = 0
        InvCount1 = 0
        tCount6 = 0
        tCount7 = 0


        ' A billseries count above zero switches sales into per-series mode; with no series, a
        ' single combined sales row is written instead.
        Qry1 = "select COUNT(seriesname)as sries from billseries"
        dtBillSeries = pmsFillTable(Qry1, asCon)
        If Val(dtBillSeries.Rows(0).Item("sries").ToString) > 0 Then

            Qry1 = ""


            ' dtBillSeries is released and reused to hold the distinct series names found in the
            ' period.
            dtBillSeries.Dispose()

            ' Dates are embedded as Jet # literals. The escaped slashes in MM\/dd\/yyyy keep a
            ' literal slash whatever the current culture, so 5 Aug 2021 becomes #08/05/2021#.
            ' BETWEEN includes both end dates.
            Qry1 = "select distinct seriesname from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            ' Series names come from the sales actually dated in the period, so a series with no
            ' sales in the range produces no row at all.
            dtBillSeries = pmsFillTable(Qry1, asCon)


            ' One row per series, with first and last csno each prefixed by the series name. For
            ' example, series A with csno running 1 to 57 gives A1 and A57.
            While InvCount1 <= dtBillSeries.Rows.Count - 1
                ' Single quotes in the series name are doubled so the name stays inside the SQL
                ' string literal.
                Qry2 = "select min(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString, "'", "''") & "'"
                dtTemp1 = pmsFillTable(Qry2, asCon)
                If dtTemp1.Rows.Count > 0 Then
                    ' The argument is a String, so IsDBNull returns False and the decision rests
                    ' on the length check below. That length is zero only when both the series
                    ' name and the minimum csno are empty.
                    If IsDBNull(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString & dtTemp1.Rows(0).Item("Inv").ToString) = False Then
                        If Len(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString() & dtTemp1.Rows(0).Item("Inv").ToString()) > 0 Then
                            Cnt = True
                        Else
                            Cnt = False
                        End If
                    Else
                        Cnt = False
                    End If
                Else
                    Cnt = False
                End If
                If Cnt = True Then
                    dRw = dtMain.NewRow()
                    dRw(0) = "Invoices for outward supply"
                    dRw(1) = dtBillSeries.Rows(InvCount1).Item("seriesname").ToString() & dtTemp1.Rows(0).Item("Inv").ToString()

                    Qry3 = "select max(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString, "'", "''") & "'"
                    dtTemp3 = pmsFillTable(Qry3, asCon)

                    dRw(2) = dtBillSeries.Rows(InvCount1).Item("seriesname").ToString() & dtTemp3.Rows(0).Item("Inv").ToString()

                    Qry4 = "select count(invno)as tot from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString, "'", "''") & "'"
                    dtTemp4 = pmsFillTable(Qry4, asCon)
                    dRw(3) = dtTemp4.Rows(0).Item("tot")
                    ' Val of the text form turns an empty count into 0 instead of raising an
                    ' error, keeping the running total numeric.
                    tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())

                    ' Only rows with cancel='Y' are counted, so column 4 holds the cancelled
                    ' invoices of this series. Sales is the only section that contributes anything
                    ' to tCount7.
                    Qry5 = "select count(cancel) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString, "'", "''") & "' and  cancel='Y'"
                    dtTemp5 = pmsFillTable(Qry5, asCon)
                    dRw(4) = dtTemp5.Rows(0).Item("Inv")
                    tCount7 = tCount7 + Val(dtTemp5.Rows(0).Item("Inv").ToString())

                    dtMain.Rows.Add(dRw)

                End If
                InvCount1 = InvCount1 + 1
            End While

            ' Query strings and Cnt are cleared before the next section; every later section
            ' assigns Cnt in each branch before reading it.
            Qry2 = ""
            Qry1 = ""
            Qry3 = ""
            Qry4 = ""
            Qry5 = ""
            Qry6 = ""

            Cnt = False

        Else

            ' Without bill series the whole period's sales form one row, with bare csno values as
            ' first and last numbers.
            Qry2 = "select min(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtTemp1 = pmsFillTable(Qry2, asCon)
            If dtTemp1.Rows.Count > 0 Then
                ' MIN over no matching rows still returns one row, holding Null, so this DBNull
                ' check is what skips the sales row when the period has no sales.
                If IsDBNull(dtTemp1.Rows(0).Item("inv")) = False Then
                    If Len(dtTemp1.Rows(0).Item("inv")) > 0 Then
                        Cnt = True
                    Else
                        Cnt = False
                    End If
                Else
                    Cnt = False
                End If
            Else
                Cnt = False
            End If
            If Cnt = True Then
                dRw = dtMain.NewRow()
                dRw(0) = "Invoices for outward supply"
                dRw(1) = dtTemp1.Rows(0).Item("inv")

                Qry3 = "select max(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtTemp3 = pmsFillTable(Qry3, asCon)

                dRw(2) = dtTemp3.Rows(0).Item("Inv")

                Qry4 = "select count(invno)as tot from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtTemp4 = pmsFillTable(Qry4, asCon)
                dRw(3) = dtTemp4.Rows(0).Item("tot")
                tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())

                Qry5 = "select count(cancel) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and cancel='Y'"
                dtTemp5 = pmsFillTable(Qry5, asCon)
                dRw(4) = dtTemp5.Rows(0).Item("Inv")
                tCount7 = tCount7 + Val(dtTemp5.Rows(0).Item("Inv").ToString())

                dtMain.Rows.Add(dRw)

            End If

            Qry2 = ""
            Qry1 = ""
            Qry3 = ""
            Qry4 = ""
            Qry5 = ""
            Qry6 = ""

            Cnt = False

        End If
        'inword
        Qry4 = "select count(mno)as tot from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        ' Reverse-charge vouchers (ReverseChargeBasis=1) are counted first; when there are none,
        ' the inward section is skipped and no row appears for it.
        dtTemp4 = pmsFillTable(Qry4, asCon)
        tCount5 = 0
        tCount5 = dtTemp4.Rows(0).Item("tot")

        Qry4 = ""
        dtTemp4.Dispose()

        If tCount5 > 0 Then

            ' val(mno) makes Jet compare voucher numbers numerically. Values 7, 9 and 12 give 7 as
            ' minimum and 12 as maximum, where text order would rank 12 lowest.
            Qry2 = "select min(val(mno)) as invno from  voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtTemp1 = pmsFillTable(Qry2, asCon)

            If dtTemp1.Rows.Count > 0 Then
                ' The IIf yields VHR- followed by the number, or an empty string when the number
                ' is empty. That result is never DBNull, so Cnt depends on its length alone.
                If IsDBNull(IIf(IsDBNull(dtTemp1.Rows(0).Item("InvNo").ToString) = False And dtTemp1.Rows(0).Item("InvNo").ToString <> "", "VHR-" & dtTemp1.Rows(0).Item("InvNo").ToString, "")) = False Then
                    If Len(IIf(IsDBNull(dtTemp1.Rows(0).Item("InvNo").ToString) = False And dtTemp1.Rows(0).Item("InvNo").ToString <> "", "VHR-" & dtTemp1.Rows(0).Item("InvNo").ToString, "")) > 0 Then
                        Cnt = True
                    Else
                        Cnt = False
                    End If
                Else
                    Cnt = False
                End If
            Else
                Cnt = False
            End If

            If Cnt = True Then
                dRw = dtMain.NewRow()
                dRw(0) = "Invoices for inward supply from unregistered person"
                ' VB's IIf evaluates both branches before choosing one; for a minimum of 7 the
                ' stored value is VHR-7.
                dRw(1) = IIf(IsDBNull(dtTemp1.Rows(0).Item("InvNo").ToString) = False And dtTemp1.Rows(0).Item("InvNo").ToString <> "", "VHR-" & dtTemp1.Rows(0).Item("InvNo").ToString, "")
                Qry3 = "select max(val(mno)) as inv from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtTemp3 = pmsFillTable(Qry3, asCon)
                dRw(2) = IIf(IsDBNull(dtTemp3.Rows(0).Item("Inv").ToString) = False And dtTemp3.Rows(0).Item("Inv").ToString <> "", "VHR-" & dtTemp3.Rows(0).Item("Inv").ToString, "")

                Qry4 = "select count(mno)as tot from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtTemp4 = pmsFillTable(Qry4, asCon)
                dRw(3) = dtTemp4.Rows(0).Item("tot")
                tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())
                ' These document kinds have no cancellation figure, so column 4 is 0 and tCount7
                ' keeps its value.
                dRw(4) = 0
                tCount7 = tCount7 + 0


                dtMain.Rows.Add(dRw)


            End If

            Qry2 = ""
            Qry1 = ""
            Qry3 = ""
            Qry4 = ""
            Qry5 = ""
            Qry6 = ""

            Cnt = False

        End If
        ' This row is always added, whatever the data, with only the label filled in and the
        ' number and count columns left empty.
        dRw = dtMain.NewRow()
        dRw(0) = "Revised Invoice"
        dtMain.Rows.Add(dRw)

        ' Debit notes come from the debit table, dated by creditdate and ordered by val(csno).
        ' They always form one row for the whole period, with no series handling.
        Qry2 = "select min(val(csno)) as invno from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtTemp1 = pmsFillTable(Qry2, asCon)

        If Val(dtTemp1.Rows.Count) > 0 Then
            If IsDBNull(dtTemp1.Rows(0).Item("InvNo")) = False Then
                If Len(dtTemp1.Rows(0).Item("InvNo")) > 0 Then
                    Cnt = True
                Else
                    Cnt = False
                End If
            Else
                Cnt = False
            End If
        Else
            Cnt = False
        End If
        If Cnt = True Then
            dRw = dtMain.NewRow()
            dRw(0) = "Debit Note"
            dRw(1) = dtTemp1.Rows(0).Item("InvNo")

            Qry3 = "select max(val(csno)) as inv from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtTemp3 = pmsFillTable(Qry3, asCon)

            dRw(2) = dtTemp3.Rows(0).Item("Inv")

            ' The count is taken over creditno while first and last use csno. COUNT of a column
            ' leaves out rows where that column is Null.
            Qry4 = "select count(creditno)as tot from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtTemp4 = pmsFillTable(Qry4, asCon)
            dRw(3) = dtTemp4.Rows(0).Item("tot")
            tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())
            dRw(4) = 0
            tCount7 = tCount7 + 0


            dtMain.Rows.Add(dRw)

        End If

        Qry2 = ""
        Qry1 = ""
        Qry3 = ""
        Qry4 = ""
        Qry5 = ""
        Qry6 = ""

        Cnt = False
        ' InvCount1 still holds the end index of the sales loop, so it must go back to zero or the
        ' credit-note loop would start past some series.
        InvCount1 = 0
        Qry1 = "select count(seriesname) as sries from billseries"
        dtBillSeries = pmsFillTable(Qry1, asCon)
        If Val(dtBillSeries.Rows(0).Item("sries").ToString) > 0 Then

            Qry1 = ""


            dtBillSeries.Dispose()

            ' Credit notes repeat the sales pattern, one row per series when billseries has rows.
            ' Series names come from credit rows in the period, and no cancellations are reported.
            Qry1 = "select distinct seriesname from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            dtBillSeries = pmsFillTable(Qry1, asCon)


            While InvCount1 <= dtBillSeries.Rows.Count - 1
                Qry2 = "select min(csno) as InvNo  from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString, "'", "''") & "'"
                dtTemp1 = pmsFillTable(Qry2, asCon)
                If dtTemp1.Rows.Count > 0 Then
                    If IsDBNull(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString & dtTemp1.Rows(0).Item("InvNo").ToString) = False Then
                        If Len(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString() & dtTemp1.Rows(0).Item("InvNo").ToString()) > 0 Then
                            Cnt = True
                        Else
                            Cnt = False
                        End If
                    Else
                        Cnt = False
                    End If
                Else
                    Cnt = False
                End If
                If Cnt = True Then
                    dRw = dtMain.NewRow()
                    dRw(0) = "Credit Note"
                    ' For example, series CN with a minimum csno of 3 gives CN3.
                    dRw(1) = dtBillSeries.Rows(InvCount1).Item("seriesname").ToString() & dtTemp1.Rows(0).Item("InvNo").ToString()

                    Qry3 = "select max(csno) as inv from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString, "'", "''") & "'"
                    dtTemp3 = pmsFillTable(Qry3, asCon)

                    dRw(2) = dtBillSeries.Rows(InvCount1).Item("seriesname").ToString() & dtTemp3.Rows(0).Item("Inv").ToString()

                    Qry4 = "select count(creditno)as tot from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(dtBillSeries.Rows(InvCount1).Item("seriesname").ToString, "'", "''") & "'"
                    dtTemp4 = pmsFillTable(Qry4, asCon)
                    dRw(3) = dtTemp4.Rows(0).Item("tot")
                    tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())
                    dRw(4) = 0
                    tCount7 = tCount7 + 0

                    dtMain.Rows.Add(dRw)
                End If
                InvCount1 = InvCount1 + 1
            End While

            Qry2 = ""
            Qry1 = ""
            Qry3 = ""
            Qry4 = ""
            Qry5 = ""
            Qry6 = ""

            Cnt = False

        Else
            ' With no bill series, credit notes form a single row with bare csno values.
            Qry2 = "select min(csno) as invno from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtTemp1 = pmsFillTable(Qry2, asCon)
            If dtTemp1.Rows.Count > 0 Then
                If IsDBNull(dtTemp1.Rows(0).Item("InvNo")) = False Then
                    If Len(dtTemp1.Rows(0).Item("InvNo")) > 0 Then
                        Cnt = True
                    Else
                        Cnt = False
                    End If
                Else
                    Cnt = False
                End If
            Else
                Cnt = False
            End If
            If Cnt = True Then
                dRw = dtMain.NewRow()
                dRw(0) = "Credit Note"
                dRw(1) = dtTemp1.Rows(0).Item("InvNo")

                Qry3 = "select max(csno) as inv from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtTemp3 = pmsFillTable(Qry3, asCon)

                dRw(2) = dtTemp3.Rows(0).Item("Inv")

                Qry4 = "select count(creditno)as tot from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtTemp4 = pmsFillTable(Qry4, asCon)
                dRw(3) = dtTemp4.Rows(0).Item("tot")
                tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())
                dRw(4) = 0
                tCount7 = tCount7 + 0

                dtMain.Rows.Add(dRw)

            End If

            Qry2 = ""
            Qry1 = ""
            Qry3 = ""
            Qry4 = ""
            Qry5 = ""
            Qry6 = ""

            Cnt = False
        End If

        ' Receipt vouchers in [money] are ordered by csno but displayed by mno: the first csno in
        ' the period is found here and then mapped back to its mno. The brackets make money be
        ' read as a table name.
        Qry2 = "select min(csno) as invno from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtTemp1 = pmsFillTable(Qry2, asCon)

        If dtTemp1.Rows.Count > 0 Then
            If IsDBNull(dtTemp1.Rows(0).Item("invno")) = False Then
                ' When several rows share that csno, Rows(0) takes whichever one the query returns
                ' first.
                Qry3 = "select mno as invno2 from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and csno=" & dtTemp1.Rows(0).Item("invno")
                dtTemp3 = pmsFillTable(Qry3, asCon)

                ' Cnt becomes True only when the mno found for the first csno has text.
                If Len(dtTemp3.Rows(0).Item("InvNo2")) > 0 Then
                    Cnt = True
                Else
                    Cnt = False
                End If
            Else
                Cnt = False
            End If
        Else
            Cnt = False
        End If

        If Cnt = True Then
            dRw = dtMain.NewRow()
            dRw(0) = "Receipt Voucher"
            dRw(1) = dtTemp3.Rows(0).Item("InvNo2")

            Qry3 = ""
            dtTemp3.Dispose()

            Qry3 = "select max(csno) as inv from [money]  where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtTemp3 = pmsFillTable(Qry3, asCon)

            ' The last csno of the period is mapped to its mno by csno alone; this lookup has no
            ' date condition.
            Qry4 = "select mno as inv2 from [money] where csno=" & dtTemp3.Rows(0).Item("inv").ToString()
            dtTemp4 = pmsFillTable(Qry4, asCon)
            dRw(2) = dtTemp4.Rows(0).Item("Inv2")

            Qry4 = ""
            dtTemp4.Dispose()

            ' The receipt count covers mno values dated in the period; rows with a Null mno are
            ' not counted.
            Qry4 = "select count(mno)as tot from [money]  where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtTemp4 = pmsFillTable(Qry4, asCon)
            dRw(3) = dtTemp4.Rows(0).Item("tot")
            tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())
            dRw(4) = 0
            tCount7 = tCount7 + 0

            dtMain.Rows.Add(dRw)
        End If

        Qry2 = ""
        Qry1 = ""
        Qry3 = ""
        Qry4 = ""
        Qry5 = ""
        Qry6 = ""

        Cnt = False

        ' Payment vouchers use the same first/last lookup through AutoInc on the voucher table. It
        ' covers every voucher dated in the period, including any with ReverseChargeBasis=1 that
        ' the inward section also counted.
        Qry2 = "select min(AutoInc) as invno from voucher where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtTemp1 = pmsFillTable(Qry2, asCon)

        If dtTemp1.Rows.Count > 0 Then
            If IsDBNull(dtTemp1.Rows(0).Item("invno")) = False Then
                Qry3 = "select mno as invno2 from voucher where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND AutoInc=" & dtTemp1.Rows(0).Item("invno")
                dtTemp3 = pmsFillTable(Qry3, asCon)

                If Len(dtTemp3.Rows(0).Item("InvNo2")) > 0 Then
                    Cnt = True
                Else
                    Cnt = False
                End If
            Else
                Cnt = False
            End If
        Else
            Cnt = False
        End If

        If Cnt = True Then
            dRw = dtMain.NewRow()
            dRw(0) = "Payment Voucher"
            ' The displayed first number is the mno of the voucher with the lowest AutoInc, which
            ' need not be the lowest mno.
            dRw(1) = dtTemp3.Rows(0).Item("InvNo2")

            Qry3 = ""
            dtTemp3.Dispose()

            Qry3 = "select max(AutoInc) as inv from voucher  where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtTemp3 = pmsFillTable(Qry3, asCon)

            Qry4 = "select mno as inv2 from voucher where AutoInc=" & dtTemp3.Rows(0).Item("inv").ToString()
            dtTemp4 = pmsFillTable(Qry4, asCon)
            dRw(2) = dtTemp4.Rows(0).Item("Inv2")

            Qry4 = ""
            dtTemp4.Dispose()

            Qry4 = "select count(AutoInc)as tot from voucher  where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtTemp4 = pmsFillTable(Qry4, asCon)
            dRw(3) = dtTemp4.Rows(0).Item("tot")
            tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())
            dRw(4) = 0
            tCount7 = tCount7 + 0

            dtMain.Rows.Add(dRw)

        End If

        Qry2 = ""
        Qry1 = ""
        Qry3 = ""
        Qry4 = ""
        Qry5 = ""
        Qry6 = ""

        Cnt = False

        ' Refund vouchers are mjournal rows whose type contains REFUND anywhere, since instr
        ' returns its position or 0 when absent. They are ordered by AutoInc and displayed by mno.
        Qry2 = "select min(AutoInc) as invno from mjournal where  mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 "
        dtTemp1 = pmsFillTable(Qry2, asCon)

        If dtTemp1.Rows.Count > 0 Then
            If IsDBNull(dtTemp1.Rows(0).Item("invno")) = False Then
                Qry3 = "select mno as invno2 from mjournal where  mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 and AutoInc=" & dtTemp1.Rows(0).Item("invno")
                dtTemp3 = pmsFillTable(Qry3, asCon)

                If Len(dtTemp3.Rows(0).Item("InvNo2")) > 0 Then
                    Cnt = True
                Else
                    Cnt = False
                End If
            Else
                Cnt = False
            End If
        Else
            Cnt = False
        End If

        If Cnt = True Then
            dRw = dtMain.NewRow()
            dRw(0) = "Refund Voucher"
            dRw(1) = dtTemp3.Rows(0).Item("InvNo2")

            Qry3 = ""
            dtTemp3.Dispose()

            Qry3 = "select max(AutoInc) as inv from mjournal where mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 "
            dtTemp3 = pmsFillTable(Qry3, asCon)

            ' Unlike the receipt lookup, this mapping from AutoInc to mno keeps the date and
            ' REFUND conditions.
            Qry4 = "select mno as inv2 from mjournal where mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 and  AutoInc=" & dtTemp3.Rows(0).Item("inv").ToString()
            dtTemp4 = pmsFillTable(Qry4, asCon)
            dRw(2) = dtTemp4.Rows(0).Item("Inv2")

            Qry4 = ""
            dtTemp4.Dispose()

            Qry4 = "select count(mno)as tot from mjournal where mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 "
            dtTemp4 = pmsFillTable(Qry4, asCon)
            dRw(3) = dtTemp4.Rows(0).Item("tot")
            tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())

            ' Column 4 is never assigned for refunds, so it stays empty; tCount7 keeps its value.
            tCount7 = tCount7 + 0

            dtMain.Rows.Add(dRw)

        End If

        Qry2 = ""
        Qry1 = ""
        Qry3 = ""
        Qry4 = ""
        Qry5 = ""
        Qry6 = ""

        Cnt = False

        ' Delivery challans come from pack. Rows with challantype=2 go under the job-work label,
        ' each as one row using the numeric minimum and maximum of invno.
        Qry2 = "select min(val(invno)) as invno from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
        dtTemp1 = pmsFillTable(Qry2, asCon)

        If dtTemp1.Rows.Count > 0 Then
            If IsDBNull(dtTemp1.Rows(0).Item("InvNo")) = False Then
                If Len(dtTemp1.Rows(0).Item("InvNo")) > 0 Then
                    Cnt = True
                Else
                    Cnt = False
                End If
            Else
                Cnt = False
            End If
        Else
            Cnt = False
        End If

        If Cnt = True Then
            dRw = dtMain.NewRow()
            dRw(0) = "Delivery Challan for job work"
            dRw(1) = dtTemp1.Rows(0).Item("InvNo")
            Qry3 = "select max(val(invno)) as inv from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
            dtTemp3 = pmsFillTable(Qry3, asCon)
            dRw(2) = dtTemp3.Rows(0).Item("Inv")

            Qry4 = "select count(invno)as tot from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
            dtTemp4 = pmsFillTable(Qry4, asCon)
            dRw(3) = dtTemp4.Rows(0).Item("tot")
            tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())

            tCount7 = tCount7 + 0

            dtMain.Rows.Add(dRw)
        End If

        Qry2 = ""
        Qry1 = ""
        Qry3 = ""
        Qry4 = ""
        Qry5 = ""
        Qry6 = ""

        Cnt = False

        ' Same lookup for challantype=3 rows, reported under the supply-on-approval label.
        Qry2 = "select min(val(invno)) as invno from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
        dtTemp1 = pmsFillTable(Qry2, asCon)

        If dtTemp1.Rows.Count > 0 Then
            If IsDBNull(dtTemp1.Rows(0).Item("InvNo")) = False Then
                If Len(dtTemp1.Rows(0).Item("InvNo")) > 0 Then
                    Cnt = True
                Else
                    Cnt = False
                End If
            Else
                Cnt = False
            End If
        Else
            Cnt = False
        End If

        If Cnt = True Then
            dRw = dtMain.NewRow()
            dRw(0) = "Delivery Challan for supply on approval"
            dRw(1) = dtTemp1.Rows(0).Item("InvNo")

            Qry3 = "select max(val(invno)) as inv from pack  where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
            dtTemp3 = pmsFillTable(Qry3, asCon)
            dRw(2) = dtTemp3.Rows(0).Item("Inv")

            Qry4 = "select count(invno)as tot from pack  where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
            dtTemp4 = pmsFillTable(Qry4, asCon)
            dRw(3) = dtTemp4.Rows(0).Item("tot")
            tCount6 = tCount6 + Val(dtTemp4.Rows(0).Item("tot").ToString())

            tCount7 = tCount7 + 0

            dtMain.Rows.Add(dRw)
        End If

        Qry2 = ""
        Qry1 = ""
        Qry3 = ""
        Qry4 = ""
        Qry5 = ""
        Qry6 = ""

        Cnt = False

        ' The two remaining challan kinds are written as label-only rows, with no queries behind
        ' them.
        dRw = dtMain.NewRow()
        dRw(0) = "Delivery Challan in case of liquid gas"
        dtMain.Rows.Add(dRw)

        dRw = dtMain.NewRow()
        dRw(0) = "Delivery Challan in case other than by way of supply (excluding at S no. 9 to 11)"
        dtMain.Rows.Add(dRw)
        ' The totals go into the row at index 1, overwriting its columns 3 and 4. For example,
        ' sales series A with 40 invoices (2 cancelled), series B with 10, 3 credit notes and 5
        ' receipts give tCount6 = 58 and tCount7 = 2. If dtMain holds fewer than two rows, the
        ' assignment fails and is skipped.
        dtMain.Rows(1).Item(3) = tCount6
        dtMain.Rows(1).Item(4) = tCount7

        ' DataSet table names must be unique. If gsthsn already holds a DOCS DETAIL table, the Add
        ' raises an error that On Error Resume Next skips, and dtMain is not added.
        dtMain.TableName = "DOCS DETAIL"
        gsthsn.Tables.Add(dtMain)

    End Sub

End Module
