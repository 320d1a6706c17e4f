' Builds the advance-adjusted summary table for the annual GST return, and fills a grid with the
' nil-rated, exempted and non-GST report. The advance path uses two scratch tables in the
' database. temp is loaded with each tax plan name, rate and GST type, and temp1 with the document
' numbers that adjustvalue links to sales in the period. An advance-payment query joins both, and
' its rows are grouped by state and rate into dtMain. dtMain needs the five columns from
' MR_CreateColumnForAdvanceDetailsGSTR99_Vr1_5 and the three heading rows from
' MR_CreateColumnForAdvanceDetailsGSTR9_Vr1_5 first, because the data sub writes groups from index
' 3 and totals into index 1. The grid sub opens its own connection, builds the EXEMPT table
' through helper subs and lays out the grid.
Imports System.Data

Imports System.Data.OleDb
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports Newtonsoft.Json

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' The tax plan, plan structure, party and company tables are read once up front, so
    ''' pmsCalTaxAmt and asFilterParty can work from memory inside the loop. Under On Error Resume
    ''' Next a failing statement is skipped and the sub carries on. For example, an empty Company
    ''' table leaves str3 at the earlier period date instead of yearfrom.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR9_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection)
        On Error Resume Next
        Dim newRow12 As DataRow
        Dim taxval As Double
        Dim disc As Double
        Dim cess As Double
        Dim cgst As Double
        Dim sgst As Double
        Dim igst As Double
        Dim sgst1 As String
        Dim streval As String
        Dim b As Integer
        Dim str2 As String
        Dim str3 As String
        Dim str4 As String
        Dim str7 As String
        Dim str8 As String
        Dim str9 As String
        Dim str10 As String
        Dim str11 As String
        Dim str12 As String
        Dim dtlasttax As New DataTable
        Dim dtlastplan As New DataTable
        Dim dtpartyt As New DataTable
        Dim dtCompanyt As New DataTable
        dtlasttax = pmsFillTable("Select * from taxplan", asCon)
        dtlastplan = pmsFillTable("select * from taxplanstructure", asCon)
        dtpartyt = pmsFillTable("select * from Party", asCon)
        dtCompanyt = pmsFillTable("select * from Company", asCon)
        Dim str0 As String = ""
        ' str3 and str4 first hold the report period as month-first #...# date literals for the
        ' sale filters. Both are reassigned further down for the advance query.
        str3 = Format(cdt1, "MM\/dd\/yyyy")
        str4 = Format(cdt2, "MM\/dd\/yyyy")
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim month1 As Date
        Dim s, t As Date
        Dim strMonth, strYear As String
        Dim dtsale As New DataTable
        Dim dtback As New DataTable
        Dim dttemp As New DataTable
        Dim objcmd As OleDbCommand = New OleDbCommand()
        ' Both scratch tables are emptied first, so rows from an earlier run cannot join into this
        ' one.
        streval = "delete * from temp"
        pmsOpenConnection(asCon) ' pmsLoadGrossGSTR1 closed it; the commands below need it open
        objcmd.CommandText = streval
        objcmd.Connection = asCon
        objcmd.ExecuteNonQuery()

        streval = "delete * from temp1"
        objcmd.CommandText = streval
        objcmd.Connection = asCon
        objcmd.ExecuteNonQuery()

        ' Accounts with GSTTYPE 1 are listed with their percent halved, e.g. 18 becomes 9.
        streval = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0 and percent > 0 "
        ' The ORDER BY at the end of str7 sorts the whole UNION ALL, not only the GST-type-1 half.
        str7 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) and percent > 0 order by per1,taxname"
        dttemp = pmsFillTable(streval & " union all " & str7, asCon)
        For i As Integer = 0 To dttemp.Rows.Count - 1
            ' The name goes in as a parameter, while the rate and GST type are concatenated into
            ' the SQL as numbers. These rows later act as a lookup from the TaxPlanAdvance name to
            ' its rate (ddouble) and type (dinteger).
            streval = "insert into temp(dstring,ddouble,dinteger) values (?," & dttemp.Rows(i).Item(1) & "," & dttemp.Rows(i).Item(2) & ")"
            objcmd.CommandText = streval
            objcmd.Connection = asCon
            objcmd.Parameters.Clear()
            objcmd.Parameters.AddWithValue("@dstring", dttemp.Rows(i).Item(0).ToString)
            objcmd.ExecuteNonQuery()
        Next
        objcmd.Parameters.Clear()
        dttemp.Dispose()

        ' For type 11 links the sale is on the fromno side and tono is kept. For type 15 the sale
        ' is on the tono side and fromno is kept. The outer UNION with DISTINCT removes repeats.
        streval = "select distinct adjustvalue.tono from adjustvalue left join sale on (adjustvalue.fromno=sale.invno and adjustvalue.type=11) where sale.invdate between #" & str3 & "# and #" & str4 & "#"
        str7 = "select distinct  adjustvalue.fromno as tono from adjustvalue left join sale on (adjustvalue.tono=sale.invno and adjustvalue.type=15) where sale.invdate between #" & str3 & "# and #" & str4 & "#"
        streval = "select distinct tono from (" & streval & " union " & str7 & ")"
        dtsale = pmsFillTable(streval, asCon)
        sgst1 = ""
        For i As Integer = 0 To dtsale.Rows.Count - 1

            ' temp1 ends up as the list of money numbers that the advance query starts from.
            streval = "insert into temp1(dstring) values (?)"
            objcmd.CommandText = streval
            objcmd.Connection = asCon
            objcmd.Parameters.Clear()
            objcmd.Parameters.AddWithValue("@dstring", dtsale.Rows(i).Item(0).ToString)
            objcmd.ExecuteNonQuery()

        Next
        objcmd.Parameters.Clear()

        month1 = Nothing
        str3 = Format(CDate(dtCompanyt.Rows(0).Item("yearfrom")), "MM\/dd\/yy")
        ' Steps back to the month before cdt1, wrapping January to December of the prior year. For
        ' example, a cdt1 in January 2024 gives month 12 and year 2023, so month1 is built from
        ' 01/12/2023.
        strMonth = IIf(Month(cdt1) = 1, 12, Month(cdt1) - 1)
        strYear = IIf(Month(cdt1) = 1, Year(cdt1) - 1, Year(cdt1))
        month1 = Format(CDate("01" & "/" & LTrim(RTrim(Str(strMonth))) & "/" & LTrim(RTrim(Str(strYear)))), "dd/MM/yyyy")
        ' Only t is used afterward. It becomes the upper bound of the mdate filter, with the
        ' company yearfrom as the lower bound.
        ReturnDate(month1, s, t)
        str4 = Format(t, "MM\/dd\/yy")
        ' Keeps only advance payments that have a Cr detail line. Quantity is fixed at 1, rate and
        ' MRP both take AdvanceTaxOnAmount, and the discounts are zero, so pmsCalTaxAmt works on
        ' the advance amount alone. Because the WHERE clause tests temp.dinteger, rows whose tax
        ' plan has no temp match drop out as well as type 4.
        str0 = "SELECT  [money].mno as invno ,  [money].mdate as invdate  ,  moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno, StateMaster.STATECODE,  StateMaster.StateName, [money].AdvanceAmount, [money].ProductCode as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,1 AS QUANTITY,  0 as freequantity, [money].TaxPlanAdvance as taxper,  [money].AdvanceTaxAmount as tax,[money].AdvanceTaxOnAmount,[money].AdvanceTaxOnAmount AS RATE,[money].AdvanceTaxOnAmount AS MRP ,   '' as orderno, Null as orderdate, 0 as discountper, 0 as discountrs, 0 as DisForNet,0 as StateType ,temp.ddouble, temp.dinteger FROM ((((((temp1 left join [money] on temp1.dstring=[money].mno) LEFT JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN product ON [money].ProductCode = product.pno1)  LEFT JOIN party ON moneydetail.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON  [money].TaxPlanAdvance = temp.dstring) LEFT JOIN temp as tmp1 ON [money].mno = tmp1.dstring1  where [money].isAdvancePayment=1 and moneydetail.acctype='Cr' and  [money].mdate between  #" & str3 & "# and #" & str4 & "#  and temp.dinteger <> 4 "

        ' The sort puts each state-and-rate pair in one consecutive run, which both loops below
        ' rely on to detect group changes.
        dtsale = pmsFillTable(str0 & " ORDER by StateMaster.STATECODE,StateMaster.StateName,temp.ddouble,TaxPlanAdvance", asCon)

        str2 = ""
        str8 = ""
        str11 = ""
        str12 = ""
        str9 = ""
        str10 = ""
        taxval = 0
        disc = 0
        cess = 0
        cgst = 0
        sgst = 0
        igst = 0
        ' The first pass only adds rows: one is appended each time the state-name-plus-rate key
        ' differs, ignoring case, from the previous key. This way every index the second pass
        ' writes already exists. For example, keys A 9, A 9, A 18, B 9 add three rows.
        For i As Integer = 0 To dtsale.Rows.Count - 1
            str9 = dtsale.Rows(i).Item("StateName").ToString & " " & dtsale.Rows(i).Item("ddouble")
            If UCase(str9) <> UCase(str10) Then
                newRow12 = dtMain.NewRow
                dtMain.Rows.Add(newRow12)
            End If
            str10 = dtsale.Rows(i).Item("StateName").ToString & " " & dtsale.Rows(i).Item("ddouble")
        Next

        str9 = ""
        str10 = ""
        ' b starts at 2 and is bumped at the first row of each group, so the first group lands at
        ' index 3, after the heading rows. disc, sgst and igst restart per group, while cess and
        ' cgst run across the whole table.
        b = 2
        For i As Integer = 0 To dtsale.Rows.Count - 1
            str9 = dtsale.Rows(i).Item("StateName").ToString & " " & dtsale.Rows(i).Item("ddouble")
            If UCase(str9) <> UCase(str10) Then
                b = b + 1
                disc = 0
                sgst = 0
                igst = 0
            End If
            str10 = dtsale.Rows(i).Item("StateName").ToString & " " & dtsale.Rows(i).Item("ddouble")
            ' taxval restarts for every source row, so column 2 shows the type 0, 2 and 4 amounts
            ' of the group's latest row rather than a group total.
            taxval = 0
            If (Not IsDBNull(dtsale.Rows(i).Item("StateCode")) And Not IsDBNull(dtsale.Rows(i).Item("StateName"))) Then
                ' The place of supply is written only when both state code and name are present.
                dtMain.Rows(b).Item(0) = dtsale.Rows(i).Item("StateCode") & "-" & dtsale.Rows(i).Item("StateName")
            End If


            ' Column 3 is the running sum of AdvanceTaxOnAmount within the group. cess adds the
            ' same value across all groups, giving the grand total placed in row 1.
            igst = igst + Val(dtsale.Rows(i).Item("AdvanceTaxOnAmount"))
            dtMain.Rows(b).Item(3) = Format(igst, "########0.00")
            cess = cess + Val(dtsale.Rows(i).Item("AdvanceTaxOnAmount"))
            Dim streval1 As String = ""
            Dim discamt As Double = 0
            discamt = dtsale.Rows(i).Item("discountrs") + dtsale.Rows(i).Item("DisForNet")
            ' streval1 is read after the call and carries the tax breakdown as segments separated
            ' by |PMS|, each a semicolon-separated list. Only that breakdown is used here; taxamt
            ' is not.
            Dim taxamt As Double = pmsCalTaxAmt(asCon, CStr(dtsale.Rows(i).Item("taxper")), dtsale.Rows(i).Item("quantity"), dtsale.Rows(i).Item("rate"), dtsale.Rows(i).Item("mrp"), dtsale.Rows(i).Item("freequantity"), dtsale.Rows(i).Item("discountper"), 0, 0, 0, discamt, streval1, dtlasttax, dtlastplan, "PMS", 0, Nothing)
            Dim taxvalt As Double = 0
            Dim discold As Double = 0
            If streval1 <> "" Then
                Dim stra() As String = Split(streval1, "|PMS|")
                For k = 0 To stra.Length - 1
                    Dim straval() As String = Split(stra(k), ";")
                    Dim PartyState As String = ""
                    PartyState = asFilterParty(dtpartyt, CLng(Val(straval(3))))
                    taxvalt = taxvalt + Val(straval(1))
                    If discold = 0 Then
                        discold = Val(straval(0))
                    End If
                    ' A field 6 above zero sets column 1 to its complement against 100; for
                    ' example, 35 gives 65.00.
                    If Val(straval(6)) > 0 Then
                        dtMain.Rows(b).Item(1) = Format(100 - Val(straval(6)), "#######0.00")
                    End If
                    ' Field 5 decides how field 1 reaches column 2. Blank writes 0.00. Types 0, 2
                    ' and 4 add to the row's taxval total. Type 1 writes that segment's own
                    ' amount, replacing what was there.
                    If straval(5) = "" Then
                        dtMain.Rows(b).Item(2) = "0.00"
                    End If
                    If (Val(straval(5)) = 0 Or Val(straval(5)) = 2 Or Val(straval(5)) = 4) And straval(5) <> "" Then
                        taxval = taxval + Val(straval(1))
                        dtMain.Rows(b).Item(2) = Format(taxval, "#######0.00")
                    ElseIf Val(straval(5)) = 1 Then
                        dtMain.Rows(b).Item(2) = Format(Val(straval(1)), "#######0.00")
                    End If
                    If straval(5) <> "" Then
                        ' Types 3 and 4 add field 2 to the group's column 4 and to cgst, whose
                        ' total over every group goes to row 1 column 4.
                        If Val(straval(5)) = 4 Or Val(straval(5)) = 3 Then
                            disc = disc + Val(straval(2))
                            dtMain.Rows(b).Item(4) = Format(disc, "#######0.00")
                            cgst = cgst + Val(straval(2))
                        End If
                    End If
                Next k
            End If
        Next i

        ' Row 1 sits under the Total Advance Adjusted and Total Cess labels of row 0 and receives
        ' the grand totals.
        dtMain.Rows(1).Item(3) = Format(cess, "#######0.00")
        dtMain.Rows(1).Item(4) = Format(cgst, "#######0.00")
        ' The finished table is added to the gsthsn data set.
        gsthsn.Tables.Add(dtMain)
    End Sub

    ''' <summary>
    ''' All five columns are typed Object, so the same column can hold heading text and formatted
    ''' amounts. Their order fixes the indexes 0 to 4 used by the other subs.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR99_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For Advance Adjusted (11B) ", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Appends three rows. Row 0 holds the total labels over columns 3 and 4, row 1 stays blank for
    ''' the grand totals written later, and row 2 holds the column headings. The five columns must
    ''' already exist, or the cell writes fail and are skipped.
    ''' </summary>
    Private Sub MR_CreateColumnForAdvanceDetailsGSTR9_Vr1_5(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim newRow As DataRow
        For i As Integer = 0 To 2
            newRow = dtAdv.NewRow
            dtAdv.Rows.Add(newRow)
        Next
        For i As Integer = 0 To 2
            If i = 2 Then
                dtAdv.Rows(i).Item(0) = "Place Of Supply"
                dtAdv.Rows(i).Item(1) = "Applicable % of Tax Rate"
                dtAdv.Rows(i).Item(2) = "Rate"
                dtAdv.Rows(i).Item(3) = "Gross Advance Adjusted"
                dtAdv.Rows(i).Item(4) = "Cess Amount"
            ElseIf i = 0 Then

                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = "Total Advance Adjusted"
                dtAdv.Rows(i).Item(4) = "Total Cess"

            Else
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = ""
            End If
        Next

        newRow = Nothing

    End Sub

    ''' <summary>
    ''' Reads the first company row for the year range, then passes it with the flags and connection
    ''' to the report sub that fills EXEMPT before the grid is bound.
    ''' </summary>
    Public Sub MR_NILEXEMPTEDNONGSTSUPPLIES_Vr1_5(ByVal dg As DataGridView, Optional ByVal lcr As Boolean = False, Optional ByVal lcrall As Boolean = False, Optional ByVal mrflag As Boolean = False)
        On Error Resume Next
        Dim dtReport As New DataTable
        Dim dtGrp As New DataTable
        Dim dtPrd As New DataTable
        Dim dtExpHead As New DataTable
        Dim ocnGSTR1 As OleDbConnection = New OleDbConnection
        pmsOpenConnection(ocnGSTR1)
        dtReport = New DataTable
        dtGrp = New DataTable
        dtPrd = New DataTable
        dtExpHead = New DataTable
        dtExpHead.Rows.Clear()
        dtExpHead.Columns.Clear()
        dtExpHead = pmsFillTable("Select * from company", ocnGSTR1)
        Dim EXEMPT As New DataTable
        EXEMPT.Clear()
        EXEMPT.Columns.Clear()
        EXEMPT = New DataTable
        EXEMPT.TableName = "EXEMPT"
        ' pmsLoadGrossGSTR1 runs before the EXEMPT helpers, which all receive the same connection.
        pmsLoadGrossGSTR1(ocnGSTR1)
        MR_NILRATED_EXEMPTED_NONGSTCOL1_Vr1_5(EXEMPT)
        MR_NILRATED_EXEMPTED_NONGSTCOL2_Vr1_5(EXEMPT)
        MR_NILRATED_EXEMPTED_NONGSTREPORT_Vr1_5(EXEMPT, dtExpHead.Rows(0).Item("yearfrom"), dtExpHead.Rows(0).Item("yearto"), lcr, lcrall, ocnGSTR1)

        ' The grid is unbound first because a DataGridView does not allow Rows.Clear while it has
        ' a data source. Clearing columns also drops the layout of an earlier report.
        dg.DataSource = Nothing
        dg.Rows.Clear()
        dg.Columns.Clear()
        dg.DataSource = EXEMPT


        ' This layout expects at least four columns and three rows in EXEMPT, since any index past
        ' that fails silently under On Error Resume Next.
        If mrflag = True Then
            dg.Columns(1).HeaderText = ""
            dg.Columns(2).HeaderText = ""
            dg.Columns(3).HeaderText = ""

            dg.Columns(0).Width = 240
            dg.Columns(1).Width = 130
            dg.Columns(2).Width = 130
            dg.Columns(3).Width = 130

            'Value column Alignment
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

            ' Row 2 column 2 wraps, and auto-sizing the rows lets the wrapped text show at full
            ' height.
            dg.Rows(2).Cells(2).Style.WrapMode = DataGridViewTriState.True
            dg.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders
        End If

        ' OleDbConnection.Close may be called more than once, so this is harmless even if a helper
        ' already closed the connection.
        ocnGSTR1.Close()

    End Sub

End Module
