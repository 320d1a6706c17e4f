' Builds the documents-issued summary for a GSTR-1 period by appending rows to a caller-supplied
' DataTable. Each row holds a label in column 0, the first and last document numbers in columns 1
' and 2, the number issued in column 3 and the number cancelled in column 4. The rows are filled
' from min, max and count queries run through pmsFillTable on one open OleDb connection, one table
' per document kind, each filtered to the period. Sales and credit notes get one row per bill
' series when the billseries table has entries, and one combined row otherwise. Running totals of
' columns 3 and 4 are kept across all rows and written into row index 1 at the end.
Imports System.Data.OleDb

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' dtMain must already have at least five columns, because every appended row writes Item(0) to
    ''' Item(4). FromDate and ToDate are not used as passed, since the method replaces them below.
    ''' Rows are appended in a fixed order, so whichever row ends up at index 1 receives the totals.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR12_G28052019(ByVal dtMain As DataTable, ByVal FromDate As Date, _
                                                              ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        ' A failing statement, such as a failed query or a missing row, ends the preparation with
        ' its message; the rows added before it stay in dtMain.
        On Error GoTo DataFailed
        Dim rsR As New DataTable
        Dim rsR0 As New DataTable
        Dim rsR1 As New DataTable
        Dim rsR2 As New DataTable
        Dim nRow As DataRow
        Dim rsR3 As New DataTable
        Dim rsR4 As New DataTable
        Dim rsR5 As New DataTable
        Dim rsR6 As New DataTable
        Dim rsR7 As New DataTable
        Dim rsr11 As New DataTable
        Dim SerCount, kk As Integer
        Dim l1, m1 As Double

        Dim arsTax0, arsTaxStructure0, arsParty0, ArsSeller0 As New DataTable
        arsTax0 = pmsFillTable("Select * from taxplan", asCon)
        arsTaxStructure0 = pmsFillTable("select * from taxplanstructure", asCon)
        arsParty0 = pmsFillTable("select * from Party", asCon)
        ArsSeller0 = pmsFillTable("select * from Company", asCon)
        ' The period comes from P_Dt1 and P_Dt2, not from the arguments, so every query below uses
        ' those dates.
        FromDate = P_Dt1
        ToDate = P_Dt2
        SerCount = 0
        kk = 0
        l1 = 0
        m1 = 0
        Dim mQureystr As String
        Dim ContCount As String
        Dim ContCount1 As String
        Dim mFromStr, mFromStr1 As String
        ' The count of billseries rows decides the layout for sales. Any count above zero gives
        ' one row per series, and zero gives a single row for all sales. Val turns the count text
        ' into a number, so an empty value counts as zero.
        mQureystr = "select COUNT(seriesname)as sries from billseries"
        rsr11 = pmsFillTable(mQureystr, asCon)
        If Val(rsr11.Rows(0).Item("sries").ToString) > 0 Then
            mFromStr = ""
            rsr11.Dispose()
            ' Dates are written as Jet/Access literals between # signs. The escaped slash in
            ' "MM\/dd\/yyyy" stays a literal slash whatever the culture's date separator is. Only
            ' series that have at least one sale in the period are returned, so a series with no
            ' sales in the period gets no row.
            mFromStr = "select distinct seriesname from sale where sale.invdate between #" _
                & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            rsr11 = pmsFillTable(mFromStr, asCon)
            '****************************************************
            While kk <= rsr11.Rows.Count - 1
                nRow = dtMain.NewRow
                nRow.Item(0) = "Invoices for outward supply"
                '2nd
                mQureystr = "select min(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                            & "# and #" & Format(ToDate, "MM\/dd\/yyyy") _
                            & "# and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                            & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(rsr11.Rows(kk).Item("seriesname").ToString, "'", "''") & "'"
                rsR0 = pmsFillTable(mQureystr, asCon)
                ' The series name is prefixed to the raw csno. Series "A" with lowest csno 101
                ' gives "A101". The series came from sales in this same period, so the min here is
                ' never null.
                nRow.Item(1) = rsr11.Rows(kk).Item("seriesname").ToString & rsR0.Rows(0).Item("Inv").ToString
                '3rd
                mQureystr = "select max(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                            & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(rsr11.Rows(kk).Item("seriesname").ToString, "'", "''") & "'"
                rsR1 = pmsFillTable(mQureystr, asCon)
                nRow.Item(2) = rsr11.Rows(kk).Item("seriesname").ToString & rsR1.Rows(0).Item("Inv").ToString
                '4th
                mQureystr = "select count(invno)as tot from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(rsr11.Rows(kk).Item("seriesname").ToString, "'", "''") & "'"
                rsR6 = pmsFillTable(mQureystr, asCon)
                nRow.Item(3) = rsR6.Rows(0).Item("tot")
                ' l1 totals column 3 across every row. Val of the text form turns any null count
                ' into 0.
                l1 = l1 + Val(rsR6.Rows(0).Item("tot").ToString)
                '5th
                mQureystr = "select count(cancel) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                    & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(rsr11.Rows(kk).Item("seriesname").ToString, "'", "''") & "' and  cancel='Y'"
                rsR7 = pmsFillTable(mQureystr, asCon)
                nRow.Item(4) = rsR7.Rows(0).Item("Inv")
                m1 = m1 + Val(rsR7.Rows(0).Item("Inv").ToString)
                dtMain.Rows.Add(nRow)
                kk = kk + 1
            End While
            mFromStr = ""
            mQureystr = ""
            mFromStr1 = ""
            ContCount = ""
            ContCount1 = ""
            mFromStr = ""
        Else

            ' Without bill series there is one sales row over all sales in the period. Here the
            ' min and max are stored raw with no prefix, so a period with no sales leaves DBNull
            ' in columns 1 and 2.
            nRow = dtMain.NewRow
            nRow.Item(0) = "Invoices for outward supply"
            mQureystr = "select min(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR0 = pmsFillTable(mQureystr, asCon)
            nRow.Item(1) = rsR0.Rows(0).Item("inv")
            '2nd
            mQureystr = "select max(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR1 = pmsFillTable(mQureystr, asCon)
            nRow.Item(2) = rsR1.Rows(0).Item("Inv")
            '4th
            mQureystr = "select count(invno)as tot from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                    & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR6 = pmsFillTable(mQureystr, asCon)
            nRow.Item(3) = rsR6.Rows(0).Item("tot")
            l1 = l1 + Val(rsR6.Rows(0).Item("tot").ToString)
            '5th
            mQureystr = "select count(cancel) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and cancel='Y'"
            rsR7 = pmsFillTable(mQureystr, asCon)
            nRow.Item(4) = rsR7.Rows(0).Item("Inv")
            m1 = m1 + Val(rsR7.Rows(0).Item("Inv").ToString)
            dtMain.Rows.Add(nRow)

            mFromStr = ""
            mQureystr = ""
            mFromStr1 = ""
            ContCount = ""
            ContCount1 = ""
            mFromStr = ""

        End If

        '************************ if invoices for inward supply from unregistered person

        mQureystr = "select count(mno)as tot from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        rsR6 = pmsFillTable(mQureystr, asCon)
        Dim contInw As Double = 0.0
        contInw = rsR6.Rows(0).Item("tot")
        mQureystr = ""
        rsR6.Dispose()

        If contInw > 0 Then
            nRow = dtMain.NewRow
            nRow.Item(0) = "Invoices for inward supply from unregistered person"
            ' val() compares the voucher numbers as numbers, not text. Numbers "9" and "10" give a
            ' min of 9 and a max of 10, where text order would have ranked "10" first.
            mQureystr = "select min(val(mno)) as invno from  voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR0 = pmsFillTable(mQureystr, asCon)
            ' The number gets a "VHR-" prefix, so min 9 shows as "VHR-9". If the min were null,
            ' its text form is empty and the cell is set to "".
            nRow.Item(1) = IIf((IsDBNull(rsR0.Rows(0).Item("InvNo").ToString) = False) And (rsR0.Rows(0).Item("InvNo").ToString <> ""), "VHR-" & rsR0.Rows(0).Item("InvNo").ToString, "")
            '2nd
            mQureystr = "select max(val(mno)) as inv from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR1 = pmsFillTable(mQureystr, asCon)
            nRow.Item(2) = IIf((IsDBNull(rsR1.Rows(0).Item("Inv").ToString) = False) And (rsR1.Rows(0).Item("Inv").ToString <> ""), "VHR-" & rsR1.Rows(0).Item("Inv").ToString, "")
            '4th
            mQureystr = "select count(mno)as tot from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                    & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR6 = pmsFillTable(mQureystr, asCon)
            nRow.Item(3) = rsR6.Rows(0).Item("tot")
            l1 = l1 + Val(rsR6.Rows(0).Item("tot").ToString)
            '5th
            nRow.Item(4) = 0
            m1 = m1 + 0

            dtMain.Rows.Add(nRow)

            mFromStr = ""
            mQureystr = ""
            mFromStr1 = ""
            ContCount = ""
            ContCount1 = ""
            mFromStr = ""

        End If
        ' The Revised Invoice row carries only its label; columns 1 to 4 stay unset and add
        ' nothing to the totals.
        nRow = dtMain.NewRow
        nRow.Item(0) = "Revised Invoice"
        dtMain.Rows.Add(nRow)
        '************************
        nRow = dtMain.NewRow
        nRow.Item(0) = "Debit Note"
        ' Debit notes are read from the debit table using its creditdate column for the period.
        ' val(csno) gives numeric ordering, as it does for the inward vouchers.
        mQureystr = "select min(val(csno)) as invno from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        rsR0 = pmsFillTable(mQureystr, asCon)
        nRow.Item(1) = rsR0.Rows(0).Item("InvNo")
        '2nd
        mQureystr = "select max(val(csno)) as inv from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                    & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        rsR1 = pmsFillTable(mQureystr, asCon)
        nRow.Item(2) = rsR1.Rows(0).Item("Inv")
        '4th
        mQureystr = "select count(creditno)as tot from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        rsR6 = pmsFillTable(mQureystr, asCon)
        nRow.Item(3) = rsR6.Rows(0).Item("tot")
        l1 = l1 + Val(rsR6.Rows(0).Item("tot").ToString)
        '5th
        nRow.Item(4) = 0
        m1 = m1 + 0
        dtMain.Rows.Add(nRow)
        mFromStr = ""
        mQureystr = ""
        mFromStr1 = ""
        ContCount = ""
        ContCount1 = ""
        mFromStr = ""
        kk = 0
        ' The billseries count is queried again because rsr11 was replaced above. It applies the
        ' same per-series or combined choice to credit notes.
        mQureystr = "select count(seriesname) as sries from billseries"
        rsr11 = pmsFillTable(mQureystr, asCon)
        If Val(rsr11.Rows(0).Item("sries").ToString) > 0 Then
            mFromStr = ""
            rsr11.Dispose()
            ' Distinct series come from credit notes in the period, so each one yields a row with
            ' a non-null min and max.
            mFromStr = "select distinct seriesname from credit where credit.creditdate between #" _
                & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            rsr11 = pmsFillTable(mFromStr, asCon)
            '****************************************************
            While kk <= rsr11.Rows.Count - 1
                nRow = dtMain.NewRow
                nRow.Item(0) = "Credit Note"
                '2nd
                mQureystr = "select min(csno) as InvNo  from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(rsr11.Rows(kk).Item("seriesname").ToString, "'", "''") & "'"
                rsR0 = pmsFillTable(mQureystr, asCon)
                ' As for sales, the series name is prefixed to the csno text. Series "CN" with
                ' csno 7 gives "CN7".
                nRow.Item(1) = rsr11.Rows(kk).Item("seriesname").ToString & rsR0.Rows(0).Item("InvNo").ToString
                '3rd
                mQureystr = "select max(csno) as inv from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                            & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(rsr11.Rows(kk).Item("seriesname").ToString, "'", "''") & "'"
                rsR1 = pmsFillTable(mQureystr, asCon)
                nRow.Item(2) = rsr11.Rows(kk).Item("seriesname").ToString & rsR1.Rows(0).Item("Inv").ToString
                '4th
                mQureystr = "select count(creditno)as tot from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(rsr11.Rows(kk).Item("seriesname").ToString, "'", "''") & "'"
                rsR6 = pmsFillTable(mQureystr, asCon)
                nRow.Item(3) = rsR6.Rows(0).Item("tot")
                l1 = l1 + Val(rsR6.Rows(0).Item("tot").ToString)
                nRow.Item(4) = 0
                m1 = m1 + 0
                dtMain.Rows.Add(nRow)
                kk = kk + 1
            End While
            mFromStr = ""
            mQureystr = ""
            mFromStr1 = ""
            ContCount = ""
            ContCount1 = ""
            mFromStr = ""
        Else
            nRow = dtMain.NewRow
            nRow.Item(0) = "Credit Note"
            ' With no series there is a single credit-note row holding raw values. If no credit
            ' notes exist in the period, the cells are DBNull.
            mQureystr = "select min(csno) as invno from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                            & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR0 = pmsFillTable(mQureystr, asCon)
            nRow.Item(1) = rsR0.Rows(0).Item("InvNo")
            '2nd
            mQureystr = "select max(csno) as inv from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR1 = pmsFillTable(mQureystr, asCon)
            nRow.Item(2) = rsR1.Rows(0).Item("Inv")
            '4th
            mQureystr = "select count(creditno)as tot from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                    & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR6 = pmsFillTable(mQureystr, asCon)
            nRow.Item(3) = rsR6.Rows(0).Item("tot")
            l1 = l1 + Val(rsR6.Rows(0).Item("tot").ToString)
            nRow.Item(4) = 0
            m1 = m1 + 0
            dtMain.Rows.Add(nRow)
            mFromStr = ""
            mQureystr = ""
            mFromStr1 = ""
            ContCount = ""
            ContCount1 = ""
            mFromStr = ""
        End If
        nRow = dtMain.NewRow
        nRow.Item(0) = "Receipt Voucher"
        ' money is in brackets because the table is referenced as [money] throughout, consistent
        ' with it being a reserved word in Jet SQL.
        mQureystr = "select min(csno) as invno from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        rsR0 = pmsFillTable(mQureystr, asCon)

        ' Receipts are ranged by csno but shown by mno. The lowest csno in the period picks the
        ' row whose mno is displayed. With no receipts in the period the min is null and both
        ' number cells stay empty, as they do for payments and refunds.
        If IsDBNull(rsR0.Rows(0).Item("invno")) = False Then
            mFromStr1 = "select mno as invno2 from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                            & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and csno=" & rsR0.Rows(0).Item("invno")

            rsR2 = pmsFillTable(mFromStr1, asCon)
            nRow.Item(1) = rsR2.Rows(0).Item("InvNo2")
            '2nd
            mFromStr1 = ""
            rsR2.Dispose()
            ' The highest csno in the period picks the last receipt. Its mno is then read in a
            ' separate lookup.
            mFromStr1 = "select max(csno) as inv from [money]  where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR1 = pmsFillTable(mFromStr1, asCon)

            ' This lookup filters on csno alone, without the date range, and takes the first row
            ' returned.
            ContCount = "select mno as inv2 from [money] where csno=" & rsR1.Rows(0).Item("inv").ToString
            rsR3 = pmsFillTable(ContCount, asCon)

            nRow.Item(2) = rsR3.Rows(0).Item("Inv2")
        End If
        '4th

        ContCount = ""
        rsR3.Dispose()
        ' The count runs whether or not the period had receipts, so an empty period still adds a
        ' Receipt Voucher row with 0 issued.
        ContCount = "select count(mno)as tot from [money]  where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        rsR3 = pmsFillTable(ContCount, asCon)
        nRow.Item(3) = rsR3.Rows(0).Item("tot")
        l1 = l1 + Val(rsR3.Rows(0).Item("tot").ToString)

        '5th
        '**************
        nRow.Item(4) = 0
        m1 = m1 + 0
        dtMain.Rows.Add(nRow)
        '*************
        mFromStr = ""
        mQureystr = ""
        mFromStr1 = ""
        ContCount = ""
        ContCount1 = ""
        mFromStr = ""
        nRow = dtMain.NewRow
        nRow.Item(0) = "Payment Voucher"
        ' Payment vouchers are ranged by AutoInc and shown by mno, the same way receipts use csno.
        ' With no vouchers in the period, both number cells stay empty.
        mQureystr = "select min(AutoInc) as invno from voucher where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        rsR0 = pmsFillTable(mQureystr, asCon)

        If IsDBNull(rsR0.Rows(0).Item("invno")) = False Then
            mFromStr1 = "select mno as invno2 from voucher where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                            & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND AutoInc=" & rsR0.Rows(0).Item("invno")

            rsR2 = pmsFillTable(mFromStr1, asCon)
            nRow.Item(1) = rsR2.Rows(0).Item("InvNo2")
            '2nd

            mFromStr1 = ""
            rsR2.Dispose()
            mFromStr1 = "select max(AutoInc) as inv from voucher  where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            rsR1 = pmsFillTable(mFromStr1, asCon)

            ContCount = "select mno as inv2 from voucher where AutoInc=" & rsR1.Rows(0).Item("inv").ToString
            rsR3 = pmsFillTable(ContCount, asCon)

            nRow.Item(2) = rsR3.Rows(0).Item("Inv2")
        End If
        '4th

        ContCount = ""
        rsR3.Dispose()
        ' This count has no ReverseChargeBasis filter. It therefore includes the reverse-charge
        ' vouchers already counted in the inward-supply row, and l1 takes them in again.
        ContCount = "select count(AutoInc)as tot from voucher  where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        rsR3 = pmsFillTable(ContCount, asCon)
        nRow.Item(3) = rsR3.Rows(0).Item("tot")
        l1 = l1 + Val(rsR3.Rows(0).Item("tot").ToString)
        nRow.Item(4) = 0
        m1 = m1 + 0
        dtMain.Rows.Add(nRow)

        mFromStr = ""
        mQureystr = ""
        mFromStr1 = ""
        ContCount = ""
        ContCount1 = ""
        mFromStr = ""
        nRow = dtMain.NewRow
        nRow.Item(0) = "Refund Voucher"
        ' Refunds are mjournal entries whose type text contains REFUND anywhere. Each query in
        ' this block repeats that filter, including the max lookup.
        mQureystr = "select min(AutoInc) as invno from mjournal where  mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 "
        rsR0 = pmsFillTable(mQureystr, asCon)

        If IsDBNull(rsR0.Rows(0).Item("invno")) = False Then
            mFromStr1 = "select mno as invno2 from mjournal where  mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                            & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 and AutoInc=" & rsR0.Rows(0).Item("invno")

            rsR2 = pmsFillTable(mFromStr1, asCon)
            nRow.Item(1) = rsR2.Rows(0).Item("InvNo2")
            '2nd

            mFromStr1 = ""
            rsR2.Dispose()
            mFromStr1 = "select max(AutoInc) as inv from mjournal where mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 "
            rsR1 = pmsFillTable(mFromStr1, asCon)

            ' Unlike receipts and payments, this max lookup keeps both the date and the REFUND
            ' filter along with AutoInc.
            ContCount = "select mno as inv2 from mjournal where mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 and  AutoInc=" & rsR1.Rows(0).Item("inv").ToString
            rsR3 = pmsFillTable(ContCount, asCon)

            nRow.Item(2) = rsR3.Rows(0).Item("Inv2")
        End If
        '4th

        ContCount = ""
        rsR3.Dispose()
        ContCount = "select count(mno)as tot from mjournal where mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 "
        rsR3 = pmsFillTable(ContCount, asCon)
        nRow.Item(3) = rsR3.Rows(0).Item("tot")
        l1 = l1 + Val(rsR3.Rows(0).Item("tot").ToString)
        nRow.Item(4) = 0
        m1 = m1 + 0
        dtMain.Rows.Add(nRow)

        '****************************************
        mFromStr = ""
        mQureystr = ""
        mFromStr1 = ""
        ContCount = ""
        ContCount1 = ""
        mFromStr = ""
        nRow = dtMain.NewRow
        nRow.Item(0) = "Delivery Challan for job work"
        ' This row and the next both read the pack table by invdate and differ only in the
        ' challantype filter, 2 here and 3 below. val(invno) ranks the challan numbers
        ' numerically.
        mQureystr = "select min(val(invno)) as invno from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
        rsR0 = pmsFillTable(mQureystr, asCon)
        nRow.Item(1) = rsR0.Rows(0).Item("InvNo")
        '2nd
        mQureystr = "select max(val(invno)) as inv from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                    & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
        rsR1 = pmsFillTable(mQureystr, asCon)
        nRow.Item(2) = rsR1.Rows(0).Item("Inv")
        '4th
        mQureystr = "select count(invno)as tot from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
        rsR6 = pmsFillTable(mQureystr, asCon)
        nRow.Item(3) = rsR6.Rows(0).Item("tot")
        l1 = l1 + Val(rsR6.Rows(0).Item("tot").ToString)
        '5th
        nRow.Item(4) = 0
        m1 = m1 + 0
        dtMain.Rows.Add(nRow)
        '********************************************
        mFromStr = ""
        mQureystr = ""
        mFromStr1 = ""
        ContCount = ""
        ContCount1 = ""
        mFromStr = ""
        nRow = dtMain.NewRow
        nRow.Item(0) = "Delivery Challan for supply on approval"
        mQureystr = "select min(val(invno)) as invno from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                        & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
        rsR0 = pmsFillTable(mQureystr, asCon)
        nRow.Item(1) = rsR0.Rows(0).Item("InvNo")
        '2nd
        mQureystr = "select max(val(invno)) as inv from pack  where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                    & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
        rsR1 = pmsFillTable(mQureystr, asCon)
        nRow.Item(2) = rsR1.Rows(0).Item("Inv")
        '4th
        mQureystr = "select count(invno)as tot from pack  where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") _
                                & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
        rsR6 = pmsFillTable(mQureystr, asCon)
        nRow.Item(3) = rsR6.Rows(0).Item("tot")
        l1 = l1 + Val(rsR6.Rows(0).Item("tot").ToString)
        nRow.Item(4) = 0
        m1 = m1 + 0
        dtMain.Rows.Add(nRow)
        '****************************
        mFromStr = ""
        mQureystr = ""
        mFromStr1 = ""
        ContCount = ""
        ContCount1 = ""
        mFromStr = ""
        nRow = dtMain.NewRow
        ' These two challan rows carry only labels, like the Revised Invoice row.
        nRow.Item(0) = "Delivery Challan in case of liquid gas"
        dtMain.Rows.Add(nRow)
        nRow = dtMain.NewRow
        nRow.Item(0) = "Delivery Challan in case other than by way of supply (excluding at S no. 9 to 11)"
        dtMain.Rows.Add(nRow)
        ' The totals replace columns 3 and 4 of row index 1, whatever that row holds. With dtMain
        ' empty on entry and no bill series, row 1 is the inward-supply row when one was added.
        ' Otherwise it is the Revised Invoice row.
        dtMain.Rows(1).Item(3) = l1
        dtMain.Rows(1).Item(4) = m1

        ' Leaves before the handler so that a normal run shows no message box.
        Exit Sub
DataFailed:
        ' The error text appears as a warning box and the method returns normally. The caller gets
        ' no exception and receives dtMain with whatever rows were added.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Module
