' Builds a period summary of document numbers for GST returns. It covers sales invoices, credit
' notes, purchases, debit notes, three kinds of delivery challan, reverse-charge purchases,
' receipts, payments, refunds and advances. For each type it queries the first and last number,
' the total, the cancelled count and the net count within cdt1..cdt2. It appends one row per type,
' or per bill series, to the caller's table. It also packs the same figures as pipe-separated text
' into a single 12-cell row of a new table, which is returned. Runtime errors are skipped
' statement by statement, so a failed query leaves cells unset rather than stopping the build.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Drawing.Printing
Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form

#Region "-------------- REGION FOR MAKING DATA TABLE FOR GSTR1 and GSTR2----------------"

    ''' <summary>
    ''' Appends rows to dtMain, which must already have at least six columns: label, first number,
    ''' last number, total, cancelled, net. The rows go in a fixed order: outward invoices (one per
    ''' series in series mode), credit notes (likewise), purchases, debit notes, job-work challans,
    ''' approval challans, delivery challans, reverse-charge purchases, receipt, payment and refund
    ''' vouchers, and advance payments last. The return value is a separate one-row table whose
    ''' cells hold the same five figures as "first|last|total|cancelled|net" text.
    ''' </summary>
    Private Function MR_PrepairDataTableWithqueryGSTR12_G17082017(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection) As DataTable
        ' Any runtime error, such as a malformed query or a missing row, skips only the failing
        ' statement. Every section therefore still reaches its Rows.Add, possibly with some cells
        ' left empty.
        On Error Resume Next
        ' These are declared as Object, so the += and <= on them are late-bound numeric operations
        ' on boxed integers starting at 0.
        Dim Inv As Object
        Dim tot As Object
        ' CNo indexes the current series row in dt3 and is reset to 0 before the credit-note loop.
        ' tot accumulates the total count of every section, and InvCNo accumulates only the
        ' cancelled sales counts.
        Dim CNo As Object
        Dim InvCNo As Object
        Dim dr As DataRow

        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Dim dtt1 As New DataTable
        Dim dtt2 As New DataTable
        Dim dtt3 As New DataTable
        Dim squery As String = ""
        Dim qrysries As String = ""
        Dim qrysries1 As String = ""
        Dim qrysries2 As String = ""
        Dim qrysries3 As String = ""
        Dim strresult As String = ""
        ' Cell map of the returned row: c1 outward invoices, c2 purchases/reverse-charge, c3 fixed
        ' zeros, c4 debit notes, c5 credit notes, c6 receipts, c7 payments, c8 refunds, c9
        ' job-work challans, c10 approval challans, c11 fixed zeros, c12 delivery challans.
        Dim dtGstr1 As New DataTable
        dtGstr1.Columns.Add("c1")
        dtGstr1.Columns.Add("c2")
        dtGstr1.Columns.Add("c3")
        dtGstr1.Columns.Add("c4")
        dtGstr1.Columns.Add("c5")
        dtGstr1.Columns.Add("c6")
        dtGstr1.Columns.Add("c7")
        dtGstr1.Columns.Add("c8")
        dtGstr1.Columns.Add("c9")
        dtGstr1.Columns.Add("c10")
        dtGstr1.Columns.Add("c11")
        dtGstr1.Columns.Add("c12")
        Dim strIn As String
        ' Only this one row is filled across the whole method. It is added to dtGstr1 just before
        ' the return, so every cell write below lands on a detached row.
        Dim drNew As DataRow = dtGstr1.NewRow

        ' Refreshes the class-level tax plan, tax structure, party and company tables from the
        ' same connection before any summary query runs.
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)

        ' The incoming FromDate and ToDate are replaced by the shared period. All queries below
        ' build their date range from cdt1 and cdt2.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2

        Inv = 0
        CNo = 0
        tot = 0
        InvCNo = 0

        ' Series mode is chosen when billseries has at least one row. The series actually listed,
        ' however, come from the sale table itself.
        qrysries = "select COUNT(seriesname)as sries from billseries"
        dt3 = pmsFillTable(qrysries, asCon)

        If Val(dt3.Rows(0)("sries").ToString) > 0 Then

            qrysries = ""
            dt3.Dispose()

            ' Each distinct series name found in sale gets its own dtMain row, whether or not it
            ' has invoices in the period.
            qrysries = "select distinct seriesname from sale"
            dt3 = pmsFillTable(qrysries, asCon)

            ' Runs for indices 0 through Count-1. If sale has no series names, the loop body never
            ' runs and no outward-invoice row is added.
            While CNo <= dt3.Rows.Count() - 1

                dr = dtMain.NewRow()
                dr(0) = "invoice for outward supply"
                ' Doubling single quotes keeps a name like A'B inside the literal as 'A''B'. The
                ' format string gives the month-first #...# date literal the query engine expects,
                ' and the escaped slash stays a slash regardless of the regional date separator.
                squery = "select min(csno) as inv from sale where seriesname='" & Replace(dt3.Rows(CNo)("seriesname").ToString, "'", "''") & "' and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

                dt1 = pmsFillTable(squery, asCon)
                ' The first number is shown as series name plus minimum csno, e.g. series A with
                ' minimum 1 gives "A1". For a series with no invoices in the period, MIN returns
                ' null and the cell holds just "A".
                dr(1) = dt3.Rows(CNo)("seriesname").ToString & dt1.Rows(0)("Inv").ToString

                qrysries1 = "select max(csno) as inv from sale where seriesname='" & Replace(dt3.Rows(CNo)("seriesname").ToString, "'", "''") & "' and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

                dt2 = pmsFillTable(qrysries1, asCon)

                dr(2) = dt3.Rows(CNo)("seriesname").ToString & dt2.Rows(0)("Inv").ToString

                ' The total counts every invoice in the series and period, cancelled ones
                ' included, so the net below can subtract them.
                qrysries2 = "select count(invno)as tot from sale where seriesname='" & Replace(dt3.Rows(CNo)("seriesname").ToString, "'", "''") & "' and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
                dtt1 = pmsFillTable(qrysries2, asCon)

                dr(3) = dtt1.Rows(0)("tot")

                tot += Val(dtt1.Rows(0)("tot").ToString)

                ' Only rows whose cancel field is exactly 'Y' are counted as cancelled.
                strIn = "select count(cancel) as inv from sale where seriesname='" & Replace(dt3.Rows(CNo)("seriesname").ToString, "'", "''") & "' and  cancel='Y' and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
                dtt2 = pmsFillTable(strIn, asCon)
                dr(4) = dtt2.Rows(0)("Inv")

                ' Net = total minus cancelled, e.g. 12 invoices with 2 cancelled gives 10.
                dr(5) = dr(3) - dr(4)
                InvCNo += Val(dtt2.Rows(0)("Inv").ToString)

                ' With the figures above this produces "A1|A12|12|2|10"; the same five-field
                ' layout is used for every cell of the returned row.
                strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)

                ' Summaries of several series share cell 0, separated by "@", e.g.
                ' "A1|A12|12|2|10@B1|B5|5|0|5". The first series finds the cell empty and is
                ' stored without a leading "@".
                If drNew(0).ToString <> "" Then
                    drNew(0) = drNew(0) & "@" & strresult
                Else
                    drNew(0) = strresult
                End If

                dtMain.Rows.Add(dr)
                strresult = ""
                CNo += 1
            End While

            squery = ""
            qrysries = ""
            qrysries1 = ""
            qrysries2 = ""
            strIn = ""
            qrysries3 = ""
            ' Every working table read later is first reassigned by a fresh pmsFillTable call, so
            ' disposing them here leaves later sections unaffected.
            dt1.Dispose()
            dt3.Dispose()
            dt2.Dispose()
            dtt1.Dispose()
            dtt2.Dispose()
            dtt3.Dispose()

        Else

            ' Without bill series, a single outward row is built from the whole sale table. The
            ' first and last cells hold the raw csno values with no series prefix.
            dr = dtMain.NewRow()
            dr(0) = "invoice for outward supply"
            squery = "select min(csno) as inv from sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

            dt1 = pmsFillTable(squery, asCon)
            ' The alias is inv, and reading it as "inv" or "Inv" both work because DataTable
            ' column lookup ignores case when names are unique.
            dr(1) = dt1.Rows(0)("inv")

            qrysries1 = "select max(csno) as inv from sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

            dt2 = pmsFillTable(qrysries1, asCon)
            dr(2) = dt2.Rows(0)("Inv")

            qrysries2 = "select count(invno)as tot from sale where invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
            dtt1 = pmsFillTable(qrysries2, asCon)

            dr(3) = dtt1.Rows(0)("tot")

            tot += Val(dtt1.Rows(0)("tot").ToString)

            strIn = "select count(cancel) as inv from sale where cancel='Y' and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

            dtt2 = pmsFillTable(strIn, asCon)
            dr(4) = dtt2.Rows(0)("Inv")

            ' The same net rule as the series branch: total invoices minus those with cancel='Y'.
            dr(5) = dr(3) - dr(4)

            strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
            ''Make here datatable for GSTR1
            drNew(0) = strresult

            strresult = ""

            InvCNo += Val(dtt2.Rows(0)("Inv").ToString)

            dtMain.Rows.Add(dr)
            squery = ""
            qrysries = ""
            qrysries1 = ""
            qrysries2 = ""
            strIn = ""
            qrysries3 = ""
            dt1.Dispose()
            dt3.Dispose()
            dt2.Dispose()
            dtt1.Dispose()
            dtt2.Dispose()
            dtt3.Dispose()

        End If

        'enter code for credit note


        CNo = 0

        ' The series test is repeated for credit notes, using the same billseries count.
        qrysries = "select count(seriesname) as sries from billseries"
        dt3 = pmsFillTable(qrysries, asCon)
        If Val(dt3.Rows(0)("sries").ToString) > 0 Then

            qrysries = ""
            dt3.Dispose()
            ' Series for credit notes come from the credit table, so sales and credit-note series
            ' can differ.
            qrysries = "select distinct seriesname from credit"
            dt3 = pmsFillTable(qrysries, asCon)
            While CNo <= dt3.Rows.Count() - 1

                dr = dtMain.NewRow()
                dr(0) = "Credit Note"
                squery = "select min(csno) as InvNo  from credit where seriesname='" & Replace(dt3.Rows(CNo)("seriesname").ToString, "'", "''") & "' and creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

                dt1 = pmsFillTable(squery, asCon)
                dr(1) = dt3.Rows(CNo)("seriesname").ToString & dt1.Rows(0)("InvNo").ToString

                qrysries1 = "select max(csno) as inv from credit where seriesname='" & Replace(dt3.Rows(CNo)("seriesname").ToString, "'", "''") & "' and  creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

                dt2 = pmsFillTable(qrysries1, asCon)
                dr(2) = dt3.Rows(CNo)("seriesname").ToString & dt2.Rows(0)("Inv").ToString

                qrysries2 = "select count(creditno)as tot from credit where seriesname='" & Replace(dt3.Rows(CNo)("seriesname").ToString, "'", "''") & "' and creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

                dtt1 = pmsFillTable(qrysries2, asCon)
                dr(3) = dtt1.Rows(0)("tot")
                tot += Val(dtt1.Rows(0)("tot").ToString)

                ' Credit notes have no cancellation count here, so net always equals total.
                dr(4) = 0

                dr(5) = dr(3) - dr(4)
                strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)

                ' Credit-note summaries go to cell 4 and, like sales, are joined with "@" when
                ' there are several series.
                If drNew(4).ToString <> "" Then
                    drNew(4) = drNew(4) & "@" & strresult
                Else
                    drNew(4) = strresult
                End If
                strresult = ""
                InvCNo += 0
                dtMain.Rows.Add(dr)

                CNo += 1
            End While

            squery = ""
            qrysries = ""
            qrysries1 = ""
            qrysries2 = ""
            strIn = ""
            qrysries3 = ""
            dt1.Dispose()
            dt3.Dispose()
            dt2.Dispose()
            dtt1.Dispose()
            dtt2.Dispose()
            dtt3.Dispose()

        Else

            ' Without bill series, a single credit-note row covers the whole credit table.
            dr = dtMain.NewRow()
            dr(0) = "Credit Note"
            squery = "select min(csno) as invno from credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

            dt1 = pmsFillTable(squery, asCon)
            dr(1) = dt1.Rows(0)("InvNo")

            qrysries1 = "select max(csno) as inv from credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

            dt2 = pmsFillTable(qrysries1, asCon)
            dr(2) = dt2.Rows(0)("Inv")

            qrysries2 = "select count(creditno)as tot from credit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
            dtt1 = pmsFillTable(qrysries2, asCon)
            dr(3) = dtt1.Rows(0)("tot")
            tot += Val(dtt1.Rows(0)("tot").ToString)

            dr(4) = 0
            dr(5) = dr(3) - dr(4)
            InvCNo += 0

            strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
            drNew(4) = strresult
            strresult = ""
            dtMain.Rows.Add(dr)

            squery = ""
            qrysries = ""
            qrysries1 = ""
            qrysries2 = ""
            strIn = ""
            qrysries3 = ""
            dt1.Dispose()
            dt3.Dispose()
            dt2.Dispose()
            dtt1.Dispose()
            dtt2.Dispose()
            dtt3.Dispose()

        End If

        ' Purchases have no series or cancellation handling; one row covers the whole period.
        dr = dtMain.NewRow()
        dr(0) = "Invoice for inward supply"
        ' Val converts the text sno to a number before MIN and MAX. For values "9" and "10", a
        ' text MIN would give "10", while numeric MIN gives 9.
        squery = "select min(val(sno)) as invno from purchase where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt1 = pmsFillTable(squery, asCon)
        dr(1) = dt1.Rows(0)("InvNo")

        qrysries1 = "select max(val(sno)) as inv from purchase where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt2 = pmsFillTable(qrysries1, asCon)
        dr(2) = dt2.Rows(0)("Inv")

        qrysries2 = "select count(sno)as tot from purchase where sdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)

        dr(4) = 0

        dr(5) = dr(3) - dr(4)
        InvCNo += 0

        strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
        ' The purchase summary is written to cell 1 of the returned row.
        drNew(1) = strresult
        strresult = ""
        dtMain.Rows.Add(dr)

        squery = ""
        qrysries = ""
        qrysries1 = ""
        qrysries2 = ""
        strIn = ""
        qrysries3 = ""
        dt1.Dispose()
        dt3.Dispose()
        dt2.Dispose()
        dtt1.Dispose()
        dtt2.Dispose()
        dtt3.Dispose()


        'enter code for debit

        dr = dtMain.NewRow()
        dr(0) = "Debit Note"
        ' Debit notes live in the debit table and are numbered and dated by creditno and
        ' creditdate, with Val used for numeric ordering.
        squery = "select min(val(creditno)) as invno from debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt1 = pmsFillTable(squery, asCon)
        dr(1) = dt1.Rows(0)("InvNo")

        qrysries1 = "select max(val(creditno)) as inv from debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt2 = pmsFillTable(qrysries1, asCon)
        dr(2) = dt2.Rows(0)("Inv")

        qrysries2 = "select count(creditno)as tot from debit where creditdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)

        dr(4) = 0
        dr(5) = dr(3) - dr(4)
        InvCNo += 0

        strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
        ' Debit-note summary goes to cell 3.
        drNew(3) = strresult
        strresult = ""
        dtMain.Rows.Add(dr)

        squery = ""
        qrysries = ""
        qrysries1 = ""
        qrysries2 = ""
        strIn = ""
        qrysries3 = ""
        dt1.Dispose()
        dt3.Dispose()
        dt2.Dispose()
        dtt1.Dispose()
        dtt2.Dispose()
        dtt3.Dispose()


        'enter code for delivary and supply

        dr = dtMain.NewRow()
        dr(0) = "Delivery Challan for job work"
        ' challantype 2 selects job-work challans from pack; their summary ends up in cell 8.
        squery = "select min(val(invno)) as invno from pack where challantype=2 and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt1 = pmsFillTable(squery, asCon)
        dr(1) = dt1.Rows(0)("InvNo")

        qrysries1 = "select max(val(invno)) as inv from pack where challantype=2 and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt2 = pmsFillTable(qrysries1, asCon)
        dr(2) = dt2.Rows(0)("Inv")

        qrysries2 = "select count(invno)as tot from pack where challantype=2 and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)
        dr(4) = 0
        dr(5) = dr(3) - dr(4)

        strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
        drNew(8) = strresult
        strresult = ""
        InvCNo += 0
        dtMain.Rows.Add(dr)

        squery = ""
        qrysries = ""
        qrysries1 = ""
        qrysries2 = ""
        strIn = ""
        qrysries3 = ""
        dt1.Dispose()
        dt3.Dispose()
        dt2.Dispose()
        dtt1.Dispose()
        dtt2.Dispose()
        dtt3.Dispose()

        dr = dtMain.NewRow()
        dr(0) = "Delivery Challan for supply for Approval"
        ' challantype 3 selects approval challans; their summary ends up in cell 9.
        squery = "select min(val(invno)) as invno from pack where challantype=3 and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt1 = pmsFillTable(squery, asCon)
        dr(1) = dt1.Rows(0)("InvNo")

        qrysries1 = "select max(val(invno)) as inv from pack  where challantype=3 and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt2 = pmsFillTable(qrysries1, asCon)
        dr(2) = dt2.Rows(0)("Inv")

        qrysries2 = "select count(invno)as tot from pack  where challantype=3 and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)
        dr(4) = 0
        dr(5) = dr(3) - dr(4)
        InvCNo += 0

        strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
        drNew(9) = strresult
        strresult = ""
        dtMain.Rows.Add(dr)

        squery = ""
        qrysries = ""
        qrysries1 = ""
        qrysries2 = ""
        strIn = ""
        qrysries3 = ""
        dt1.Dispose()
        dt3.Dispose()
        dt2.Dispose()
        dtt1.Dispose()
        dtt2.Dispose()
        dtt3.Dispose()

        dr = dtMain.NewRow()
        dr(0) = "Delivery Challan"
        ' challantype 1 selects plain delivery challans; their summary ends up in cell 11.
        squery = "select min(val(invno)) as invno from pack where challantype=1 and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt1 = pmsFillTable(squery, asCon)
        dr(1) = dt1.Rows(0)("InvNo")

        qrysries1 = "select max(val(invno)) as inv from pack where challantype=1 and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt2 = pmsFillTable(qrysries1, asCon)
        dr(2) = dt2.Rows(0)("Inv")

        qrysries2 = "select count(invno)as tot from pack where challantype=1 and invdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)
        dr(4) = 0
        dr(5) = dr(3) - dr(4)
        InvCNo += 0

        strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
        drNew(11) = strresult
        strresult = ""
        dtMain.Rows.Add(dr)

        squery = ""
        qrysries = ""
        qrysries1 = ""
        qrysries2 = ""
        strIn = ""
        qrysries3 = ""
        dt1.Dispose()
        dt3.Dispose()
        dt2.Dispose()
        dtt1.Dispose()
        dtt2.Dispose()
        dtt3.Dispose()


        dr = dtMain.NewRow()
        dr(0) = "Invoice for inward supply from unregistered person"
        ' Reverse-charge purchase detail rows, dated by Revdate, supply the
        ' inward-from-unregistered summary.
        squery = "select min(val(sno)) as invno from purrevchargedetail where Revdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt1 = pmsFillTable(squery, asCon)
        dr(1) = dt1.Rows(0)("InvNo")

        qrysries1 = "select max(val(sno)) as inv from purrevchargedetail where Revdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt2 = pmsFillTable(qrysries1, asCon)
        dr(2) = dt2.Rows(0)("Inv")

        qrysries2 = "select count(sno)as tot from purrevchargedetail where Revdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)
        dr(4) = 0
        dr(5) = dr(3) - dr(4)
        strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
        drNew(1) = strresult
        strresult = ""
        InvCNo += 0
        dtMain.Rows.Add(dr)

        squery = ""
        qrysries = ""
        qrysries1 = ""
        qrysries2 = ""
        strIn = ""
        qrysries3 = ""
        dt1.Dispose()
        dt3.Dispose()
        dt2.Dispose()
        dtt1.Dispose()
        dtt2.Dispose()
        dtt3.Dispose()

        ''enter code for Recepton voucher here

        dr = dtMain.NewRow()
        dr(0) = "Receipt voucher"
        ' Receipts are ordered by csno but displayed by mno. The minimum csno is found first and
        ' then used to fetch the matching mno as the first number.
        squery = "select min(csno) as invno from [money] where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dt1 = pmsFillTable(squery, asCon)
        ' When the period has no receipts, MIN returns null and ToString gives an empty string.
        ' The lookup text becomes "csno= and ...", and its failure is skipped under Resume Next.
        qrysries1 = "select mno as invno2 from [money] where csno=" & dt1.Rows(0)("invno").ToString & " and mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dt2 = pmsFillTable(qrysries1, asCon)
        dr(1) = dt2.Rows(0)("InvNo2")
        qrysries1 = ""
        dt2.Dispose()

        ' The last number is resolved the same way: maximum csno first, then its mno.
        qrysries1 = "select max(csno) as inv from [money] where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dt2 = pmsFillTable(qrysries1, asCon)
        qrysries2 = "select mno as inv2 from [money] where csno=" & dt2.Rows(0)("inv").ToString & " and mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(2) = dtt1.Rows(0)("Inv2")
        qrysries2 = ""
        dtt1.Dispose()

        ' The total counts mno values in the period; receipts have no cancellation count.
        qrysries2 = "select count(mno)as tot from [money] where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)
        dr(4) = 0
        dr(5) = dr(3) - dr(4)
        InvCNo += 0
        strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
        ' Receipt summary goes to cell 5.
        drNew(5) = strresult
        strresult = ""
        dtMain.Rows.Add(dr)

        squery = ""
        qrysries = ""
        qrysries1 = ""
        qrysries2 = ""
        strIn = ""
        qrysries3 = ""
        dt1.Dispose()
        dt3.Dispose()
        dt2.Dispose()
        dtt1.Dispose()
        dtt2.Dispose()
        dtt3.Dispose()

        ''enter code for payment voucher

        dr = dtMain.NewRow()
        dr(0) = "Payment Voucher"
        ' Payment vouchers are ordered by AutoInc and displayed by mno, using the same two-step
        ' lookup as receipts.
        squery = "select min(AutoInc) as invno from voucher where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt1 = pmsFillTable(squery, asCon)
        ' The AutoInc value already comes from the date-filtered query, so the mno lookup repeats
        ' no date condition.
        qrysries1 = "select mno as invno2 from voucher where AutoInc=" & dt1.Rows(0)("invno").ToString

        dt2 = pmsFillTable(qrysries1, asCon)
        dr(1) = dt2.Rows(0)("InvNo2")
        qrysries1 = ""
        dt2.Dispose()
        qrysries1 = "select max(AutoInc) as inv from voucher where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt2 = pmsFillTable(qrysries1, asCon)
        qrysries2 = "select mno as inv2 from voucher where AutoInc=" & dt2.Rows(0)("inv").ToString

        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(2) = dtt1.Rows(0)("Inv2")
        qrysries2 = ""
        dtt1.Dispose()
        qrysries2 = "select count(AutoInc)as tot from voucher where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)
        dr(4) = 0
        dr(5) = dr(3) - dr(4)
        InvCNo += 0
        strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
        ' Payment summary goes to cell 6.
        drNew(6) = strresult
        strresult = ""
        dtMain.Rows.Add(dr)

        squery = ""
        qrysries = ""
        qrysries1 = ""
        qrysries2 = ""
        strIn = ""
        qrysries3 = ""
        dt1.Dispose()
        dt3.Dispose()
        dt2.Dispose()
        dtt1.Dispose()
        dtt2.Dispose()
        dtt3.Dispose()

        dr = dtMain.NewRow()
        dr(0) = "Refund Voucher"
        ' Refund vouchers come from mjournal, using the same AutoInc-then-mno lookup as payments.
        squery = "select min(AutoInc) as invno from mjournal where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt1 = pmsFillTable(squery, asCon)
        qrysries1 = "select mno as invno2 from mjournal where AutoInc=" & dt1.Rows(0)("invno").ToString

        dt2 = pmsFillTable(qrysries1, asCon)
        dr(1) = dt2.Rows(0)("InvNo2")
        qrysries1 = ""
        dt2.Dispose()

        qrysries1 = "select max(AutoInc) as inv from mjournal where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"

        dt2 = pmsFillTable(qrysries1, asCon)
        qrysries2 = "select mno as inv2 from mjournal where AutoInc=" & dt2.Rows(0)("inv").ToString

        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(2) = dtt1.Rows(0)("Inv2")
        qrysries2 = ""
        dtt1.Dispose()

        qrysries2 = "select count(mno)as tot from mjournal where mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)
        dr(4) = 0
        dr(5) = dr(3) - dr(4)
        InvCNo += 0

        strresult = dr(1) & "|" & dr(2) & "|" & dr(3) & "|" & dr(4) & "|" & dr(5)
        ' Refund summary goes to cell 7.
        drNew(7) = strresult
        strresult = ""
        dtMain.Rows.Add(dr)

        squery = ""
        qrysries = ""
        qrysries1 = ""
        qrysries2 = ""
        strIn = ""
        qrysries3 = ""
        dt1.Dispose()
        dt3.Dispose()
        dt2.Dispose()
        dtt1.Dispose()
        dtt2.Dispose()
        dtt3.Dispose()

        'enter code for Advace here
        dr = dtMain.NewRow()
        dr(0) = "Advance Payment"
        ' Advance payments are the receipt rows flagged isAdvancePayment=1. The flag is repeated
        ' in every query so the first, last and count stay within that subset.
        squery = "select min(csno) as invno from [money] where [money].isAdvancePayment=1 and mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dt1 = pmsFillTable(squery, asCon)

        qrysries1 = "select mno as invno2 from [money] where csno=" & dt1.Rows(0)("invno").ToString & " and [money].isAdvancePayment=1  and mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dt2 = pmsFillTable(qrysries1, asCon)
        dr(1) = dt2.Rows(0)("InvNo2")
        qrysries1 = ""
        dt2.Dispose()

        qrysries1 = "select max(csno) as inv from [money] where [money].isAdvancePayment=1 and mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dt2 = pmsFillTable(qrysries1, asCon)
        qrysries2 = "select mno as inv2 from [money] where csno=" & dt2.Rows(0)("inv").ToString & " and [money].isAdvancePayment=1 and mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        dr(2) = dtt1.Rows(0)("Inv2")
        qrysries2 = ""
        dtt1.Dispose()
        qrysries2 = "select count(mno)as tot from [money] where [money].isAdvancePayment=1 and mdate between #" & Format(cdt1, "MM\/dd\/yyyy") & "# and #" & Format(cdt2, "MM\/dd\/yyyy") & "#"
        dtt1 = pmsFillTable(qrysries2, asCon)
        ' This row's figures feed only dtMain and the running total; no cell of the returned row
        ' is set from them.
        dr(3) = dtt1.Rows(0)("tot")
        tot += Val(dtt1.Rows(0)("tot").ToString)
        dr(4) = 0
        dr(5) = dr(3) - dr(4)
        InvCNo += 0
        ' Cells 2 and 10 have no source query and are always all-zero summaries.
        drNew(2) = "0|0|0|0|0"

        drNew(10) = "0|0|0|0|0"
        'Datarow added in datatable
        dtGstr1.Rows.Add(drNew)

        ' Every cell still empty at this point is replaced with the zero summary, so consumers
        ' never see a blank cell.
        For J As Integer = 0 To dtGstr1.Columns.Count - 1
            If dtGstr1.Rows(0)(J).ToString = "" Then
                dtGstr1.Rows(0)(J) = "0|0|0|0|0"
            End If
        Next

        ' The advance-payment row is the last row appended to dtMain, added after the summary row
        ' has been placed in dtGstr1.
        dtMain.Rows.Add(dr)
        ' The caller receives the one-row summary table, while the detailed rows remain in the
        ' dtMain it passed in.
        Return dtGstr1
    End Function

#End Region

End Class
