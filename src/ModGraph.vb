' Builds a sales graph report for a chosen date range, grouped by day, month or year. The
' procedure opens an OleDb connection and asks for the dates and grouping through dialogs. It sums
' cash (invoicetype 1) and credit (invoicetype 2) gross from the sale table, writes one row per
' period into temp4, and reads temp4 back under display column names. That table then feeds the
' DMW.rpt Crystal report, shown in a modal viewer.
Option Explicit On


Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Module ModGraph
    Public Sub RG_DMWGraphReport()
        Dim xparty As String
        Using Con As New OleDbConnection
        Con.ConnectionString = pmsConnectionString : Con.Open()
        Dim otherFlag As Boolean = False
        ' If the date dialog sets otherFlag, the sub returns at once; otherwise cdt1 and cdt2 hold
        ' the range bounds used below.
        Sk_CallDateDialog(otherFlag) : If otherFlag = True Then Exit Sub
        ' The escaped slashes force a literal "/" so the #...# date literals in the SQL read as
        ' month/day/year whatever the local date separator is.
        P_Dt1 = Format(cdt1, "MM\/dd\/yyyy")
        P_Dt2 = Format(cdt2, "MM\/dd\/yyyy")


        Dim carr, cquery, cwidth, ccolwid, cstr2 As Object
        carr = "Date Wise,|SL|Month Wise,Year Wise"
        cquery = "SELECT TYPE"
        cwidth = "1000"
        ccolwid = "1"
        cstr2 = "Cash Sale,Credit Sale,Total Sale,Credit Note,Purchase,Debit Note,Collection,Expense,Cash Closing,Cash To Bank,Profit"
        cquery = "SELECT TYPE"
        cwidth = "1000"
        ccolwid = "1"
        xparty = ""
        ' The loop below takes the column 1 label of each checked grid row, so if several rows are
        ' checked the last one wins.
        JK_LoadCusparty(carr, 1, cquery, cwidth, ccolwid, 2, Con, 1, "", "", cstr2, 1, cquery, cwidth, ccolwid, 1) 'BASIS


        If JK_FrmCusparty.JK_Close = True Then Exit Sub
        For I As Integer = 0 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
            If JK_FrmCusparty.DataGridView1.Rows(I).Cells.Item(0).Value = True Then
                xparty = JK_FrmCusparty.DataGridView1.Rows(I).Cells.Item(1).Value
            End If
        Next
        ' temp4 is emptied here so it holds only this run's periods.
        pmsRunQuery("delete from temp4", Con)
        If xparty = "Date Wise" Then
            ' DateDiff counts whole days between the bounds, so a range from the 1st to the 11th
            ' gives 10 and passes, while the 1st to the 12th gives 11 and is rejected.
            Dim xx As Long = DateDiff(DateInterval.Day, cdt1, cdt2)
            If xx > 10 Then
                MsgBox("Date Range Should Not Greater Than 10")
                Exit Sub
            End If
        End If
        Dim ss As Object
        ss = ""
        If xparty = "Date Wise" Then
            ' The inner union sums gross per date separately for cash and credit, with 0 in the
            ' other column, and the outer grouping merges them; a date with 500 cash and 200
            ' credit yields cash 500, credit 200, totsale 700.
            ss = "select sum(cashsale) as cash,sum(creditsale) as credit,sum(cashsale+creditsale) as totsale," & _
            "format( invdate,'dd-MMM-yy') as datename from ( " & _
            "select sum(gross) as cashsale,0 as creditsale, invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=1  group by invdate " & _
            "union all " & _
            "select 0 as cashsale,sum(gross) as creditsale,invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=2 group by invdate ) as xxx " & _
            "group by invdate order by invdate"
        ElseIf xparty = "Month Wise" Then
            ' Same inner union, regrouped by year and month number; the loop later turns YR and
            ' MNT into a label.
            ss = "select sum(cashsale) as cash,sum(creditsale) as credit,sum(cashsale+creditsale) as totsale," & _
            "YEAR( invdate) as YR,MONTH( invdate) as MNT from ( " & _
            "select sum(gross) as cashsale,0 as creditsale, invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=1  group by invdate " & _
            "union all " & _
            "select 0 as cashsale,sum(gross) as creditsale,invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=2 group by invdate ) as xxx " & _
            "GROUP BY YEAR(invdate) ,MONTH(invdate)  " & _
            "ORDER BY YEAR(invdate) ,MONTH(invdate) "
        ElseIf xparty = "Year Wise" Then
            ss = "select sum(cashsale) as cash,sum(creditsale) as credit,sum(cashsale+creditsale) as totsale," & _
            "YEAR( invdate) as YR from ( " & _
            "select sum(gross) as cashsale,0 as creditsale, invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=1  group by invdate " & _
            "union all " & _
            "select 0 as cashsale,sum(gross) as creditsale,invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=2 group by invdate ) as xxx " & _
            "GROUP BY YEAR(invdate) ORDER BY YEAR(invdate)"

        End If

        Dim dg As New DataTable
        dg = pmsFillTable(ss, Con)
        Dim cash, credit, tsale As Double
        Dim xdate As String
        cash = 0 : credit = 0 : tsale = 0 : xdate = ""
        For I As Integer = 0 To dg.Rows.Count - 1
            cash = dg.Rows(I)("cash")
            credit = dg.Rows(I)("credit")
            tsale = dg.Rows(I)("totsale")
            If xparty = "Date Wise" Then
                xdate = dg.Rows(I)("datename")
            ElseIf xparty = "Month Wise" Then
                Dim mydate As Object
                ' Day 1 only completes the date; a MNT of 4 formats as "Apr-" followed by the
                ' two-digit year.
                mydate = DateSerial(CInt(dg.Rows(I)("YR")), CInt(dg.Rows(I)("MNT")), 1)
                xdate = Format(CDate(mydate), "MMM-yy")
            ElseIf xparty = "Year Wise" Then
                xdate = dg.Rows(I)("YR")
            End If
            ' InvNo carries the period label and double1 to double3 carry cash, credit and total.
            ss = "insert into temp4(InvNo,double1,double2,double3) values ('" & xdate & "'," & _
                cash & "," & credit & "," & tsale & ")"
            pmsRunQuery(ss, Con)
        Next

        dg = pmsFillTable("SELECT invno as [TYPE]," & _
        "double1 AS  [CASH]," & _
        "double2 AS  [CREDIT]," & _
        "double3 AS  [TOT SALE] FROM temp4", Con)

        Dim DS As New DataSet
        DS.Tables.Add(dg)
        Dim rptdoc As New ReportDocument
        rptdoc.FileName = Application.StartupPath + "\DMW.rpt"
        ' The report's first table is bound to the in-memory table, so DMW.rpt in the startup
        ' folder must expect these four columns.
        rptdoc.Database.Tables(0).SetDataSource(DS.Tables(0))
        rptdoc.Refresh()
        rptdoc.VerifyDatabase()
        rptdoc.SummaryInfo.ReportTitle = cdt2
        With pmsReportViewer
            .CrystalReportViewer1.ReportSource = rptdoc
            .CrystalReportViewer1.Zoom(75)
            .ShowDialog()
        End With
        ' Closing happens only after the modal viewer returns, so the document stays alive while
        ' it is displayed.
        rptdoc.Close()
        rptdoc.Dispose()

        End Using
    End Sub
End Module
