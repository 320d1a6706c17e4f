' Builds the "documents issued" summary for a GSTR-1 report by adding rows to the caller's table.
' Each row holds a document kind, its first and last number in the date range, the count issued
' and, for sales invoices, the count cancelled. The kinds are sales invoices, reverse-charge
' vouchers, debit notes, credit notes, receipts, payments, refunds and two delivery challan types.
' Each block follows the same pattern: query the minimum, decide whether a row is warranted, then
' query the maximum and the count, and add the row. All queries run through pmsFillTable on the
' one connection. Running totals go into the row at index 1, and the finished table is named and
' attached to gsthsn.
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' dtMain must already have at least five columns, filled by position: 0 is the document label,
    ''' 1 the first number, 2 the last number, 3 the count and 4 the cancelled count. Rows are
    ''' appended in a fixed order.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR12(dtMain As DataTable, FromDate As Date, ToDate As Date, asCon As OleDb.OleDbConnection)
        ' Any failing statement is skipped and execution moves on. For example, reading Rows(0) of
        ' an empty result, or putting a DBNull into a typed column, leaves the cell untouched
        ' instead of aborting the report.
        On Error Resume Next
        Dim dtdiff As New DataTable
        Dim dtdiff2 As New DataTable
        Dim dtdiff3 As New DataTable
        Dim dtdiff4 As New DataTable
        Dim dtdiff5 As New DataTable
        Dim drNew As DataRow
        Dim dtMax As New DataTable
        Dim dtmin As New DataTable
        Dim dtInv As New DataTable
        Dim dtCarno As New DataTable
        Dim dtTemp As New DataTable
        Dim sql, sq1, sq2, sq3, sq5, resulttext As String
        ' tInvPcs sums every count written to column 3 and tInvQty every cancelled count written
        ' to column 4. Only sales blocks add non-zero values to tInvQty.
        Dim tInvQty, tInvPcs As Double
        Dim tHisQty, tHisPcs As Double
        Dim tInvWt As Double
        Dim slno As Integer
        Dim i As Integer
        Dim invno, mxinvno, taxStr, TaxDesc As String
        Dim mxpartycode, mnpartycode, mxpartyname, mnpartyname As String
        Dim invqtyfromqtyhis As Double
        Dim invpcsfromqtyhis As Double
        Dim itemname, itemname2, carno As String
        Dim dtTaxPlan As New DataTable
        Dim dtTaxPlanStr As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        Dim FLAGINV As Boolean = False
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxPlanStr = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)
        ' The FromDate and ToDate arguments are replaced here by P_Dt1 and P_Dt2, so the values
        ' the caller passes have no effect on any query below.
        FromDate = P_Dt1
        ToDate = P_Dt2
        slno = 0
        i = 0
        tInvPcs = 0
        tInvQty = 0
        ' A non-empty billseries table switches sales invoices into per-series mode. In that mode
        ' each series gets its own row, with the series name prefixed to its numbers; otherwise
        ' one combined row is written.
        sql = "select COUNT(seriesname)as sries from billseries"
        dtInv = pmsFillTable(sql, asCon)
        If Val(dtInv.Rows(0).Item("sries").ToString) > 0 Then
            sql = ""
            dtInv.Dispose()
            ' Every date literal below is built as #MM/dd/yyyy#. The backslash escapes keep a
            ' literal slash whatever the culture's date separator is, so the database always reads
            ' month first.
            sql = "select distinct seriesname from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            dtInv = pmsFillTable(sql, asCon)
            ' The condition is equivalent to i <= Rows.Count - 1, so an empty series list runs no
            ' iterations. i must start at 0, which the initialisation above guarantees.
            While Not i > dtInv.Rows.Count - 1
                ' Apostrophes in the series name are doubled so the name stays inside the quoted
                ' SQL literal.
                sq1 = "select min(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtInv.Rows(i).Item("seriesname").ToString, "'", "''") & "'"
                dtmin = pmsFillTable(sq1, asCon)
                If dtmin.Rows.Count > 0 Then
                    ' The tested value is a String, so the outcome depends on the length of the
                    ' concatenation alone. A non-empty series name therefore makes FLAGINV True
                    ' even if min(csno) came back null.
                    If Not IsDBNull(dtInv.Rows(i).Item("seriesname").ToString & dtmin.Rows(0).Item("Inv").ToString) Then
                        If Len(dtInv.Rows(i).Item("seriesname").ToString & dtmin.Rows(0).Item("Inv").ToString) > 0 Then
                            FLAGINV = True
                        Else
                            FLAGINV = False
                        End If
                    Else
                        FLAGINV = False
                    End If
                Else
                    FLAGINV = False
                End If
                If FLAGINV = True Then
                    drNew = dtMain.NewRow()
                    drNew(0) = "Invoices for outward supply"
                    ' The displayed number is the series name followed by the numeric csno. With
                    ' series "A" and csno values 5 through 12 in range, column 1 gets "A5" and
                    ' column 2 gets "A12".
                    drNew(1) = dtInv.Rows(i).Item("seriesname").ToString & dtmin.Rows(0).Item("Inv").ToString
                    sq2 = "select max(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtInv.Rows(i).Item("seriesname").ToString, "'", "''") & "'"
                    dtMax = pmsFillTable(sq2, asCon)
                    drNew(2) = dtInv.Rows(i).Item("seriesname").ToString & dtMax.Rows(0).Item("Inv").ToString
                    ' The count is of invno values, not of csno, so rows with a null invno are not
                    ' counted even though they can supply the min or max csno.
                    sq3 = "select count(invno)as tot from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtInv.Rows(i).Item("seriesname").ToString, "'", "''") & "'"
                    dtdiff = pmsFillTable(sq3, asCon)
                    drNew(3) = dtdiff.Rows(0).Item("tot")
                    tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
                    ' Only rows whose cancel field is 'Y' are counted. That total feeds both
                    ' column 4 and tInvQty.
                    sq5 = "select count(cancel) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and seriesname='" & Replace(dtInv.Rows(i).Item("seriesname").ToString, "'", "''") & "' and  cancel='Y'"
                    dtCarno = pmsFillTable(sq5, asCon)
                    drNew(4) = dtCarno.Rows(0).Item("Inv")
                    tInvQty = tInvQty + Val(dtCarno.Rows(0).Item("Inv").ToString)
                    dtMain.Rows.Add(drNew)
                End If
                i = i + 1
            End While
            ' The query strings and the flag are cleared between blocks. A stale True left over
            ' from a check line skipped by an error therefore cannot add a row in the next block.
            sq1 = ""
            sql = ""
            sq2 = ""
            sq3 = ""
            sq5 = ""
            carno = ""
            FLAGINV = False
        Else
            ' Without bill series, csno is shown bare. One row covers every sale in range.
            sq1 = "select min(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtmin = pmsFillTable(sq1, asCon)
            If dtmin.Rows.Count > 0 Then
                ' With no sales in range, min() returns a single row holding DBNull. That stops
                ' the block before any row is added.
                If Not IsDBNull(dtmin.Rows(0).Item("inv")) Then
                    If Len(dtmin.Rows(0).Item("inv")) > 0 Then
                        FLAGINV = True
                    Else
                        FLAGINV = False
                    End If
                Else
                    FLAGINV = False
                End If
            Else
                FLAGINV = False
            End If
            If FLAGINV = True Then
                drNew = dtMain.NewRow()
                drNew(0) = "Invoices for outward supply"
                drNew(1) = dtmin.Rows(0).Item("inv")
                sq2 = "select max(csno) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtMax = pmsFillTable(sq2, asCon)
                drNew(2) = dtMax.Rows(0).Item("Inv")
                sq3 = "select count(invno)as tot from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtdiff = pmsFillTable(sq3, asCon)
                drNew(3) = dtdiff.Rows(0).Item("tot")
                tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
                sq5 = "select count(cancel) as inv from sale where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and cancel='Y'"
                dtCarno = pmsFillTable(sq5, asCon)
                drNew(4) = dtCarno.Rows(0).Item("Inv")
                tInvQty = tInvQty + Val(dtCarno.Rows(0).Item("Inv").ToString)
                dtMain.Rows.Add(drNew)
            End If
            sq1 = ""
            sql = ""
            sq2 = ""
            sq3 = ""
            sq5 = ""
            carno = ""
            FLAGINV = False
        End If
        '**********FOR UNREGISTERED whole sail inward supplies
        sq3 = "select count(mno)as tot from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtdiff = pmsFillTable(sq3, asCon)
        Dim vhrcount As Double = 0
        vhrcount = dtdiff.Rows(0).Item("tot")
        sq3 = ""
        dtdiff.Dispose()
        If vhrcount > 0 Then
            ' val(mno) converts the text number so that min and max compare numerically. For mno
            ' values "7", "12" and "30", text ordering would pick "12" as the minimum, while val
            ' gives 7.
            sq1 = "select min(val(mno)) as invno from  voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtmin = pmsFillTable(sq1, asCon)
            If dtmin.Rows.Count > 0 Then
                ' ToString turns a DBNull into empty text, so this nested IIf reduces to whether
                ' min(val(mno)) produced non-empty text. An all-null result gives "" and FLAGINV
                ' False.
                If Not IsDBNull(IIf(Not IsDBNull(dtmin.Rows(0).Item("InvNo").ToString) And dtmin.Rows(0).Item("InvNo").ToString <> "", "VHR-" & dtmin.Rows(0).Item("InvNo").ToString, "")) Then
                    If Len(IIf(Not IsDBNull(dtmin.Rows(0).Item("InvNo").ToString) And dtmin.Rows(0).Item("InvNo").ToString <> "", "VHR-" & dtmin.Rows(0).Item("InvNo").ToString, "")) > 0 Then
                        FLAGINV = True
                    Else
                        FLAGINV = False
                    End If
                Else
                    FLAGINV = False
                End If
            Else
                FLAGINV = False
            End If
            If FLAGINV = True Then
                drNew = dtMain.NewRow()
                drNew(0) = "Invoices for inward supply from unregistered person"
                ' Continuing the example, the first number is shown as "VHR-7", the last as
                ' "VHR-30" and the count as 3.
                drNew(1) = IIf(Not IsDBNull(dtmin.Rows(0).Item("InvNo").ToString) And dtmin.Rows(0).Item("InvNo").ToString <> "", "VHR-" & dtmin.Rows(0).Item("InvNo").ToString, "")
                sq2 = "select max(val(mno)) as inv from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtMax = pmsFillTable(sq2, asCon)
                drNew(2) = IIf(Not IsDBNull(dtMax.Rows(0).Item("Inv").ToString) And dtMax.Rows(0).Item("Inv").ToString <> "", "VHR-" & dtMax.Rows(0).Item("Inv").ToString, "")
                sq3 = "select count(mno)as tot from voucher  where voucher.ReverseChargeBasis=1 and voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtdiff = pmsFillTable(sq3, asCon)
                drNew(3) = dtdiff.Rows(0).Item("tot")
                tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
                ' No cancellation concept applies to these vouchers, so column 4 is written as 0.
                drNew(4) = 0
                tInvQty = tInvQty + 0
                dtMain.Rows.Add(drNew)
            End If
            sq1 = ""
            sql = ""
            sq2 = ""
            sq3 = ""
            sq5 = ""
            carno = ""
            FLAGINV = False
        End If
        ' This row is always added, whatever the data, and carries only its label. Columns 1 to 4
        ' are left at their defaults.
        drNew = dtMain.NewRow()
        drNew(0) = "Revised Invoice"
        dtMain.Rows.Add(drNew)
        '*************FOR DEBIT NOTE
        sq1 = "select min(val(csno)) as invno from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtmin = pmsFillTable(sq1, asCon)
        If Val(dtmin.Rows.Count) > 0 Then
            If Not IsDBNull(dtmin.Rows(0).Item("InvNo")) Then
                If Len(dtmin.Rows(0).Item("InvNo")) > 0 Then
                    FLAGINV = True
                Else
                    FLAGINV = False
                End If
            Else
                FLAGINV = False
            End If
        Else
            FLAGINV = False
        End If
        If FLAGINV = True Then
            drNew = dtMain.NewRow()
            drNew(0) = "Debit Note"
            drNew(1) = dtmin.Rows(0).Item("InvNo")
            sq2 = "select max(val(csno)) as inv from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtMax = pmsFillTable(sq2, asCon)
            drNew(2) = dtMax.Rows(0).Item("Inv")
            sq3 = "select count(creditno)as tot from debit where debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtdiff = pmsFillTable(sq3, asCon)
            drNew(3) = dtdiff.Rows(0).Item("tot")
            tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
            drNew(4) = 0
            tInvQty = tInvQty + 0
            dtMain.Rows.Add(drNew)
        End If
        sq1 = ""
        sql = ""
        sq2 = ""
        sq3 = ""
        sq5 = ""
        carno = ""
        FLAGINV = False
        ' i is still past the end of the sales series list. Without this reset the credit-note
        ' loop below would run no iterations.
        i = 0

        sql = "select count(seriesname) as sries from billseries"
        dtInv = pmsFillTable(sql, asCon)
        If Val(dtInv.Rows(0).Item("sries").ToString) > 0 Then
            sql = ""
            dtInv.Dispose()
            ' Credit notes repeat the sales pattern: distinct series on the credit table, with
            ' each number prefixed by its series name.
            sql = "select distinct seriesname from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# "
            dtInv = pmsFillTable(sql, asCon)
            While Not i > dtInv.Rows.Count - 1
                sq1 = "select min(csno) as InvNo  from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(dtInv.Rows(i).Item("seriesname").ToString, "'", "''") & "'"
                dtmin = pmsFillTable(sq1, asCon)
                If dtmin.Rows.Count > 0 Then
                    If Not IsDBNull(dtInv.Rows(i).Item("seriesname").ToString & dtmin.Rows(0).Item("InvNo").ToString) Then
                        If Len(dtInv.Rows(i).Item("seriesname").ToString & dtmin.Rows(0).Item("InvNo").ToString) > 0 Then
                            FLAGINV = True
                        Else
                            FLAGINV = False
                        End If
                    Else
                        FLAGINV = False
                    End If
                Else
                    FLAGINV = False
                End If
                If FLAGINV = True Then
                    drNew = dtMain.NewRow()
                    drNew(0) = "Credit Note"
                    ' As with sales, the row is added whenever the series name is non-empty.
                    ' Column 4 is always 0 for credit notes.
                    drNew(1) = dtInv.Rows(i).Item("seriesname").ToString & dtmin.Rows(0).Item("InvNo").ToString
                    sq2 = "select max(csno) as inv from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(dtInv.Rows(i).Item("seriesname").ToString, "'", "''") & "'"
                    dtMax = pmsFillTable(sq2, asCon)
                    drNew(2) = dtInv.Rows(i).Item("seriesname").ToString & dtMax.Rows(0).Item("Inv").ToString
                    sq3 = "select count(creditno)as tot from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and seriesname='" & Replace(dtInv.Rows(i).Item("seriesname").ToString, "'", "''") & "'"
                    dtdiff = pmsFillTable(sq3, asCon)
                    drNew(3) = dtdiff.Rows(0).Item("tot")
                    tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
                    drNew(4) = 0
                    tInvQty = tInvQty + 0
                    dtMain.Rows.Add(drNew)
                End If
                i = i + 1
            End While
            sq1 = ""
            sql = ""
            sq2 = ""
            sq3 = ""
            sq5 = ""
            carno = ""
            FLAGINV = False
        Else
            ' The no-series path shows bare csno values. Rows are counted by creditno.
            sq1 = "select min(csno) as invno from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtmin = pmsFillTable(sq1, asCon)
            If dtmin.Rows.Count > 0 Then
                If Not IsDBNull(dtmin.Rows(0).Item("InvNo")) Then
                    If Len(dtmin.Rows(0).Item("InvNo")) > 0 Then
                        FLAGINV = True
                    Else
                        FLAGINV = False
                    End If
                Else
                    FLAGINV = False
                End If
            Else
                FLAGINV = False
            End If
            If FLAGINV = True Then
                drNew = dtMain.NewRow()
                drNew(0) = "Credit Note"
                drNew(1) = dtmin.Rows(0).Item("InvNo")
                sq2 = "select max(csno) as inv from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtMax = pmsFillTable(sq2, asCon)
                drNew(2) = dtMax.Rows(0).Item("Inv")
                sq3 = "select count(creditno)as tot from credit where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
                dtdiff = pmsFillTable(sq3, asCon)
                drNew(3) = dtdiff.Rows(0).Item("tot")
                tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
                drNew(4) = 0
                tInvQty = tInvQty + 0
                dtMain.Rows.Add(drNew)
            End If
            sq1 = ""
            sql = ""
            sq2 = ""
            sq3 = ""
            sq5 = ""
            carno = ""
            FLAGINV = False
        End If
        ' money is bracketed so the query reads it as a table name. csno decides which receipt is
        ' first and last, but the number shown is that row's mno.
        sq1 = "select min(csno) as invno from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtmin = pmsFillTable(sq1, asCon)
        If dtmin.Rows.Count > 0 Then
            If Not IsDBNull(dtmin.Rows(0).Item("invno")) Then
                ' The mno of the row holding the smallest csno is fetched, and its length decides
                ' the flag. If this returns no row, the Len line errors and is skipped, so FLAGINV
                ' keeps the False set before the block.
                sq2 = "select mno as invno2 from [money] where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and csno=" & dtmin.Rows(0).Item("invno")
                dtMax = pmsFillTable(sq2, asCon)
                If Len(dtMax.Rows(0).Item("InvNo2")) > 0 Then
                    FLAGINV = True
                Else
                    FLAGINV = False
                End If
            Else
                FLAGINV = False
            End If
        Else
            FLAGINV = False
        End If
        If FLAGINV = True Then
            drNew = dtMain.NewRow()
            drNew(0) = "Receipt Voucher"
            drNew(1) = dtMax.Rows(0).Item("InvNo2")
            sq2 = ""
            dtMax.Dispose()
            ' The last number is found the same way: take the largest csno in range, then read the
            ' mno of that csno.
            sq2 = "select max(csno) as inv from [money]  where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtMax = pmsFillTable(sq2, asCon)
            sq3 = "select mno as inv2 from [money] where csno=" & dtMax.Rows(0).Item("inv").ToString
            dtdiff = pmsFillTable(sq3, asCon)
            drNew(2) = dtdiff.Rows(0).Item("Inv2")
            sq3 = ""
            dtdiff.Dispose()
            ' The count is of non-null mno values across all money rows in range.
            sq3 = "select count(mno)as tot from [money]  where [money].mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtdiff = pmsFillTable(sq3, asCon)
            drNew(3) = dtdiff.Rows(0).Item("tot")
            tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
            drNew(4) = 0
            tInvQty = tInvQty + 0
            dtMain.Rows.Add(drNew)
        End If
        sq1 = ""
        sql = ""
        sq2 = ""
        sq3 = ""
        sq5 = ""
        carno = ""
        FLAGINV = False
        ' Payment vouchers are ordered by AutoInc across every voucher in range, including the
        ' reverse-charge ones already counted above. The displayed first and last numbers are mno
        ' values.
        sq1 = "select min(AutoInc) as invno from voucher where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dtmin = pmsFillTable(sq1, asCon)
        If dtmin.Rows.Count > 0 Then
            If Not IsDBNull(dtmin.Rows(0).Item("invno")) Then
                sq2 = "select mno as invno2 from voucher where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND AutoInc=" & dtmin.Rows(0).Item("invno")
                dtMax = pmsFillTable(sq2, asCon)
                If Len(dtMax.Rows(0).Item("InvNo2")) > 0 Then
                    FLAGINV = True
                Else
                    FLAGINV = False
                End If
            Else
                FLAGINV = False
            End If
        Else
            FLAGINV = False
        End If
        If FLAGINV = True Then
            drNew = dtMain.NewRow()
            drNew(0) = "Payment Voucher"
            drNew(1) = dtMax.Rows(0).Item("InvNo2")
            sq2 = ""
            dtMax.Dispose()
            sq2 = "select max(AutoInc) as inv from voucher  where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
            dtMax = pmsFillTable(sq2, asCon)
            sq3 = "select mno as inv2 from voucher where AutoInc=" & dtMax.Rows(0).Item("inv").ToString
            dtdiff = pmsFillTable(sq3, asCon)
            drNew(2) = dtdiff.Rows(0).Item("Inv2")
            sq3 = ""
            dtdiff.Dispose()
            sq3 = "select count(AutoInc)as tot from voucher  where voucher.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"

            dtdiff = pmsFillTable(sq3, asCon)
            drNew(3) = dtdiff.Rows(0).Item("tot")
            tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
            drNew(4) = 0
            tInvQty = tInvQty + 0
            dtMain.Rows.Add(drNew)
        End If
        sq1 = ""
        sql = ""
        sq2 = ""
        sq3 = ""
        sq5 = ""
        carno = ""
        FLAGINV = False
        ' Only mjournal rows whose type contains the text REFUND anywhere are treated as refund
        ' vouchers. The same filter appears in each of the block's queries.
        sq1 = "select min(AutoInc) as invno from mjournal where  mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 "
        dtmin = pmsFillTable(sq1, asCon)
        If dtmin.Rows.Count > 0 Then
            If Not IsDBNull(dtmin.Rows(0).Item("invno")) Then
                sq2 = "select mno as invno2 from mjournal where  mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 and AutoInc=" & dtmin.Rows(0).Item("invno")
                dtMax = pmsFillTable(sq2, asCon)
                If Len(dtMax.Rows(0).Item("InvNo2")) > 0 Then
                    FLAGINV = True
                Else
                    FLAGINV = False
                End If
            Else
                FLAGINV = False
            End If
        Else
            FLAGINV = False
        End If
        If FLAGINV = True Then
            drNew = dtMain.NewRow()
            drNew(0) = "Refund Voucher"
            drNew(1) = dtMax.Rows(0).Item("InvNo2")
            sq2 = ""
            dtMax.Dispose()
            sq2 = "select max(AutoInc) as inv from mjournal where mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 "
            dtMax = pmsFillTable(sq2, asCon)
            sq3 = "select mno as inv2 from mjournal where mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 and  AutoInc=" & dtMax.Rows(0).Item("inv").ToString
            dtdiff = pmsFillTable(sq3, asCon)
            drNew(2) = dtdiff.Rows(0).Item("Inv2")
            sq3 = ""
            dtdiff.Dispose()
            sq3 = "select count(mno)as tot from mjournal where mjournal.mdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and instr(type,'REFUND')>0 "
            dtdiff = pmsFillTable(sq3, asCon)
            drNew(3) = dtdiff.Rows(0).Item("tot")
            tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
            ' Column 4 is not assigned for refunds, so it keeps the column default. Only the count
            ' is added to tInvPcs.
            tInvQty = tInvQty + 0
            dtMain.Rows.Add(drNew)
        End If
        '*************FOR DELIVERY CHALLAN FOR JOB WORK
        sq1 = ""
        sql = ""
        sq2 = ""
        sq3 = ""
        sq5 = ""
        carno = ""
        FLAGINV = False
        ' challantype 2 selects delivery challans for job work. Numbers are ordered by val(invno),
        ' and column 4 is not assigned.
        sq1 = "select min(val(invno)) as invno from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
        dtmin = pmsFillTable(sq1, asCon)
        If dtmin.Rows.Count > 0 Then
            If Not IsDBNull(dtmin.Rows(0).Item("InvNo")) Then

                If Len(dtmin.Rows(0).Item("InvNo")) > 0 Then
                    FLAGINV = True
                Else
                    FLAGINV = False
                End If
            Else
                FLAGINV = False
            End If
        Else
            FLAGINV = False
        End If
        If FLAGINV = True Then
            drNew = dtMain.NewRow()
            drNew(0) = "Delivery Challan for job work"
            drNew(1) = dtmin.Rows(0).Item("InvNo")
            sq2 = "select max(val(invno)) as inv from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
            dtMax = pmsFillTable(sq2, asCon)
            drNew(2) = dtMax.Rows(0).Item("Inv")
            sq3 = "select count(invno)as tot from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=2"
            dtdiff = pmsFillTable(sq3, asCon)
            drNew(3) = dtdiff.Rows(0).Item("tot")
            tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
            tInvQty = tInvQty + 0
            dtMain.Rows.Add(drNew)
        End If
        sq1 = ""
        sql = ""
        sq2 = ""
        sq3 = ""
        sq5 = ""
        carno = ""
        FLAGINV = False
        '*************FOR DELIVERY CHALLAN FOR APPROVAL
        sq1 = "select min(val(invno)) as invno from pack where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
        dtmin = pmsFillTable(sq1, asCon)
        If dtmin.Rows.Count > 0 Then
            If Not IsDBNull(dtmin.Rows(0).Item("InvNo")) Then
                If Len(dtmin.Rows(0).Item("InvNo")) > 0 Then
                    FLAGINV = True
                Else
                    FLAGINV = False
                End If
            Else
                FLAGINV = False
            End If
        Else
            FLAGINV = False
        End If
        If FLAGINV = True Then
            drNew = dtMain.NewRow()
            drNew(0) = "Delivery Challan for supply on approval"
            drNew(1) = dtmin.Rows(0).Item("InvNo")
            sq2 = "select max(val(invno)) as inv from pack  where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
            dtMax = pmsFillTable(sq2, asCon)
            drNew(2) = dtMax.Rows(0).Item("Inv")
            sq3 = "select count(invno)as tot from pack  where pack.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and challantype=3"
            dtdiff = pmsFillTable(sq3, asCon)
            drNew(3) = dtdiff.Rows(0).Item("tot")
            tInvPcs = tInvPcs + Val(dtdiff.Rows(0).Item("tot").ToString)
            tInvQty = tInvQty + 0
            dtMain.Rows.Add(drNew)
        End If
        sq1 = ""
        sql = ""
        sq2 = ""
        sq3 = ""
        sq5 = ""
        carno = ""
        FLAGINV = False
        ' These two label-only rows are always appended last.
        drNew = dtMain.NewRow()
        drNew(0) = "Delivery Challan in case of liquid gas"
        dtMain.Rows.Add(drNew)
        drNew = dtMain.NewRow()
        drNew(0) = "Delivery Challan in case other than by way of supply (excluding at S no. 9 to 11)"
        dtMain.Rows.Add(drNew)
        ' The running totals overwrite columns 3 and 4 of the row at index 1. That is the second
        ' row in dtMain, whichever block produced it. If dtMain holds fewer than two rows, the
        ' error is swallowed and no totals are written.
        dtMain.Rows(1).Item(3) = tInvPcs
        dtMain.Rows(1).Item(4) = tInvQty
        ' The table is named and attached to gsthsn, where other code can reach it by that name.
        ' An error from the add is suppressed like every other error in this method.
        dtMain.TableName = "DOCS DETAIL"
        gsthsn.Tables.Add(dtMain)
    End Sub
End Module
