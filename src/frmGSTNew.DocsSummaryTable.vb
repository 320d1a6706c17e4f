' Builds a GST-style document summary from an OleDb database: for each kind of document (sales,
' credit notes, purchases, debit notes, challans, vouchers, journals and money receipts) it finds
' the first number, the last number and the count within a period. The single method adds one row
' per category to the caller's table, holding a description, the first and last number, a total, a
' cancelled count and a sort position. It then drops rows without a position, orders the rest by
' that position and returns a copy without it. Every query is built as a string from the period
' held in JK_ModCommonForAll and runs on the one connection passed in.
Partial Public Class frmGSTNew
    Inherits Form

    ''' <summary>
    ''' dtMain must already have at least six columns, one of them named sno, because rows are
    ''' filled by index 0 to 5 and the end of the method filters and sorts on sno. The rows appended
    ''' here stay in dtMain, and the value returned is a separate, sorted copy.
    ''' </summary>
    Private Function MR_PrepairDataTableWithqueryGSTR12(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDb.OleDbConnection) As DataTable
        ' On Error Resume Next skips any statement that fails, such as reading Rows(0) of an empty
        ' result or running a query the database rejects. The method carries on, so a category can
        ' be added with some columns left unset instead of the whole report stopping.
        On Error Resume Next
        ' These are late-bound Object counters. j indexes the series loops, p sums every
        ' category's total and k sums the cancelled sale invoices.
        Dim i, j, k, p As Object
        Dim nRow As DataRow

        ' These are scratch tables reused by every block: 13 holds the series lists, 12 the
        ' minimum, 14 the maximum, 15 the count and 16 the cancellations. 17 is only ever
        ' disposed.
        Dim dtMx12 As New DataTable
        Dim dtMx13 As New DataTable
        Dim dtMx14 As New DataTable
        Dim dtMx15 As New DataTable
        Dim dtMx16 As New DataTable
        Dim dtMx17 As New DataTable
        Dim stData As String = ""
        Dim strQuery1 As String = ""
        Dim stc As String = ""
        Dim sta As String = ""
        Dim stf As String = ""
        Dim std As String = ""


        ' Reloads the tax plan, tax structure, party and company tables into the shared mdlGSTR
        ' fields from this connection, replacing whatever they held before.
        mdlGSTR.dtTaxPlan = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        mdlGSTR.dtTaxStructure = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        mdlGSTR.dtParty = mdlCommon.pmsFillTable("select * from Party", asCon)
        mdlGSTR.dtCompany = mdlCommon.pmsFillTable("select * from Company", asCon)
        ' The period actually used is taken from JK_ModCommonForAll.P_Dt1 and P_Dt2, and the
        ' FromDate and ToDate arguments are overwritten. Callers must set those shared values
        ' before calling.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2
        i = 0
        j = 0
        k = 0
        p = 0
        '---------------------------- SALE 

        strQuery1 = "select COUNT(seriesname)as sries from billseries"

        ' The billseries count decides the layout of the sale section. Any series at all gives one
        ' row per series, with the series name prefixed to the numbers. No series gives one
        ' combined row.
        dtMx13 = mdlCommon.pmsFillTable(strQuery1, asCon)

        ' Val turns the count text into a number, so a missing or empty result reads as 0 and
        ' takes the Else branch.
        If Val(dtMx13.Rows(0).Item("sries").ToString()) > 0 Then
            strQuery1 = ""
            dtMx13.Dispose()

            ' Dates are written as Access date literals between # marks. The escaped slashes in
            ' MM\/dd\/yyyy stay literal whatever the machine's date separator is, and the month
            ' comes first, so day 5 of month 4 renders as 04/05/ followed by the year. BETWEEN
            ' includes both end dates.
            strQuery1 = "select distinct seriesname from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            dtMx13 = mdlCommon.pmsFillTable(strQuery1, asCon)

            ' One summary row is made per distinct series that has sales in the period. A series
            ' listed in billseries but with no sales in the range gets no row.
            While j <= dtMx13.Rows.Count - 1


                nRow = dtMain.NewRow
                nRow.Item(0) = "invoice for outward supply"
                ' The series name is embedded as a quoted SQL literal. Doubling each apostrophe
                ' keeps a name like A'B from closing the literal early.
                stData = "select min(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtMx13.Rows(j).Item("seriesname").ToString(), "'", "''") & "'"
                dtMx12 = mdlCommon.pmsFillTable(stData, asCon)

                ' The first number is the series name followed by the lowest csno. For example,
                ' series INV/ with csno 101 to 180 gives INV/101 here and INV/180 in column 2. The
                ' alias inv is read back as Inv; DataTable column lookup falls back to a
                ' case-insensitive match, which is why the mixed-case aliases throughout the
                ' method still resolve.
                nRow.Item(1) = dtMx13.Rows(j).Item("seriesname").ToString() & dtMx12.Rows(0).Item("Inv").ToString()

                stc = "select max(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtMx13.Rows(j).Item("seriesname").ToString(), "'", "''") & "'"
                dtMx14 = mdlCommon.pmsFillTable(stc, asCon)

                nRow.Item(2) = dtMx13.Rows(j).Item("seriesname").ToString() & dtMx14.Rows(0).Item("Inv").ToString()

                sta = "select count(invno)as tot from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtMx13.Rows(j).Item("seriesname").ToString(), "'", "''") & "'"
                dtMx15 = mdlCommon.pmsFillTable(sta, asCon)
                ' Column 3 is the number of sale rows in this series for the period, counted on
                ' invno. p keeps the running total over every category.
                nRow.Item(3) = dtMx15.Rows(0).Item("tot")
                p = p + Val(dtMx15.Rows(0).Item("tot").ToString())

                ' COUNT(cancel) with cancel='Y' counts only cancelled rows. Those rows are still
                ' included in the total in column 3, and k adds each series' cancellations.
                stf = "select count(cancel) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtMx13.Rows(j).Item("seriesname").ToString(), "'", "''") & "' and  cancel='Y'"
                dtMx16 = mdlCommon.pmsFillTable(stf, asCon)
                nRow.Item(4) = dtMx16.Rows(0).Item("Inv")

                ' Position 1 puts outward invoices first once the table is sorted.
                nRow.Item(5) = 1
                k = k + Val(dtMx16.Rows(0).Item("Inv").ToString())
                dtMain.Rows.Add(nRow)
                j = j + 1
            End While

            stData = ""
            strQuery1 = ""
            stc = ""
            sta = ""
            stf = ""
            std = ""

            ' Each block resets the query strings and disposes all scratch tables before the next
            ' block refills them.
            dtMx12.Dispose()
            dtMx13.Dispose()
            dtMx14.Dispose()
            dtMx15.Dispose()
            dtMx16.Dispose()
            dtMx17.Dispose()

        Else
            ' Without series, one row covers every sale in the period. The minimum and maximum
            ' csno are stored unprefixed, exactly as returned, so a period with no sales leaves
            ' them as DBNull.
            nRow = dtMain.NewRow
            nRow.Item(0) = "invoice for outward supply"
            stData = "select min(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtMx12 = mdlCommon.pmsFillTable(stData, asCon)
            nRow.Item(1) = dtMx12.Rows(0).Item("inv")
            stc = "select max(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
            nRow.Item(2) = dtMx14.Rows(0).Item("Inv")
            sta = "select count(invno)as tot from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

            nRow.Item(3) = dtMx15.Rows(0).Item("tot")
            p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
            ' Same cancellation count as the series branch, but across all sales in the period.
            stf = "select count(cancel) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and cancel='Y'"
            dtMx16 = mdlCommon.pmsFillTable(stf, asCon)
            nRow.Item(4) = dtMx16.Rows(0).Item("Inv")
            nRow.Item(5) = 1
            k = k + Val(dtMx16.Rows(0).Item("Inv").ToString())
            dtMain.Rows.Add(nRow)

            stData = ""
            strQuery1 = ""
            stc = ""
            sta = ""
            stf = ""
            std = ""

            dtMx12.Dispose()
            dtMx13.Dispose()
            dtMx14.Dispose()
            dtMx15.Dispose()
            dtMx16.Dispose()
            dtMx17.Dispose()

        End If
        j = 0

        '------------------ CREDIT NOTE
        strQuery1 = "select count(seriesname) as sries from billseries"

        dtMx13 = mdlCommon.pmsFillTable(strQuery1, asCon)

        ' Credit notes repeat the sale layout from the credit table, filtered on creditdate and
        ' counted on creditno. No cancellation count is taken: column 4 is fixed at 0 and the
        ' position is 5.
        If Val(dtMx13.Rows(0).Item("sries").ToString()) > 0 Then
            strQuery1 = ""
            dtMx13.Dispose()
            strQuery1 = "select distinct seriesname from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            dtMx13 = mdlCommon.pmsFillTable(strQuery1, asCon)

            While j <= dtMx13.Rows.Count - 1
                nRow = dtMain.NewRow
                nRow.Item(0) = "Credit Note"

                stData = "select min(csno) as InvNo  from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(dtMx13.Rows(j).Item("seriesname").ToString(), "'", "''") & "'"
                dtMx12 = mdlCommon.pmsFillTable(stData, asCon)

                nRow.Item(1) = dtMx13.Rows(j).Item("seriesname").ToString() & dtMx12.Rows(0).Item("InvNo").ToString()
                stc = "select max(csno) as inv from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(dtMx13.Rows(j).Item("seriesname").ToString(), "'", "''") & "'"
                dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
                nRow.Item(2) = dtMx13.Rows(j).Item("seriesname").ToString() & dtMx14.Rows(0).Item("Inv").ToString()
                sta = "select count(creditno)as tot from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(dtMx13.Rows(j).Item("seriesname").ToString(), "'", "''") & "'"
                ' A series' count adds to the grand total p just as sale counts do.
                dtMx15 = mdlCommon.pmsFillTable(sta, asCon)
                nRow.Item(3) = dtMx15.Rows(0).Item("tot")
                p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
                nRow.Item(4) = 0
                nRow.Item(5) = 5
                k = k + 0
                dtMain.Rows.Add(nRow)
                j = j + 1

            End While

            ' When no credit notes fall in the period, the loop adds nothing. This placeholder row
            ' keeps the category in the summary, with an empty first number, 0 last number and 0
            ' cancelled; column 3 is not set.
            If (dtMx13.Rows.Count = 0) Then
                nRow = dtMain.NewRow
                nRow.Item(0) = "Credit Note"
                nRow.Item(1) = ""
                nRow.Item(2) = 0
                nRow.Item(4) = 0
                nRow.Item(5) = 5
                dtMain.Rows.Add(nRow)
            End If

            stData = ""
            strQuery1 = ""
            stc = ""
            sta = ""
            stf = ""
            std = ""

            dtMx12.Dispose()
            dtMx13.Dispose()
            dtMx14.Dispose()
            dtMx15.Dispose()
            dtMx16.Dispose()
            dtMx17.Dispose()
        Else
            ' This is the no-series variant: one credit-note row with the raw csno range for the
            ' period.
            nRow = dtMain.NewRow
            nRow.Item(0) = "Credit Note"
            stData = "select min(csno) as invno from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtMx12 = mdlCommon.pmsFillTable(stData, asCon)
            nRow.Item(1) = dtMx12.Rows(0).Item("InvNo")
            stc = "select max(csno) as inv from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
            nRow.Item(2) = dtMx14.Rows(0).Item("Inv")
            sta = "select count(creditno)as tot from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtMx15 = mdlCommon.pmsFillTable(sta, asCon)
            nRow.Item(3) = dtMx15.Rows(0).Item("tot")
            p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
            nRow.Item(4) = 0
            nRow.Item(5) = 5
            k = k + 0
            dtMain.Rows.Add(nRow)

            stData = ""
            strQuery1 = ""
            stc = ""
            sta = ""
            stf = ""
            std = ""

            dtMx12.Dispose()
            dtMx13.Dispose()
            dtMx14.Dispose()
            dtMx15.Dispose()
            dtMx16.Dispose()
            dtMx17.Dispose()
        End If

        ' Inward invoices come from purchase, filtered on sdate. val(sno) compares numbers as
        ' numbers, so 9 and 10 give a range of 9 to 10 rather than the text order that would put 9
        ' last. This block writes nothing to column 5.
        nRow = dtMain.NewRow
        nRow.Item(0) = "Invoice for inward"
        stData = "select min(val(sno)) as invno from purchase where purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)
        nRow.Item(1) = dtMx12.Rows(0).Item("InvNo")
        stc = "select max(val(sno)) as inv from purchase where purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(2) = dtMx14.Rows(0).Item("Inv")
        sta = "select count(sno)as tot from purchase where purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()
        '----------------------------- DEBIT NOTE
        nRow = dtMain.NewRow
        nRow.Item(0) = "Debit Note"
        ' Debit notes live in the debit table, which uses creditno and creditdate for its number
        ' and date. They are compared numerically through val and placed at position 4.
        stData = "select min(val(creditno)) as invno from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)
        nRow.Item(1) = dtMx12.Rows(0).Item("InvNo")
        stc = "select max(val(creditno)) as inv from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(2) = dtMx14.Rows(0).Item("Inv")
        sta = "select count(creditno)as tot from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)
        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        nRow.Item(5) = 4
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()
        nRow = dtMain.NewRow
        nRow.Item(0) = "Delivery Challan for job work"
        ' All delivery challans come from pack and are separated by challantype: 2 goes to
        ' position 9, 3 to position 10 and 1 to position 12. Each gets its own row built the same
        ' way.
        stData = "select min(val(invno)) as invno from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)
        nRow.Item(1) = dtMx12.Rows(0).Item("InvNo")
        stc = "select max(val(invno)) as inv from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(2) = dtMx14.Rows(0).Item("Inv")
        sta = "select count(invno)as tot from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        nRow.Item(5) = 9
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()

        nRow = dtMain.NewRow
        nRow.Item(0) = "Delivery Challan for supply on Approval"
        stData = "select min(val(invno)) as invno from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)
        nRow.Item(1) = dtMx12.Rows(0).Item("InvNo")
        stc = "select max(val(invno)) as inv from pack  where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(2) = dtMx14.Rows(0).Item("Inv")
        sta = "select count(invno)as tot from pack  where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        nRow.Item(5) = 10
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()

        nRow = dtMain.NewRow
        ' The 9 to 11 in this label matches the positions given to the job-work, approval and
        ' liquid-gas challan rows.
        nRow.Item(0) = "Delivery Challan in cases other than by way of supply (excluding at S no. 9 to 11)"
        stData = "select min(val(invno)) as invno from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=1"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)
        nRow.Item(1) = dtMx12.Rows(0).Item("InvNo")
        stc = "select max(val(invno)) as inv from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=1"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(2) = dtMx14.Rows(0).Item("Inv")
        sta = "select count(invno)as tot from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=1"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        nRow.Item(5) = 12
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()

        nRow = dtMain.NewRow
        ' Three rows share this label and position 2, one each from purchase, voucher and
        ' mjournal. Each is restricted to ReverseChargeBasis=1 and marked with a PUR-, VHR- or
        ' MJRL- prefix.
        nRow.Item(0) = "Invoice for inward supply from unregistered person"
        stData = "select min(val(sno)) as invno from  purchase  where purchase.ReverseChargeBasis=1 and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)
        ' MIN over no matching rows yields NULL, whose text is empty, so the prefix is added only
        ' when a number exists. A minimum of 7 becomes PUR-7, and an empty result stays an empty
        ' string.
        If dtMx12.Rows(0).Item("InvNo").ToString() = "" Then
            nRow.Item(1) = ""
        Else
            nRow.Item(1) = "PUR" & "-" & dtMx12.Rows(0).Item("InvNo").ToString()
        End If
        stc = "select max(val(sno)) as inv from purchase  where purchase.ReverseChargeBasis=1 and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)

        If dtMx14.Rows(0).Item("Inv").ToString() = "" Then
            nRow.Item(2) = ""
        Else
            nRow.Item(2) = "PUR" & "-" & dtMx14.Rows(0).Item("Inv").ToString()
        End If
        sta = "select count(sno)as tot from purchase  where purchase.ReverseChargeBasis=1 and purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        ' The count uses COUNT(sno), which skips rows whose sno is NULL.
        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        nRow.Item(5) = 2
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()
        nRow = dtMain.NewRow
        nRow.Item(0) = "Invoice for inward supply from unregistered person"
        stData = "select min(val(mno)) as invno from  voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)

        ' Same empty-result check as the purchase row, so a period with no reverse-charge vouchers
        ' shows blank numbers instead of a bare VHR- prefix.
        If dtMx12.Rows(0).Item("InvNo").ToString() = "" Then
            nRow.Item(1) = ""
        Else
            nRow.Item(1) = "VHR" & "-" & dtMx12.Rows(0).Item("InvNo").ToString()
        End If

        stc = "select max(val(mno)) as inv from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)

        If dtMx14.Rows(0).Item("Inv").ToString() = "" Then
            nRow.Item(2) = ""
        Else
            nRow.Item(2) = "VHR" & "-" & dtMx14.Rows(0).Item("Inv").ToString()
        End If
        sta = "select count(mno)as tot from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        nRow.Item(5) = 2
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()
        nRow = dtMain.NewRow
        nRow.Item(0) = "Invoice for inward supply from unregistered person"
        stData = "select min(val(mno)) as invno from  mjournal  where mjournal.ReverseChargeBasis=1 and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)
        ' The same empty check is written inline with If(); both branches produce a string.
        nRow.Item(1) = If(dtMx12.Rows(0).Item("InvNo").ToString() = "", "", "MJRL" & "-" & dtMx12.Rows(0).Item("InvNo").ToString())
        stc = "select max(val(mno)) as inv from mjournal  where mjournal.ReverseChargeBasis=1 and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(2) = If(dtMx14.Rows(0).Item("Inv").ToString() = "", "", "MJRL" & "-" & dtMx14.Rows(0).Item("Inv").ToString())
        sta = "select count(mno)as tot from mjournal  where mjournal.ReverseChargeBasis=1 and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        nRow.Item(5) = 2
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()
        nRow = dtMain.NewRow
        nRow.Item(0) = "Receipt voucher"
        ' Like the invoice rows, the csno range and the count at 510 are limited to the period
        ' through mdate.
        stData = "select min(csno) as invno from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        ' Receipt vouchers are ranged by csno but displayed by mno. The lowest and highest csno in
        ' the period are found first, and then the mno of those rows is fetched.
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)

        ' csno is spliced in without quotes, so the value returned by MIN is used as a number. For
        ' example, a lowest csno of 40 whose row has mno R-12 puts R-12 in column 1.
        stc = "select mno as invno2 from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and csno=" & dtMx12.Rows(0).Item("invno").ToString()
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(1) = dtMx14.Rows(0).Item("InvNo2")
        stc = ""
        dtMx14.Dispose()
        stc = "select max(csno) as inv from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        ' This lookup matches on csno alone, without the date filter. Column 2 takes mno from the
        ' first row it returns.
        sta = "select mno as inv2 from [money] where csno=" & dtMx14.Rows(0).Item("inv").ToString()
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)
        nRow.Item(2) = dtMx15.Rows(0).Item("Inv2")
        sta = ""
        dtMx15.Dispose()
        ' The count is taken on mno, and COUNT skips rows where mno is NULL.
        sta = "select count(mno)as tot from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        nRow.Item(5) = 6
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()
        nRow = dtMain.NewRow
        nRow.Item(0) = "Payment Voucher"
        ' Payment vouchers take their range from voucher's AutoInc within the period and display
        ' the mno of the lowest and highest AutoInc rows. Every voucher in the period is counted,
        ' not only reverse-charge ones.
        stData = "select min(AutoInc) as invno from voucher where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)

        stc = "select mno as invno2 from voucher where AutoInc=" & dtMx12.Rows(0).Item("invno").ToString()
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(1) = dtMx14.Rows(0).Item("InvNo2")
        stc = ""
        dtMx14.Dispose()
        stc = "select max(AutoInc) as inv from voucher where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        sta = "select mno as inv2 from voucher where AutoInc=" & dtMx14.Rows(0).Item("inv").ToString()
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)
        nRow.Item(2) = dtMx15.Rows(0).Item("Inv2")
        sta = ""
        dtMx15.Dispose()
        sta = "select count(AutoInc)as tot from voucher where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        ' Position 7 is shared with the refund voucher row below.
        nRow.Item(5) = 7
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()
        nRow = dtMain.NewRow
        nRow.Item(0) = "Refund Voucher"
        ' Refund vouchers are mjournal rows typed REFUND VOUCHER, using the same AutoInc-to-mno
        ' lookup. Both the lookups and the count keep the type filter so other journal entries are
        ' excluded.
        stData = "select min(AutoInc) as invno from mjournal where mjournal.type='REFUND VOUCHER' and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)

        stc = "select mno as invno2 from mjournal where mjournal.type='REFUND VOUCHER' and AutoInc=" & dtMx12.Rows(0).Item("invno").ToString()
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(1) = dtMx14.Rows(0).Item("InvNo2")
        stc = ""
        dtMx14.Dispose()
        stc = "select max(AutoInc) as inv from mjournal where mjournal.type='REFUND VOUCHER' and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        sta = "select mno as inv2 from mjournal where mjournal.type='REFUND VOUCHER' and  AutoInc=" & dtMx14.Rows(0).Item("inv").ToString()
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)
        nRow.Item(2) = dtMx15.Rows(0).Item("Inv2")
        sta = ""
        dtMx15.Dispose()
        sta = "select count(mno)as tot from mjournal where mjournal.type='REFUND VOUCHER' and mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        nRow.Item(4) = 0
        nRow.Item(5) = 7
        k = k + 0
        dtMain.Rows.Add(nRow)

        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()
        nRow = dtMain.NewRow
        nRow.Item(0) = "Advance Payment"
        ' Advance payments have no date filter. The minimum, maximum and count cover every money
        ' row with isAdvancePayment=1, whatever the period.
        stData = "select min(csno) as invno from [money] where [money].isAdvancePayment=1 "
        dtMx12 = mdlCommon.pmsFillTable(stData, asCon)

        stc = "select mno as invno2 from [money] where csno=" & dtMx12.Rows(0).Item("invno").ToString() & " and [money].isAdvancePayment=1"
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        nRow.Item(1) = dtMx14.Rows(0).Item("InvNo2")
        stc = ""
        dtMx14.Dispose()
        stc = "select max(csno) as inv from [money] where [money].isAdvancePayment=1 "
        dtMx14 = mdlCommon.pmsFillTable(stc, asCon)
        sta = "select mno as inv2 from [money] where csno=" & dtMx14.Rows(0).Item("inv").ToString() & " and [money].isAdvancePayment=1"
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)
        nRow.Item(2) = dtMx15.Rows(0).Item("Inv2")
        sta = ""
        dtMx15.Dispose()
        sta = "select count(mno)as tot from [money] where [money].isAdvancePayment=1 "
        dtMx15 = mdlCommon.pmsFillTable(sta, asCon)

        nRow.Item(3) = dtMx15.Rows(0).Item("tot")
        p = p + Val(dtMx15.Rows(0).Item("tot").ToString())
        ' Column 5 is not written for this row.
        nRow.Item(4) = 0

        k = k + 0
        dtMain.Rows.Add(nRow)


        stData = ""
        strQuery1 = ""
        stc = ""
        sta = ""
        stf = ""
        std = ""

        dtMx12.Dispose()
        dtMx13.Dispose()
        dtMx14.Dispose()
        dtMx15.Dispose()
        dtMx16.Dispose()
        dtMx17.Dispose()

        ' Revised invoices and liquid-gas challans are not read from the database. They are fixed
        ' rows with empty numbers and zero counts, at positions 3 and 11.
        nRow = dtMain.NewRow
        nRow.Item(0) = "Revised Invoice"
        nRow.Item(1) = ""
        nRow.Item(2) = ""
        nRow.Item(3) = 0
        nRow.Item(4) = 0
        nRow.Item(5) = 3
        dtMain.Rows.Add(nRow)

        nRow = dtMain.NewRow
        nRow.Item(0) = "Delivery Challan in case of liquid gas"
        nRow.Item(1) = ""
        nRow.Item(2) = ""
        nRow.Item(3) = 0
        nRow.Item(4) = 0
        nRow.Item(5) = 11
        dtMain.Rows.Add(nRow)


        Dim dtResult As New DataTable
        Dim dtView As DataView
        ' Rows whose sno is empty are removed before sorting, so a category whose sno was never
        ' filled does not reach the result.
        For r As Integer = 0 To dtMain.Rows.Count - 1
            If dtMain.Rows(r).Item("sno").ToString() = "" Then
                dtMain.Rows.RemoveAt(r)
            End If
        Next

        ' DataView sorts on sno, and ToTable copies the rows into a new table in that order.
        ' Removing sno from the copy leaves the description as the first column, while dtMain
        ' keeps its own sno column.
        dtView = New DataView(dtMain)
        dtView.Sort = "sno"
        dtResult = dtView.ToTable()
        dtResult.Columns.Remove("sno")

        ' The caller receives the sorted copy. The totals gathered in p and k are not part of it.
        Return dtResult

    End Function

End Class
