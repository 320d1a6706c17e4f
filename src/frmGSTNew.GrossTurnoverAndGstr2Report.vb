' Collects the data behind a GSTR2 purchase report on this form, using several OleDb (Access)
' databases. dorlelioLoadGrossGSTR1 fills one Header row with firm details from dtCompany, the
' return period, and gross turnover totals from another company database and, for the quarter
' before the period, from the current one. dorlelioGSTR2 asks for a date range, loads the tax
' plan, party and company tables, and fills dtMain and dtAdvancePayment according to the requested
' type. It binds those tables to the two grids and then gathers them, with dtHeader, into dsGSTR2.
' All of these are form-level tables, so dtCompany must hold a row before the header builder runs.
Imports System.Data.OleDb
Imports System.IO
Imports System.IO.Compression
Partial Public Class frmGSTNew
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the one-row Header table from three sources: firm details from dtCompany, which must
    ''' already hold a row, the return period, and turnover totals from the previous year
    ''' database and, for the quarter before the period, from the current one.
    ''' </summary>
    Private Sub dorlelioLoadGrossGSTR1(asCon As OleDbConnection, FromDAte As Date, ToDate As Date)
        ' Any failing statement is skipped and the next one runs, so a missing database or a null
        ' sum leaves its cell DBNull instead of stopping the report.
        On Error Resume Next
        Dim qry As String = ""
        ' A fresh table is made on each call, so the Clear calls that follow find nothing to
        ' remove and the columns below are always added once.
        dtHeader = New DataTable
        dtHeader.Rows.Clear()
        dtHeader.Columns.Clear()
        dtHeader.TableName = "Header"
        dtHeader.Columns.Add(New DataColumn("FirmName", GetType(System.String)))
        dtHeader.Columns.Add(New DataColumn("GSTIN", GetType(System.String)))
        dtHeader.Columns.Add(New DataColumn("RegisteredPerson", GetType(System.String)))
        dtHeader.Columns.Add(New DataColumn("ReturnPeriodFrom", GetType(System.DateTime)))
        dtHeader.Columns.Add(New DataColumn("ReturnPeriodTo", GetType(System.DateTime)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross-CreditGross", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross-SaleDiscount", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevYear_SaleGross-(Disc+Tax)", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross-CreditGross", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross-SaleDiscount", GetType(System.Double)))
        dtHeader.Columns.Add(New DataColumn("GrossTurnOverPrevQtr_SaleGross-(Disc+Tax)", GetType(System.Double)))
        Dim gTotal As Double = 0
        Dim I As Integer = 0

        Dim rowT As DataRow
        rowT = dtHeader.NewRow
        ' The row is added before it is filled, and cells are set by position, so rowT(n) follows
        ' the order of the Add calls above: 0 to 2 firm fields, 3 and 4 the period, 5 to 8 the
        ' other-database totals and 9 to 12 the quarter totals.
        dtHeader.Rows.Add(rowT)
        Dim tmpDt As New DataTable
        rowT(0) = dtCompany.Rows(0)("name") 'FirmNAme 
        rowT(1) = dtCompany.Rows(0)("bstno") 'GSTIN
        rowT(2) = dtCompany.Rows(0)("authorisedPerson") 'RegisteredPerson 

        Dim CurDateFrom As Date = Nothing
        Dim CurDateTo As Date = Nothing
        CurDateFrom = FromDAte
        CurDateTo = ToDate
        rowT(3) = CurDateFrom 'ReturnPeriodFrom
        rowT(4) = CurDateTo 'ReturnPeriodTo
        ''Previous Year


        Dim dirConName As String = ""

        ' Sorting by companyno descending puts the highest-numbered company first, and its
        ' datafile names the database whose totals fill columns 5 to 7.
        qry = "Select * from companylist order by companyno desc"
        tmpDt = dorlelioFillTable(qry, asCon)

        Dim lastyeardbname As String = ""
        Dim dtTemp1 As New DataTable
        If tmpDt.Rows.Count > 0 Then
            lastyeardbname = tmpDt.Rows(0)("datafile")
            dirConName = dorlelioConnectionString

            ' For an Access connection DataSource is the .mdb file path, so its Parent is the
            ' folder, and the other database is looked for beside it as folder\datafile.mdb.
            Dim curPath As String = asCon.DataSource

            Dim di As DirectoryInfo = New DirectoryInfo(curPath)
            Dim filePath As String = ""
            filePath = di.Parent.FullName & Path.DirectorySeparatorChar

            filePath &= lastyeardbname & ".mdb"
            If (File.Exists(filePath)) Then
                dirConName = dorlelioConnectionString
                ' Swaps the current file path inside the connection string for the other file,
                ' keeping the provider settings; this only works if dorlelioConnectionString
                ' contains curPath exactly as written.
                dirConName = dirConName.Replace(curPath, filePath)
                Dim asConPre As New OleDbConnection
                asConPre.ConnectionString = dirConName
                asConPre.Open()
                qry = "select sum(gross) as tot from sale"
                dtTemp1 = dorlelioFillTable(qry, asConPre)
                dorlelioCloseConnection(asConPre)
                If dtTemp1.Rows.Count > 0 Then
                    ' The sum is assigned directly, so when the table has no rows the DBNull fails
                    ' to convert, the error is skipped, and column 5 stays empty.
                    gTotal = dtTemp1.Rows(0)("tot")
                    rowT(5) = gTotal
                End If
                gTotal = 0
                ' The sale row (tp 1) is added and the credit row (tp 2) subtracted, e.g. sale
                ' gross 1000 and credit gross 150 give 850; Val of an empty string turns a null
                ' sum into 0.
                qry = "select 1 as tp, sum(gross) as tot from sale union select 2 as tp, sum(gross) as tot from credit"
                dtTemp1 = dorlelioFillTable(qry, asConPre)
                dorlelioCloseConnection(asConPre)
                For I = 0 To dtTemp1.Rows.Count - 1
                    If dtTemp1.Rows(I)("tp") = 1 Then
                        gTotal = gTotal + Val(dtTemp1.Rows(I)("tot").ToString)
                    Else
                        gTotal = gTotal - Val(dtTemp1.Rows(I)("tot").ToString)
                    End If
                Next
                rowT(6) = gTotal

                gTotal = 0
                ' Gross sales less the product-wise discount for the whole file, with no date
                ' filter.
                qry = "select sum(gross)-sum(prodwisediscount) as tot from sale"
                dtTemp1 = dorlelioFillTable(qry, asConPre)
                dorlelioCloseConnection(asConPre)
                If dtTemp1.Rows.Count > 0 Then
                    gTotal = dtTemp1.Rows(0)("tot")
                End If
                rowT(7) = gTotal
                gTotal = 0
            End If
        End If

        ''Previous Quarter
        ' The quarter before the one the chosen period starts in: asQtrFrom to asCurDate, its last
        ' day. Access reads a #...# date literal month first.
        Dim asCurDate As Date = DateSerial(FromDAte.Year, ((FromDAte.Month - 1) \ 3) * 3 + 1, 1).AddDays(-1)
        ' For a period starting in month 5, ((5-1)\3)*3+1 is 4, so asCurDate is the last day of
        ' month 3 and asQtrFrom the first day of month 1; a start in months 1 to 3 gives October
        ' to December of the year before.
        Dim asQtrFrom As Date = asCurDate.AddDays(1).AddMonths(-3)
        ' The backslash makes each slash literal, so the date separator stays "/" whatever the
        ' machine's culture.
        qry = "select sum(gross) as tot from sale where invdate>=#" & Format(asQtrFrom, "MM\/dd\/yyyy") & "# and invdate<=#" & Format(asCurDate, "MM\/dd\/yyyy") & "#"
        dtTemp1 = dorlelioFillTable(qry, asCon)
        dorlelioCloseConnection(asCon)
        If dtTemp1.Rows.Count > 0 Then
            gTotal = Val(dtTemp1.Rows(0)("tot").ToString)
        End If
        rowT(9) = gTotal
        gTotal = 0
        qry = "select 1 as tp, sum(gross) as tot from sale  where invdate>=#" & Format(asQtrFrom, "MM\/dd\/yyyy") & "# and invdate<=#" & Format(asCurDate, "MM\/dd\/yyyy") & "# union select 2 as tp, sum(gross) as tot from credit  where creditdate>=#" & Format(asQtrFrom, "MM\/dd\/yyyy") & "# and creditdate<=#" & Format(asCurDate, "MM\/dd\/yyyy") & "#"
        dtTemp1 = dorlelioFillTable(qry, asCon)
        dorlelioCloseConnection(asCon)
        For I = 0 To dtTemp1.Rows.Count - 1
            If dtTemp1.Rows(I)("tp") = 1 Then
                ' A null sum, such as when no credit notes fall in the quarter, counts as 0 so the
                ' other row's total is kept.
                gTotal = gTotal + IIf(IsDBNull(dtTemp1.Rows(I)("tot")), 0, dtTemp1.Rows(I)("tot"))
            Else
                gTotal = gTotal - IIf(IsDBNull(dtTemp1.Rows(I)("tot")), 0, dtTemp1.Rows(I)("tot"))
            End If
        Next
        rowT(10) = gTotal

        gTotal = 0
        qry = "select sum(gross)-sum(prodwisediscount) as tot from sale  where invdate>=#" & Format(asQtrFrom, "MM\/dd\/yyyy") & "# and invdate<=#" & Format(asCurDate, "MM\/dd\/yyyy") & "#"
        dtTemp1 = dorlelioFillTable(qry, asCon)
        dorlelioCloseConnection(asCon)
        If dtTemp1.Rows.Count > 0 Then
            gTotal = Val(dtTemp1.Rows(0)("tot").ToString)
        End If
        rowT(11) = gTotal

    End Sub
    ''' <summary>
    ''' Shows the GSTR2 data for a chosen date range; TP "AT" shows only advance payments, "ALL"
    ''' shows purchases and advances, and any other value shows purchases only.
    ''' </summary>
    Public Sub dorlelioGSTR2(frm1 As Object, TP As String, Optional Tag As Integer = 1)
        On Error Resume Next

        Dim dt1 As Date = Nothing
        Dim dt2 As Date = Nothing
      
        Dim cancelClose As Boolean = False
        ' The dialog sets cdt1 and cdt2; if it reports a cancel, nothing is loaded and the grids
        ' keep their earlier data.
        Sk_CallDateDialog(cancelClose)
        If cancelClose = True Then
            Exit Sub
        End If

        ' P_Dt1 and P_Dt2 hold the range as yyyy/MM/dd text, while dt1 and dt2 keep the Date
        ' values for the query routines.
        P_Dt1 = Format(cdt1, "yyyy\/MM\/dd")
        P_Dt2 = Format(cdt2, "yyyy\/MM\/dd")
        dt1 = cdt1
        dt2 = cdt2

        Dim asCon As New OleDbConnection
        ' This one connection serves every query below and is closed only at the end of the
        ' method.
        dorlelioOpenConnection(asCon)

        dtTaxPlan = New DataTable
        dtTaxStructure = New DataTable
        dtParty = New DataTable
        dtCompany = New DataTable


        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()

        dtCompany = dorlelioFillTable("Select * from company", asCon)


        dtTaxPlan = dorlelioFillTable("Select * from taxplan", asCon)
        dtTaxStructure = dorlelioFillTable("select * from taxplanstructure", asCon)
        dtParty = dorlelioFillTable("select * from Party", asCon)
        dtCompany = dorlelioFillTable("select * from Company", asCon)



        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain.Dispose()
        ' dtMain is replaced rather than reused so no earlier columns or rows carry over into the
        ' new report.
        dtMain = New DataTable
        dtMain.TableName = "PurchaseTable"
        '##############GROSS TURN OVER

        pmsLoadGrossGSTR2(asCon)

        '############End GROSS TURN OVER
        asCreateColumnForDetailsGSTR2(dtMain)
        If TP <> "AT" Then
            asPrepairDataTableWithqueryGSTR2(dtMain, TP, dt1, dt2, asCon, False)
            ' The grid is unbound before Rows.Clear, since a DataGridView will not clear rows
            ' while it has a data source.
            dg.DataSource = Nothing
            dg.Rows.Clear()
            dg.Columns.Clear()
            dg.DataSource = dtMain
        End If

        ' dtAdvancePayment is rebuilt only for "ALL" and "AT"; for other types it keeps whatever
        ' it held before and is still added to dsGSTR2 below.
        If TP = "ALL" Or TP = "AT" Then
            dtAdvancePayment.Clear()
            dtAdvancePayment.Columns.Clear()
            dtAdvancePayment.Dispose()
            dtAdvancePayment = New DataTable
            dtAdvancePayment.TableName = "AdvancePaymentTable"
            asCreateColumnForAdvanceDetailsGSTR2(dtAdvancePayment)
            asPrepairDataTableWithqueryAdvanceGSTR2(dtAdvancePayment, dt1, dt2, asCon)

            dg1.DataSource = Nothing
            dg1.Rows.Clear()
            dg1.Columns.Clear()
            dg1.DataSource = dtAdvancePayment

            If SplitContainer1.Panel1Collapsed = True Then
                SplitContainer1.Panel1Collapsed = False
            End If

            ' For "AT" the purchase panel is collapsed so only the advance grid shows; for "ALL"
            ' both panels stay open.
            If TP = "AT" Then
                SplitContainer1.Panel1Collapsed = True
            Else
                SplitContainer1.Panel2Collapsed = False
            End If
        Else
            dg1.DataSource = Nothing
            dg1.Rows.Clear()
            dg1.Columns.Clear()
            ' Collapsing panel 2 leaves the purchase grid as the only one visible.
            SplitContainer1.Panel2Collapsed = True
        End If


        dtTaxPlan.TableName = "TaxPlan"
        dtTaxStructure.TableName = "TaxStructure"
        dtParty.TableName = "Party"
        dtCompany.TableName = "Company"
        ' Clearing first releases the tables from dsGSTR2, since a DataTable can belong to only
        ' one DataSet and re-adding it would otherwise fail.
        dsGSTR2.Tables.Clear()
        dsGSTR2.Tables.Add(dtMain)
        dsGSTR2.Tables.Add(dtAdvancePayment)
        dsGSTR2.Tables.Add(dtTaxPlan)
        dsGSTR2.Tables.Add(dtTaxStructure)
        dsGSTR2.Tables.Add(dtParty)
        dsGSTR2.Tables.Add(dtCompany)
        dsGSTR2.Tables.Add(dtHeader)

        asCon.Close()
    End Sub

End Class
