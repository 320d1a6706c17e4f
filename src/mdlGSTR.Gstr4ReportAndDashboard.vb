' Builds the GSTR-4 return preview and a sales chart, both from data read over OLE DB and shown in
' Crystal Reports. GSTR4_GSTR4 asks for a date range and fills sale, purchase and advance-payment
' tables through shared helpers. It then cuts those tables into named tables by row filter,
' collects them in one DataSet and binds each to the main report or one of its subreports before
' showing a modal viewer. GSTR4_GRAPHDemo totals cash and credit sales by day, month or year,
' stages the totals in temp4 and charts them. Both procedures read the period from Cdt1 and Cdt2
' after the date dialog. GSTR4_GSTR4 rebuilds the tables kept outside the method on each run.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json

Partial Module mdlGSTR
    ''' <summary>
    ''' Rebuilt on every GSTR4_GSTR4 run. After a run it holds the period's advance payments plus
    ''' those from the year start up to the day before the period.
    ''' </summary>
    Public dtAdvancePayment As DataTable

    Sub GSTR4_GSTR4(ByVal frm As Object)
        ' A failing statement ends the report with its message and closes the connections; no
        ' preview is shown.
        On Error GoTo DataFailed
        ' Opened before the date dialog, so every early exit below must close it.
        Dim CON As New OleDb.OleDbConnection
        CON.ConnectionString = pmsConnectionString
        CON.Open()
        Dim F As Boolean = False
        ' When F comes back True the report stops here and closes the connection. Otherwise Cdt1
        ' and Cdt2 are taken as the period.
        Call JK_ModCommonForAll.Sk_CallDateDialog(F)
        If F = True Then CON.Close() : Exit Sub
        ' The escaped slash keeps a literal "/" whatever the culture's date separator. This gives
        ' the month/day/year text that Access-style #date# literals expect.
        JK_ModCommonForAll.P_Dt1 = Format(Cdt1, "MM\/dd\/yyyy")
        JK_ModCommonForAll.P_Dt2 = Format(Cdt2, "MM\/dd\/yyyy")
        Dim DS As New DataSet
        dtCompany = New DataTable
        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        ' Only the first company row is used below, for yearfrom and statecode. With an empty
        ' company table the Rows(0) reads raise an error and control goes to DataFailed.
        dtCompany = pmsFillTable("Select * from company", CON)
        dtCompany.TableName = "Company"
        DS.Tables.Add(dtCompany)
        dtTaxPlan = pmsFillTable("Select * from taxplan", CON)
        dtTaxStructure = pmsFillTable("select * from taxplanstructure", CON)

        ' The null-conditional calls skip the cleanup on the first run, when no table exists yet.
        dtMain?.Clear()
        dtMain?.Columns.Clear()
        dtMain?.Dispose()

        dtMain = New DataTable
        dtMain.TableName = "SaleTable"
        asCreateColumnForDetailsGSTR1(dtMain)
        asPrepairDataTableWithqueryGSTR1(dtMain, "ALL", Cdt1, Cdt2, CON, 0)

        GSTR3_dt_Sale?.Clear()
        GSTR3_dt_Sale?.Columns.Clear()
        GSTR3_dt_Sale?.Dispose()
        GSTR3_dt_Sale = New DataTable
        ' Copy replaces the Clone result, leaving a table with both schema and rows that no longer
        ' depends on dtMain. The copy is needed because dtMain is cleared and refilled with
        ' purchases just after.
        GSTR3_dt_Sale = dtMain.Clone()
        GSTR3_dt_Sale = dtMain.Copy
        GSTR3_dt_Sale.TableName = "GSTR3_SALE"

        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()

        dtMain = New DataTable
        dtMain.TableName = "PurchaseTable"
        asCreateColumnForDetailsGSTR2(dtMain)
        asPrepairDataTableWithqueryGSTR2(dtMain, "ALL", Cdt1, Cdt2, CON, False)
        GSTR3_dt_Purchase?.Clear()
        GSTR3_dt_Purchase?.Columns.Clear()
        GSTR3_dt_Purchase?.Dispose()
        GSTR3_dt_Purchase = New DataTable
        GSTR3_dt_Purchase = dtMain.Clone()
        GSTR3_dt_Purchase = dtMain.Copy
        GSTR3_dt_Purchase.TableName = "GSTR3_Purchase"

        dtAdvancePayment?.Clear()
        dtAdvancePayment?.Columns.Clear()
        dtAdvancePayment?.Dispose()
        dtAdvancePayment = New DataTable
        dtAdvancePayment.TableName = "AdvancePaymentTable"
        asCreateColumnForAdvanceDetailsGSTR2(dtAdvancePayment)
        asPrepairDataTableWithqueryAdvanceGSTR2(dtAdvancePayment, Cdt1, Cdt2, CON)
        Dim dtAdvancex As New DataTable
        ' Snapshot taken before the second fill below adds earlier rows, so dtAdvancex keeps only
        ' the chosen period.
        dtAdvancex = dtAdvancePayment.Clone()
        dtAdvancex = dtAdvancePayment.Copy
        dtAdvancex.TableName = "GSTR3_PADV"
        ' The period's advance payments stay in dtAdvancex for 8A and 8B. dtAdvancePayment also
        ' takes those from the year start to the day before Cdt1, which 8B_1 and 8B_2 pick below.
        asPrepairDataTableWithqueryAdvanceGSTR2(dtAdvancePayment, CDate(dtCompany.Rows(0)("yearfrom").ToString()), Cdt1.AddDays(-1), CON)

        Dim dt1 As New DataTable
        ' Every filter works on the table's shared DefaultView, so each RowFilter replaces the
        ' last one. ToTable copies just the visible rows into a new table. isnull(GSTIN,'') makes
        ' a null GSTIN count as empty.
        Dim DV As DataView = GSTR3_dt_Purchase.DefaultView
        DV.RowFilter = ("Documenttype='PUR' and isnull(GSTIN,'')<>'' AND TAXPERCENT>0 AND OPERATOR=1")
        dt1 = DV.ToTable()
        dt1.TableName = "GSTR3_4_1"
        DS.Tables.Add(dt1)

        Dim dt2 As New DataTable
        ' Clearing the filter before moving DV to another view leaves the previous table
        ' unfiltered for any later user of its DefaultView.
        DV.RowFilter = ""
        DV = GSTR3_dt_Purchase.DefaultView
        DV.RowFilter = ("Documenttype IN ('PURREVERCE','VHRREVERCE','MJRNLREVERCE') AND TAXPERCENT>0 AND OPERATOR=1 and isnull(GSTIN,'')<>''")
        dt2 = DV.ToTable()
        dt2.TableName = "GSTR3_4_2"
        DS.Tables.Add(dt2)

        Dim dt3 As New DataTable
        DV.RowFilter = ""
        DV = GSTR3_dt_Purchase.DefaultView
        ' Same PUR rows as GSTR3_4_1, but only those with no GSTIN.
        DV.RowFilter = ("Documenttype='PUR' and isnull(GSTIN,'')='' AND TAXPERCENT>0 AND OPERATOR=1")
        dt3 = DV.ToTable()
        dt3.TableName = "GSTR3_4_3"
        DS.Tables.Add(dt3)

        DV.RowFilter = ""
        DV = GSTR3_dt_Sale.DefaultView
        Dim dt4 As New DataTable
        ' Sales and credit notes go to one table. GSTR3_4_10 further down takes sales alone.
        DV.RowFilter = ("Documenttype IN ('SALE','CREDIT') AND OPERATOR=1")
        dt4 = DV.ToTable()
        dt4.TableName = "GSTR3_4_6"
        DS.Tables.Add(dt4)

        DV.RowFilter = ""
        DV = dtAdvancex.DefaultView
        Dim dt5 As New DataTable

        ' Intra-state advances: the row's state code equals the company's and the integrated tax
        ' is zero. With company statecode 24, a row with STATECODE 24 and IntegratedTaxAmount 0
        ' lands here. A row with STATECODE 27 and StateTaxAmount 0 goes to 8B. A row with
        ' STATECODE 24 and IntegratedTaxAmount 50 goes to neither.
        DV.RowFilter = "DocType = 'VHR' AND " & "OPERATOR=1 and isAdvancePayment=1  AND TAXPERCENT>0 AND IntegratedTaxAmount=0" & " " & "AND STATECODE='" & dtCompany.Rows(0)("statecode") & "'"
        dt5 = DV.ToTable()
        dt5.TableName = "GSTR4_8A"
        DS.Tables.Add(dt5)

        DV.RowFilter = ""
        DV = dtAdvancex.DefaultView
        Dim dt6 As New DataTable
        DV.RowFilter = "DocType = 'VHR' AND " & "OPERATOR=1 and isAdvancePayment=1  AND TAXPERCENT>0 AND StateTaxAmount=0" & " " & "AND STATECODE<>'" & dtCompany.Rows(0)("statecode") & "'"
        dt6 = DV.ToTable()
        dt6.TableName = "GSTR4_8B"
        DS.Tables.Add(dt6)

        '----START GET VHR VOUCHER LINKED

        Dim ConB As New OleDb.OleDbConnection
        ' A second connection serves the voucher lookup and the parameter read. It is closed after
        ' the viewer returns, or in DataFailed.
        pmsOpenConnection(ConB)
        Dim dtTemp As New DataTable

        ' Finds vouchers from the year start to the day before Cdt1 that have a Dr detail line
        ' whose amount equals an ADJUSTVALUE row of type 7 pointing at the voucher through tono.
        Dim gstrqAdvanceVoucherfold As String = "SELECT VOUCHER.MNO FROM (VOUCHER LEFT JOIN VOUCHERDETAIL ON VOUCHER.MNO=VOUCHERDETAIL.MNO)LEFT JOIN ADJUSTVALUE ON VOUCHER.MNO=ADJUSTVALUE.tono WHERE VOUCHERDETAIL.acctype='Dr' AND ADJUSTVALUE.amount=VOUCHERDETAIL.dramount AND ADJUSTVALUE.type=7 AND VOUCHER.mdate BETWEEN #" & Format(CDate(dtCompany.Rows(0)("yearfrom").ToString()), "MM\/dd\/yyyy") & "# AND #" & Format(Cdt1.AddDays(-1), "MM\/dd\/yyyy") & "#"

        dtTemp = pmsFillTable(gstrqAdvanceVoucherfold, ConB)
        Dim VhrValue As Object
        VhrValue = ""
        ' Builds a quoted, comma-separated MNO list for an IN filter. For example, MNOs 12 and 15
        ' give '12','15'.
        For X As Integer = 0 To dtTemp.Rows.Count - 1
            If VhrValue = "" Then
                VhrValue = "'" & dtTemp.Rows(X)("MNO").ToString() & "'"
            Else
                VhrValue = VhrValue & ",'" & dtTemp.Rows(X)("MNO").ToString() & "'"
            End If
        Next
        DV.RowFilter = ""
        DV = dtAdvancePayment.DefaultView
        Dim dt7 As New DataTable
        ' With no matching voucher the IN clause is dropped, since an empty list cannot follow IN.
        ' The filter asks for DocType 'VHR-NORECORD' instead.
        If VhrValue = "" Then
            DV.RowFilter = "DocType = 'VHR-NORECORD' AND " & "OPERATOR=1 and isAdvancePayment=1  AND TAXPERCENT>0 AND IntegratedTaxAmount=0" & " " & "AND STATECODE='" & dtCompany.Rows(0)("statecode") & "'"
        Else
            ' Filters dtAdvancePayment, which also holds the earlier-year rows, to the listed
            ' vouchers. The remaining conditions are the intra-state ones used for 8A.
            DV.RowFilter = "DocType = 'VHR' and MNO in (" & VhrValue & ")" & " " & "AND OPERATOR=1 and isAdvancePayment=1  AND TAXPERCENT>0 AND IntegratedTaxAmount=0" & " " & "AND STATECODE='" & dtCompany.Rows(0)("statecode") & "'"
        End If
        dt7 = DV.ToTable()
        dt7.TableName = "GSTR4_8B_1"
        DS.Tables.Add(dt7)

        ''8B_1 END------------------------
        ''8B-2 START----------------------
        DV.RowFilter = ""
        DV = dtAdvancePayment.DefaultView
        Dim dt8 As New DataTable
        If VhrValue = "" Then
            ' Inter-state counterpart of 8B_1: state code differs from the company's and state tax
            ' is zero, with the same voucher-list rule.
            DV.RowFilter = "DocType = 'VHR-NORECORD' AND " & "OPERATOR=1 and isAdvancePayment=1  AND TAXPERCENT>0 AND StateTaxAmount=0" & " " & "AND STATECODE<>'" & dtCompany.Rows(0)("statecode") & "'"
        Else
            DV.RowFilter = "DocType = 'VHR' and MNO in (" & VhrValue & ")" & " " & "AND OPERATOR=1 and isAdvancePayment=1  AND TAXPERCENT>0 AND StateTaxAmount=0" & " " & "AND STATECODE<>'" & dtCompany.Rows(0)("statecode") & "'"
        End If

        dt8 = DV.ToTable()
        dt8.TableName = "GSTR4_8B_2"
        DS.Tables.Add(dt8)

        '8B_2 END----------------


        ''---COMPOSITION TAX RATE ==1
        Dim CompositionTaxRate = 1
        ' The composition rate keeps its default of 1 unless the first matching parameter2 row has
        ' a non-blank FiledValue2. UCASE makes the field-name match case-insensitive.
        dtTemp = pmsFillTable("select * from parameter2 where ucase(FieldName1)='COMPOSITIONTAXRATE' AND FiledValue2 IS NOT NULL", ConB)
        If dtTemp.Rows.Count > 0 Then
            If Not dtTemp.Rows(0)("FiledValue2").ToString() = "" Then
                CompositionTaxRate = dtTemp.Rows(0)("FiledValue2").ToString()
            End If
        End If
        ''---START GET MULTY VOUCTYPE COMPOSITION FROM TOBLE
        DV.RowFilter = ""
        DV = GSTR3_dt_Sale.DefaultView
        Dim dt9 As New DataTable

        ' Only SALE documents, with credit notes left out.
        DV.RowFilter = ("Documenttype IN ('SALE') AND OPERATOR=1")
        dt9 = DV.ToTable()
        dt9.TableName = "GSTR3_4_10"
        DS.Tables.Add(dt9)


        Dim RPT As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim SubRPT76, SubRPT77, SubRPT3_1, SubRPT4, SubRPT5, SubRPT5_1, SubRPT5_2, SubRPT10 As CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' The report file is loaded from the application's startup folder. Its first two tables
        ' are bound by position, so their order in the file must match Company and then GSTR3_4_1.
        RPT.FileName = System.Windows.Forms.Application.StartupPath & "\GSTR-4.rpt"
        RPT.Database.Tables(0).SetDataSource(DS.Tables("Company"))
        RPT.Database.Tables(1).SetDataSource(DS.Tables("GSTR3_4_1"))

        SubRPT76 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' OpenSubreport returns the named subreport and replaces the object created on the line
        ' before. A name missing from GSTR-4.rpt raises an error that goes to DataFailed.
        SubRPT76 = RPT.OpenSubreport("4B")
        SubRPT76.Database.Tables(0).SetDataSource(DS.Tables("GSTR3_4_2"))


        SubRPT77 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        SubRPT77 = RPT.OpenSubreport("4C")
        SubRPT77.Database.Tables(0).SetDataSource(DS.Tables("GSTR3_4_3"))


        SubRPT3_1 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        SubRPT3_1 = RPT.OpenSubreport("REPORT2")
        SubRPT3_1.Database.Tables(0).SetDataSource(DS.Tables("GSTR3_4_6"))


        SubRPT4 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        SubRPT4 = RPT.OpenSubreport("REPORT4")
        SubRPT4.Database.Tables(0).SetDataSource(DS.Tables("GSTR4_8A"))

        SubRPT5 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        SubRPT5 = RPT.OpenSubreport("REPORT5")
        SubRPT5.Database.Tables(0).SetDataSource(DS.Tables("GSTR4_8B"))


        SubRPT5_1 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        SubRPT5_1 = RPT.OpenSubreport("8B1")
        SubRPT5_1.Database.Tables(0).SetDataSource(DS.Tables("GSTR4_8B_1"))


        SubRPT5_2 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        SubRPT5_2 = RPT.OpenSubreport("8B2")
        SubRPT5_2.Database.Tables(0).SetDataSource(DS.Tables("GSTR4_8B_2"))


        SubRPT10 = New CrystalDecisions.CrystalReports.Engine.ReportDocument
        SubRPT10 = RPT.OpenSubreport("R10")
        SubRPT10.Database.Tables(0).SetDataSource(DS.Tables("GSTR3_4_10"))


        ' Refresh and VerifyDatabase run after every table is bound and before the report reaches
        ' the viewer.
        RPT.Refresh()
        RPT.VerifyDatabase()

        ' Two values travel in one title string joined by "@", for example the end date followed
        ' by "@1" with the default rate. The report has to split on "@" to read them.
        RPT.SummaryInfo.ReportTitle = Cdt2 & "@" & CompositionTaxRate
        Dim rptview As pmsReportViewer = pmsReportViewer
        rptview.CrystalReportViewer1.ReportSource = RPT
        rptview.CrystalReportViewer1.Zoom(75)


        ' ShowDialog blocks until the viewer closes, so the connections stay open while the
        ' preview is shown.
        rptview.ShowDialog()
        rptview = Nothing
        ConB.Close()
        CON.Close()
        Exit Sub
