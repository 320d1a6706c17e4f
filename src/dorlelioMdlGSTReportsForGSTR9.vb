' Builds a GSTR9 summary of advances adjusted against sales, and binds a nil-rated, exempt and
' non-GST supplies table to a grid. For the advance table, one routine adds five columns and
' another adds three fixed rows: total labels, a blank row that later gets the grand totals, and
' captions. The query routine then appends one row per place-of-supply and rate group from index 3
' on, and adds the finished table to the module-wide gsthsn DataSet. It stages tax names and rates
' in the temp table and voucher numbers in temp1, then joins both to advance receipts, so those
' scratch tables are emptied and refilled on each call. Every routine uses On Error Resume Next,
' so a failing statement is skipped rather than stopping the routine.
Imports System.Data.OleDb
Imports brimeRa.clsclsGSTReports
Imports brimeRa.mdlCommon
Imports brimeRa.GSTR1Common

Partial Module dorlelioMdlGSTReports
    ''' <summary>
    ''' Shared across calls: each run of the GSTR9 advance query adds its table here, so tables from
    ''' earlier runs stay alongside the new one.
    ''' </summary>
    Public gsthsn As New DataSet

    ''' <summary>
    ''' Groups advance receipts by place of supply and tax rate and writes one row per group. Column
    ''' 0 gets state code and name, column 1 the applicable percentage, column 2 the tax, column 3
    ''' the gross advance and column 4 the non-GST amount; grand totals of columns 3 and 4 go to row
    ''' 1. Expects dtMain to have five columns and the three leading rows. FromDate and ToDate are
    ''' overwritten from P_Dt1 and P_Dt2, and the sale period comes from cdt1 and cdt2.
    ''' </summary>
    Friend Sub MR_PrepairDataTableWithqueryGSTR9(ByVal dtMain As DataTable,
                                        ByVal FromDate As Date, ByVal ToDate As Date,
                                        ByVal asCon As OleDbConnection)
        On Error Resume Next
        Dim dtHead As DataTable = New DataTable
        Dim dt As DataTable = New DataTable
        Dim dtTax As DataTable = New DataTable
        Dim dtSup As DataTable = New DataTable
        Dim newRow As DataRow
        Dim TotAdv As Double
        Dim TotBill As Double
        Dim tottax As Double
        Dim Totbasicamt As Double
        Dim TotTaxOnAmt As Double
        Dim totrowtaxval123 As Double
        Dim strCmpName As String
        Dim strCmpAddr As String
        Dim strFDate As String
        Dim strTDate As String
        Dim strSQLTemp As String
        Dim soldto As String
        Dim CrAccounts As String
        Dim dtCompany As New DataTable
        Dim MaxState As Integer
        Dim TotNoOfAdvS As Double
        Dim pos As Integer
        Dim TotNonGSTSale As Double
        Dim tradername As String
        Dim dttaxPlanDet As New DataTable
        Dim dtCrDrTax As New DataTable
        Dim i As Integer
        Dim SQL As String

        Dim dtParty As New DataTable

        ' Tax plans, their structure, parties and company are read once here and handed to
        ' dorlelioCalTaxAmt and asFilterParty for every row below.
        dttaxPlanDet = dorlelioFillTable("Select * from taxplan", asCon)
        dtCrDrTax = dorlelioFillTable("select * from taxplanstructure", asCon)
        dtParty = dorlelioFillTable("select * from Party", asCon)
        dtCompany = dorlelioFillTable("select * from Company", asCon)
        ' Access date literals are written as #MM/dd/yyyy#; the escaped slash keeps a literal
        ' slash whatever the culture's date separator is.
        strFDate = Format(cdt1, "MM\/dd\/yyyy")
        strTDate = Format(cdt2, "MM\/dd\/yyyy")

        FromDate = P_Dt1
        ToDate = P_Dt2
        '**************Start Code for Pendling Bills**************************
        Dim nowDate As Date
        Dim dr1, dr2 As Date
        Dim dtFromDate As String
        Dim dtTemp1 As DataTable = New DataTable
        Dim dtTemp2 As DataTable = New DataTable
        Dim dtTemp3 As DataTable = New DataTable
        Dim dtTemp4 As DataTable = New DataTable

        Dim sqlcmdTemp As OleDbCommand = New OleDbCommand
        ' Both scratch tables are emptied first so rows left from an earlier run cannot join into
        ' this one.
        SQL = "delete * from temp"
        sqlcmdTemp.CommandText = SQL
        sqlcmdTemp.Connection = asCon
        sqlcmdTemp.ExecuteNonQuery()
        SQL = "delete * from temp1"
        sqlcmdTemp.CommandText = SQL
        sqlcmdTemp.Connection = asCon
        sqlcmdTemp.ExecuteNonQuery()


        Dim crNo As String = ""

        Dim dts As DataTable = New DataTable

        ' crNo becomes a comma-separated list of the GSTTYPE=1 account numbers, such as 12,15,
        ' pasted unquoted into the IN lists below.
        dts = dorlelioFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)

        crNo = ""
        For k As Integer = 0 To dts.Rows.Count - 1
            If crNo = "" Then
                crNo = dts.Rows(k)("AccountNo").ToString
            Else
                crNo = crNo & "," & dts.Rows(k)("AccountNo").ToString
            End If

        Next

        ' Full-rate half of the union: all other GST accounts with a positive percent. The NOT IN
        ' filter is added only when the list is non-empty, since an empty IN list is not valid
        ' SQL.
        strSQLTemp = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where  gsttype<>0 and percent > 0 "
        If crNo.Length > 0 Then
            strSQLTemp = strSQLTemp & " and account not in (" & crNo & ") "
        End If
        ' Accounts with GSTTYPE=1 are listed at half their percent, so 18 becomes 9. When crNo is
        ' empty, this half lists nothing.
        Dim strSqlTemp1 As String = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where  percent > 0 "
        If crNo.Length > 0 Then
            strSqlTemp1 = strSqlTemp1 & " and account in (" & crNo & ") "
        Else
            strSqlTemp1 = strSqlTemp1 & " and 1=0 "
        End If
        strSqlTemp1 = strSqlTemp1 & " order by per1,taxname"
        dt = dorlelioFillTable(strSQLTemp & " union all " & strSqlTemp1, asCon)

        For k As Integer = 0 To dt.Rows.Count - 1
            ' Each distinct tax name becomes a temp row: dstring is the name, ddouble the rate,
            ' dinteger the GST type. Quotes in the name are doubled, and the rate is written with
            ' the invariant culture so a value like 2.5 keeps its decimal point in the SQL text.
            strSQLTemp = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dt.Rows(k)(0).ToString, "'", "''") & "'," & Convert.ToString(dt.Rows(k)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dt.Rows(k)(2) & ")"
            dtTemp1 = dorlelioFillTable(strSQLTemp, asCon)
        Next
        dt.Dispose()
        dtTemp1.Dispose()
        ' Vouchers to report are the targets of type-11 links from sales in the period, plus the
        ' sources of type-15 links to such sales. UNION and the outer DISTINCT leave each number
        ' once.
        SQL = "select distinct adjustvalue.tono from adjustvalue left join sale on (adjustvalue.fromno=sale.invno and adjustvalue.type=11) where sale.invdate between #" & strFDate & "# and #" & strTDate & "#"
        strSqlTemp1 = "select distinct  adjustvalue.fromno as tono from adjustvalue left join sale on (adjustvalue.tono=sale.invno and adjustvalue.type=15) where sale.invdate between #" & strFDate & "# and #" & strTDate & "#"
        SQL = "select distinct tono from (" & SQL & " union " & strSqlTemp1 & ")"
        dtTemp1 = dorlelioFillTable(SQL, asCon)
        crNo = ""
        For k As Integer = 0 To dtTemp1.Rows.Count - 1
            ' Numbers go in as parameters, so they need no quoting; Parameters.Clear keeps each
            ' insert to a single value.
            SQL = "insert into temp1(dstring) values (?)"
            sqlcmdTemp.CommandText = SQL
            sqlcmdTemp.Connection = asCon
            sqlcmdTemp.Parameters.Clear()
            sqlcmdTemp.Parameters.AddWithValue("@dstring", dtTemp1.Rows(k)(0).ToString)
            sqlcmdTemp.ExecuteNonQuery()
        Next

        Dim dtyearfrom As Date
        nowDate = Nothing
        ' Advance receipts are taken from the company's year start. From here on strFDate holds
        ' yyyy-MM-dd instead of the earlier MM/dd/yyyy.
        dtyearfrom = dtCompany.Rows(0)("yearfrom")
        strFDate = Format(dtyearfrom, "yyyy-MM-dd")
        dtFromDate = Format(dtyearfrom, "yyyy-MM-dd")

        tradername = Format(cdt1, "yyyy-MM-dd")
        ' The end date comes from the month before cdt1. For a month-1 cdt1, mm becomes 12 and yy
        ' drops by one, giving the previous year with -12; month 7 gives the same year with -06.
        ' Padding to two digits keeps the string parseable as yyyy-MM-01.
        Dim mm As Integer = Month(cdt1) - 1
        Dim yy As Integer = Year(cdt1)
        If mm = 0 Then
            mm = 12
            yy = yy - 1
        End If

        dtFromDate = yy & "-" & (If(mm < 10, ("0" & mm.ToString), mm.ToString))
        tradername = yy
        ' nowDate is the first of that month. ReturnDate fills dr1 and dr2 from it, and only dr2
        ' is used, as the upper bound of the money query.
        nowDate = Format(CType(dtFromDate & "-01", Date), "yyyy-MM-dd")
        ReturnDate(nowDate, dr1, dr2)

        strTDate = Format(dr2, "yyyy-MM-dd")

        ' Starting from temp1 limits the result to the staged vouchers. Joining temp on the
        ' advance tax-plan name supplies the rate (ddouble) and GST type (dinteger). The WHERE
        ' test on temp.dinteger also drops receipts whose plan has no temp row, because a NULL
        ' never satisfies <> 4, and it excludes GST type 4.
        strSQLTemp = "SELECT  [money].mno as invno ,  [money].mdate as invdate  ,  moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno, StateMaster.STATECODE,  StateMaster.StateName, [money].AdvanceAmount, [money].ProductCode as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,1 AS QUANTITY,  0 as freequantity, [money].TaxPlanAdvance as taxper,  [money].AdvanceTaxAmount as tax,[money].AdvanceTaxOnAmount,[money].AdvanceTaxOnAmount AS RATE,[money].AdvanceTaxOnAmount AS MRP ,   '' as orderno, Null as orderdate, 0 as discountper, 0 as discountrs, 0 as DisForNet,0 as StateType ,temp.ddouble, temp.dinteger FROM ((((((temp1 left join [money] on temp1.dstring=[money].mno) LEFT JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN product ON [money].ProductCode = product.pno1)  LEFT JOIN party ON moneydetail.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON  [money].TaxPlanAdvance = temp.dstring) LEFT JOIN temp as tmp1 ON [money].mno = tmp1.dstring1  where [money].isAdvancePayment=1 and moneydetail.acctype='Cr' and  [money].mdate between  #" & strFDate & "# and #" & strTDate & "#  and temp.dinteger <> 4 "
        ' Sorting by state and then rate keeps each group's rows adjacent, which both loops below
        ' rely on.
        dt = dorlelioFillTable(strSQLTemp & " ORDER by StateMaster.STATECODE,StateMaster.StateName,temp.ddouble,TaxPlanAdvance", asCon)
        soldto = ""
        strCmpName = ""
        strCmpAddr = ""
        CrAccounts = ""
        MaxState = 0
        TotTaxOnAmt = 0
        TotNoOfAdvS = 0
        totrowtaxval123 = 0
        TotNonGSTSale = 0
        tottax = 0
        Totbasicamt = 0
        TotAdv = 0
        TotBill = 0
        ' This first pass only counts groups: a row is appended to dtMain each time the
        ' case-insensitive key of state name plus rate changes. For example, two rate-18 rows
        ' followed by a rate-12 row of the same state add two rows.
        For i = 0 To dt.Rows.Count - 1
            strCmpName = dt.Rows(i)("StateName").ToString & " " & dt.Rows(i)("ddouble")
            If UCase(strCmpName) <> UCase(soldto) Then
                newRow = dtMain.NewRow
                dtMain.Rows.Add(newRow)
            End If
            soldto = dt.Rows(i)("StateName").ToString & " " & dt.Rows(i)("ddouble")
        Next
        strCmpName = ""
        soldto = ""
        '*************Finish Query for Pending Bills*******************
        pos = 2
        ' pos starts at 2, so the first group lands at row 3, after the three leading rows. It
        ' advances on the same key change as the first pass, so it stays within the rows appended
        ' there.
        For i = 0 To dt.Rows.Count - 1
            strCmpName = dt.Rows(i)("StateName").ToString & " " & dt.Rows(i)("ddouble")
            If UCase(strCmpName) <> UCase(soldto) Then
                pos = pos + 1
                TotNonGSTSale = 0
                totrowtaxval123 = 0
                TotBill = 0
            End If

            soldto = dt.Rows(i)("StateName").ToString & " " & dt.Rows(i)("ddouble")

            ' tottax restarts for every source row while TotBill restarts only per group, so
            ' column 2 reflects the last row of a group and column 3 the group's sum.
            tottax = 0

            If Not IsDBNull(dt.Rows(i)("StateCode")) And Not IsDBNull(dt.Rows(i)("StateName")) Then
                dtMain.Rows(pos)(0) = dt.Rows(i)("StateCode") & "-" & dt.Rows(i)("StateName")
            End If

            TotBill = TotBill + Val(dt.Rows(i)("AdvanceTaxOnAmount"))
            dtMain.Rows(pos)(3) = Format(TotBill, "########0.00")

            ' TotAdv never resets; it becomes the grand total written to row 1.
            TotAdv = TotAdv + Val(dt.Rows(i)("AdvanceTaxOnAmount"))

            Dim dtstring1 As String = ""
            Dim dtdouble1 As Double = 0

            ' The query fixes quantity at 1, free quantity and both discounts at 0, and rate and
            ' MRP at AdvanceTaxOnAmount, so this sum is 0.
            dtdouble1 = dt.Rows(i)("discountrs") + dt.Rows(i)("DisForNet")
            ' The breakdown comes back in dtstring1: components are separated by "|DORLELIO|" and
            ' fields by ";". Fields 1, 2, 3, 5 and 6 are read below.
            dtdouble1 = dorlelioCalTaxAmt(asCon, dt.Rows(i)("taxper"), dt.Rows(i)("quantity"), dt.Rows(i)("rate"), dt.Rows(i)("mrp"), dt.Rows(i)("freequantity"), dt.Rows(i)("discountper"), Nothing, Nothing, Nothing, dtdouble1, dtstring1, dttaxPlanDet, dtCrDrTax, "DORLELIO", 0, Nothing)
            Dim dtdbl As Double = 0
            Dim dttaxval As Double = 0
            If dtstring1 <> "" Then
                Dim sp1 As String() = Split(dtstring1, "|DORLELIO|")
                For id As Integer = 0 To sp1.Length - 1
                    Dim sp2 As String() = Split(sp1(id), ";")
                    Dim dtsupname As String = ""
                    dtsupname = asFilterParty(dtParty, Val(sp2(3)))
                    dtdbl = dtdbl + Val(sp2(1))

                    If dttaxval = 0 Then
                        dttaxval = Val(sp2(0))
                    End If
                    '*********************Start Code For 1 and 2 column********************************
                    If Val(sp2(6)) > 0 Then
                        ' Field 6 is subtracted from 100: a component with 35 there writes 65.00
                        ' to column 1. A zero or blank value leaves the cell as it was.
                        dtMain.Rows(pos)(1) = Format(100 - Val(sp2(6)), "#######0.00")
                    End If
                    '*******************Ensd Code for 1 and 2 column***********************************
                    If sp2(5) = "" Then
                        dtMain.Rows(pos)(2) = "0.00"
                    End If
                    ' Types 0, 2 and 4 sum field 1 across this row's components, so 9 and 9 give
                    ' 18.00. Type 1 writes only its own field 1, replacing whatever column 2 held.
                    If (Val(sp2(5)) = 0 Or Val(sp2(5)) = 2 Or Val(sp2(5)) = 4) And (sp2(5) <> "") Then

                        tottax = tottax + Val(sp2(1))
                        dtMain.Rows(pos)(2) = Format(tottax, "#######0.00")

                    ElseIf (Val(sp2(5)) = 1) Then

                        dtMain.Rows(pos)(2) = Format(Val(sp2(1)), "#######0.00")

                    End If

                    '*****************************Start Code for Total Non GST Sales**********************************

                    If (sp2(5) <> "") Then
                        ' Types 3 and 4 count as non-GST: field 2 adds to the group's column 4 and
                        ' to TotNoOfAdvS. A type-4 component therefore counts both as tax above
                        ' and as non-GST here.
                        If (Val(sp2(5)) = 4 Or Val(sp2(5)) = 3) Then
                            TotNonGSTSale = TotNonGSTSale + Val(sp2(2))
                            dtMain.Rows(pos)(4) = Format(TotNonGSTSale, "#######0.00")
                            TotNoOfAdvS = TotNoOfAdvS + Val(sp2(2))

                        End If
                    End If
                    '*****************************End code for Non GST Sales******************************************
                Next
            End If
        Next
        ' Row 1, left blank by MR_CreateColumnForAdvanceDetailsGSTR9, receives the grand totals
        ' under the Total Advance Adjusted and Total Cess labels of row 0.
        dtMain.Rows(1)(3) = Format(TotAdv, "#######0.00")
        dtMain.Rows(1)(4) = Format(TotNoOfAdvS, "#######0.00")

        gsthsn.Tables.Add(dtMain)


    End Sub


    ''' <summary>
    ''' Gives a table the five columns the advance routines index by position: a title column, then
    ''' A1 to A4. All are typed Object, so text captions and formatted numbers can share a column.
    ''' </summary>
    Friend Sub MR_CreateColumnForAdvanceDetailsGSTR99(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For Advance Adjusted (11B) ", GetType(Object)))

        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))

    End Sub


    ''' <summary>
    ''' Adds rows, not columns: row 0 holds total labels over columns 3 and 4, row 1 stays blank for
    ''' the grand totals, and row 2 holds the column captions. The five columns must exist first, or
    ''' the cell assignments fail and are skipped.
    ''' </summary>
    Friend Sub MR_CreateColumnForAdvanceDetailsGSTR9(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim dr1 As DataRow
        Dim i As Integer
        For i = 0 To 2
            dr1 = dtAdv.NewRow
            dtAdv.Rows.Add(dr1)
        Next
        For i = 0 To 2
            If i = 2 Then
                dtAdv.Rows(i)(0) = "Place Of Supply"
                dtAdv.Rows(i)(1) = "Applicable % of Tax Rate"
                dtAdv.Rows(i)(2) = "Rate"
                dtAdv.Rows(i)(3) = "Gross Advance Adjusted"
                dtAdv.Rows(i)(4) = "Cess Amount"

            Else
                If i = 0 Then
                    dtAdv.Rows(i)(0) = ""
                    dtAdv.Rows(i)(1) = ""
                    dtAdv.Rows(i)(2) = ""
                    dtAdv.Rows(i)(3) = "Total Advance Adjusted"
                    dtAdv.Rows(i)(4) = "Total Cess"
                Else
                    dtAdv.Rows(i)(0) = ""
                    dtAdv.Rows(i)(1) = ""
                    dtAdv.Rows(i)(2) = ""
                    dtAdv.Rows(i)(3) = ""
                    dtAdv.Rows(i)(4) = ""
                End If
            End If

        Next

        dr1 = Nothing
    End Sub


    ''' <summary>
    ''' Builds the EXEMPT table for the company's yearfrom to yearto and binds it to dg. lcr and
    ''' lcrall pass straight to the report routine, and mrflag only controls grid styling. The
    ''' connection is opened here and closed at the end.
    ''' </summary>
    Public Sub MR_NILEXEMPTEDNONGSTSUPPLIES(ByVal dg As DataGridView, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal mrflag As Boolean = False)
        On Error Resume Next
        Dim dt2, dtinw, dtoutw As DataTable
        Dim dtCompany As DataTable
        Dim asCon As New OleDbConnection
        dorlelioOpenConnection(asCon)
        dt2 = New DataTable
        dtinw = New DataTable
        dtoutw = New DataTable
        dtCompany = New DataTable

        dtCompany.Rows.Clear()
        dtCompany.Columns.Clear()
        dtCompany = dorlelioFillTable("Select * from company", asCon)
        Dim dtMain As New DataTable
        dtMain.Clear()
        dtMain.Columns.Clear()
        dtMain = New DataTable
        dtMain.TableName = "EXEMPT"

        MR_NILRATED_EXEMPTED_NONGSTCOL1(dtMain)
        MR_NILRATED_EXEMPTED_NONGSTCOL2(dtMain)
        MR_NILRATED_EXEMPTED_NONGSTREPORT(dtMain, dtCompany.Rows(0)("yearfrom"), dtCompany.Rows(0)("yearto"), lcr, lcrall, asCon)


        ' DataSource is cleared first because Rows.Clear throws on a bound grid. Clearing the
        ' columns drops those generated by the previous binding before the new table generates its
        ' own.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = dtMain
        If mrflag Then

            ' Styling indexes columns 0 to 3 and rows 0 and 2 directly, so it needs at least four
            ' columns and three rows. Under On Error Resume Next, a missing index just skips that
            ' line.
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""
            dg.Columns(0).Width = 240
            dg.Columns(1).Width = 130
            dg.Columns(2).Width = 130
            dg.Columns(3).Width = 130
            dg.Columns(1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(2).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(3).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            dg.Columns(0).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Columns(3).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(0).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(0).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(1).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(2).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            dg.Rows(2).Cells(3).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ' Wrapping together with AllCellsExceptHeaders sizing lets row 2 grow in height to
            ' show the full text of its column-2 cell.
            dg.Rows(2).Cells(2).Style.WrapMode = DataGridViewTriState.True

            dg.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        End If
        asCon.Close()
    End Sub


End Module