' Shows the error text and closes both connections. ConB is always created before any statement
' that can fail after it is declared.
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        ConB?.Close()
        CON.Close()
    End Sub

    ''' <summary>
    ''' There is no error handler here, so a failing statement propagates to the caller and CON is
    ''' left open.
    ''' </summary>
    Sub GSTR4_GRAPHDemo(ByVal frm As Object)

        Dim CON As New OleDb.OleDbConnection
        CON.ConnectionString = pmsConnectionString
        CON.Open()
        Dim F As Boolean = False
        Call JK_ModCommonForAll.Sk_CallDateDialog(F)
        If F = True Then CON.Close() : Exit Sub
        JK_ModCommonForAll.P_Dt1 = Format(Cdt1, "MM\/dd\/yyyy")
        JK_ModCommonForAll.P_Dt2 = Format(Cdt2, "MM\/dd\/yyyy")
        Dim dtType = "Date Wise,|SL|Month Wise,Year Wise"
        Dim pmsQueryType = "SELECT TYPE"
        Dim pmsQueryWidth = "1000"
        Dim pmsQuerySort = "1"
        Dim QueryTypeValue = "Cash Sale,Credit Sale,Total Sale,Credit Note,Purchase,Debit Note,Collection,Expense,Cash Closing,Cash To Bank,Profit"
        pmsQueryType = "SELECT TYPE"
        pmsQueryWidth = "1000"
        pmsQuerySort = "1"
        Dim str As String = ""
        ' Opens the picker with the three grouping choices. JK_Close set to True means the user
        ' left without choosing, and the method returns.
        JK_ModCusparty.JK_LoadCusparty(dtType, 1, pmsQueryType, pmsQueryWidth, pmsQuerySort, 2, CON, 1, "", "", QueryTypeValue, 1, pmsQueryType, pmsQueryWidth, pmsQuerySort, 1, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
        If JK_FrmCusparty.JK_Close Then CON.Close() : Exit Sub

        Dim n As Integer
        ' Each ticked row overwrites str, so when several are ticked the last one in grid order
        ' wins.
        For n = 0 To JK_FrmCusparty.DataGridView1.Rows.Count - 1
            If JK_FrmCusparty.DataGridView1.Rows(n).Cells(0).Value = True Then str = JK_FrmCusparty.DataGridView1.Rows(n).Cells(1).Value
        Next

        If str = "" Then
            MsgBox("Select A Type")
            CON.Close()
            Exit Sub
        End If
        ' temp4 is emptied first so the chart shows only this run's rows.
        pmsRunQuery("delete from temp4", CON)
        If str = "Date Wise" Then
            Dim pmsDateDiff As Long
            ' DateDiff counts day boundaries. The 1st to the 11th gives 10 and is allowed; the 1st
            ' to the 12th gives 11 and is refused, so at most 11 days are charted.
            pmsDateDiff = DateDiff(DateInterval.Day, Cdt1, Cdt2)
            If pmsDateDiff > 10 Then
                MsgBox("Date Range Should Not Greater Than 10")
                CON.Close()
                Exit Sub
            End If
        End If

        Dim pmsSql = ""
        If str = "Date Wise" Then
            ' Each union branch sums one invoice type per date and puts zero in the other column.
            ' The outer sum then merges them: a day with cash 500 and credit 300 gives cash 500,
            ' credit 300 and totsale 800.
            pmsSql = "select sum(cashsale) as cash,sum(creditsale) as credit,sum(cashsale+creditsale) as totsale,format( invdate,'dd-MMM-yy') as datename from ( select sum(gross) as cashsale,0 as creditsale, invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=1  group by invdate " &
                     "union all " &
                     "select 0 as cashsale,sum(gross) as creditsale,invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=2 group by invdate ) as xxx group by invdate order by invdate"

        ElseIf str = "Month Wise" Then

            ' The inner query still groups by date. The outer query then regroups the daily rows
            ' into one row per year and month.
            pmsSql = "select sum(cashsale) as cash,sum(creditsale) as credit,sum(cashsale+creditsale) as totsale,YEAR( invdate) as YR,MONTH( invdate) as MNT from ( select sum(gross) as cashsale,0 as creditsale, invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=1  group by invdate " &
                     "union all " &
                     "select 0 as cashsale,sum(gross) as creditsale,invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=2 group by invdate ) as xxx " &
                     "GROUP BY YEAR(invdate) ,MONTH(invdate)  ORDER BY YEAR(invdate) ,MONTH(invdate) "
        ElseIf str = "Year Wise" Then
            pmsSql = "select sum(cashsale) as cash,sum(creditsale) as credit,sum(cashsale+creditsale) as totsale,YEAR( invdate) as YR from ( select sum(gross) as cashsale,0 as creditsale, invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=1  group by invdate " &
                     "union all " &
                     "select 0 as cashsale,sum(gross) as creditsale,invdate from sale where invdate between #" & P_Dt1 & "# and #" & P_Dt2 & "# and invoicetype=2 group by invdate ) as xxx " &
                     "GROUP BY YEAR(invdate) ORDER BY YEAR(invdate)"


        End If

        Dim dtQuery As New DataTable
        dtQuery = pmsFillTable(pmsSql, CON)
        Dim varSaleCash As Double = 0
        Dim varSaleCredit As Double = 0
        Dim varSaleTotal As Double = 0
        Dim varMonthName As String = ""
        Dim varTemp
        ' Each result row becomes one temp4 row: the label goes in InvNo and cash, credit and
        ' total go in double1 to double3.
        For RowX As Integer = 0 To dtQuery.Rows.Count - 1
            varSaleCash = dtQuery.Rows(RowX)("cash")
            varSaleCredit = dtQuery.Rows(RowX)("credit")
            varSaleTotal = dtQuery.Rows(RowX)("totsale")
            If str = "Date Wise" Then
                varMonthName = dtQuery.Rows(RowX)("datename")
            ElseIf str = "Month Wise" Then
                ' Day 1 is added so CDate can read the month and year as a date for the MMM-yy
                ' label. The date is built from its parts, so the culture's date order does not matter.
                varTemp = DateSerial(CInt(dtQuery.Rows(RowX)("YR")), CInt(dtQuery.Rows(RowX)("MNT")), 1)
                varMonthName = Format(CDate(varTemp), "MMM-yy")
            ElseIf str = "Year Wise" Then
                ' For yearly grouping the label is just the year number.
                varMonthName = dtQuery.Rows(RowX)("YR")
            End If

            pmsSql = "insert into temp4(InvNo,double1,double2,double3) values ('" & varMonthName & "'," & varSaleCash & "," & varSaleCredit & "," & varSaleTotal & ")"
            pmsRunQuery(pmsSql, CON)
        Next

        ' Columns are renamed to the field names DMW.rpt reads: TYPE, CASH, CREDIT and TOT SALE.
        dtQuery = pmsFillTable("SELECT invno as [TYPE],double1 AS  [CASH],double2 AS  [CREDIT],double3 AS  [TOT SALE] FROM temp4", CON)

        Dim DS As New DataSet
        DS.Tables.Add(dtQuery)

        Dim RPT As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        RPT.FileName = Application.StartupPath & "\DMW.rpt"
        RPT.Database.Tables(0).SetDataSource(DS.Tables(0))
        RPT.Refresh()
        RPT.VerifyDatabase()
        ' Unlike GSTR-4, the title carries only the end date.
        RPT.SummaryInfo.ReportTitle = Cdt2
        Dim rptview As pmsReportViewer = pmsReportViewer
        rptview.CrystalReportViewer1.ReportSource = RPT
        rptview.CrystalReportViewer1.Zoom(75)
        rptview.ShowDialog()
        rptview = Nothing
        CON.Close()
    End Sub

    Sub GSTR4_Dashboard(ByVal frm As Object)
        ' Shows a new SaleDas1 form without waiting for it and returns at once.
        Dim sdas1 As New SaleDas1
        sdas1.Show()
    End Sub

End Module
