' Builds the HSN summary section of a GSTR-1 style report in a DataTable, filling in figures only
' when prjname is "TRA". MR_CreateColumnForTMSGSTR11 adds ten columns, and
' MR_CreateColumnForTMSGSTR1 then adds three heading rows. MR_PrepairDataTableTMSGSTR1 appends a
' fourth row, fills it with totals and copies those totals into the blank row 1, so its hard-coded
' row indices depend on that call order. The fill step rebuilds the shared temp table of tax plan
' percents, selects sale bills and/or unbilled chalans above a configured amount, and asks
' pmsCalTaxAmt for each row's tax breakdown. All three methods run under On Error Resume Next, so
' a failing statement is skipped rather than stopping the report.
Imports brimeRa.mdlCommon
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Expects dtMain to already hold the ten columns and the three heading rows. All amounts are
    ''' cumulative running totals written into the single row at index 3, so the report shows one
    ''' HSN line covering every selected document.
    ''' </summary>
    Private Sub MR_PrepairDataTableTMSGSTR1(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDb.OleDbConnection, Optional useCusParty As Boolean = True)
        On Error Resume Next
        Dim dtSrNo As New DataTable
        Dim dtStemp As New DataTable
        Dim dtTemp2 As New DataTable
        Dim dtHSN As New DataTable
        Dim dt5 As New DataTable
        Dim NewEmptyRow As DataRow
        Dim dtsale As New DataTable
        Dim dtTemp As New DataTable
        Dim dtTemp1 As New DataTable
        Dim dtb2b As New DataTable
        Dim dtb2c As New DataTable
        Dim dtnb2c As New DataTable
        Dim BT5 As Double, BT0 As Double, Gtotal As Double, gt As Double
        Dim a As Integer, c As Integer, dEtaxamnt As Integer, Gr3 As Integer, srno As Integer, srno1 As Integer
        Dim TaxableTotal As Double, CessTotal As Double
        Dim sa1 As String, sa2 As String, sa4 As String, sa5 As String, sa6 As String
        Dim sh1 As String, sh2 As String
        Dim sb6 As String, sb7 As String
        Dim ez As String, ez1 As String
        Dim dtPlan As New DataTable
        Dim dtPlanStructure As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        Dim Addr As Double
        Dim OpenGTotal As Double
        Dim Hsnp As String
        Dim TaxMain As Double
        Dim slMinTax As Double
        Dim dEGSTcategory As Double
        Dim Prtax As String
        Dim ary() As String

        OpenGTotal = 0
        BT5 = 0
        BT0 = 0
        Hsnp = ""

        dtPlan = pmsFillTable("Select * from taxplan", asCon)
        dtPlanStructure = pmsFillTable("select * from taxplanstructure", asCon)

        dtParty = pmsFillTable("select * from Party", asCon)


        dtCompany = pmsFillTable("select * from Company", asCon)
        Dim IGSTTotal As Double
        Dim G2 As Double
        Dim Gr As Double
        Dim drg As Integer
        Dim StrSQL As String = ""
        ' The FromDate and ToDate arguments are replaced by the P_Dt1 and P_Dt2 values, so the
        ' dates passed in by the caller have no effect.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)
        Dim stsrange As Integer = 1
        Dim sa8 As String = ""
        Dim sa7 As String = ""
        Dim stSearch As Integer = 0
        Dim b2cLargeTaxAmt As Integer = 0
        Dim sa10 As String = ""
        Dim sa11 As String = ""
        Dim sa12 As String = ""
        Dim sa13 As String = ""
        Dim sa14 As String = ""
        If useCusParty = True Then
            If UCase(prjname) = "TRA" Then
                Dim strsc As String = "|SL|BILL,CONSIGNMENT"
                Dim value1 As String = "Select All"
                Dim value2 As String = "1000"
                Dim c3 As String = "1"
                ' Opens the customer/party selection form. Its first two grid rows are checkboxes
                ' that choose which documents the report covers.
                JK_LoadCusparty(strsc, 1, value1, value2, c3, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' If the user closes the form, the method leaves before temp is cleared, so dtMain
                ' keeps only its heading rows.
                If JK_FrmCusparty.JK_Close = True Then Exit Sub
                ' Row 0 ticked selects sale bills (1), row 1 ticked selects unbilled chalans (2),
                ' and both ticked selects both (3). If neither is ticked, stsrange keeps its
                ' initial value of 1.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    stsrange = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        stsrange = 1
                    ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        stsrange = 2
                    End If
                End If
                JK_FrmCusparty.Close()

            End If
        Else
            If UCase(prjname) = "TRA" Then
                stsrange = 1
            End If
        End If

        Dim StrQry As String
        Dim StrQry2 As String

        ' Clears temp first so that lookup rows from an earlier run are not joined twice into the
        ' sale queries below.
        StrQry = "delete * from temp"
        dtTemp = pmsFillTable(StrQry, asCon)

        ' Plans on accounts outside GSTTYPE 1 whose type is not 0 keep their full percent.
        StrQry = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        ' Plans whose account has a GSTTYPE 1 structure get half their percent, so a 5 percent
        ' plan is stored as 2.5. These rows are not filtered on gsttype.
        StrQry2 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"

        dtTemp = pmsFillTable(StrQry & " union all " & StrQry2, asCon)

        For drg = 0 To dtTemp.Rows.Count - 1
            ' Stores each plan as temp.dstring = tax name, ddouble = percent and dinteger =
            ' gsttype. Quotes in the name are doubled so the SQL literal stays intact.
            StrQry = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtTemp.Rows(drg).Item(0).ToString, "'", "''") & "'," & dtTemp.Rows(drg).Item(1) & "," & dtTemp.Rows(drg).Item(2) & ")"
            dtTemp1 = pmsFillTable(StrQry, asCon)
        Next

        dtTemp.Dispose()
        dtTemp1.Dispose()

        If UCase(prjname) = "TRA" Then

            'Amount from which GST applies
            dEtaxamnt = 0
            dtStemp = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If dtStemp.Rows.Count > 0 Then
                If dtStemp.Rows(0).Item("FieldValue1").ToString <> "" Then
                    ' dEtaxamnt is an Integer, so a fractional setting is rounded; for example,
                    ' 2500.6 becomes 2501. The queries keep only documents whose gross is strictly
                    ' above it.
                    dEtaxamnt = Val(dtStemp.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                dEtaxamnt = 0
            End If
            dtStemp.Dispose()

            'Tax percent for B2B
            Gr3 = 5
            dtStemp = pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If dtStemp.Rows.Count > 0 Then
                If dtStemp.Rows(0).Item("FieldValue1").ToString <> "" Then
                    ' Gr3 is also an Integer. Gr3 / 2 uses floating division, so the default of 5
                    ' gives 2.5 below.
                    Gr3 = Val(dtStemp.Rows(0).Item("FieldValue1").ToString)
                End If
            Else
                Gr3 = 5
            End If
            dtStemp.Dispose()

            'Read HSN/SAC
            Hsnp = ""
            ' Only the first matching row is used. If there is none, the HSN cell stays empty.
            dtHSN = pmsFillTable("select FiledValue2 from parameter2 where ucase(FieldName1)='HSN/SAC' AND FiledValue2 IS NOT NULL", asCon)

            If dtHSN.Rows.Count > 0 Then
                If dtHSN.Rows(0).Item("FiledValue2").ToString <> "" Then
                    Hsnp = dtHSN.Rows(0).Item("FiledValue2").ToString
                End If

            Else
                Hsnp = ""
            End If
            dtStemp.Dispose()

            'Taxed sale bills above the GST limit
            sa1 = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax, " & _
                    " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, temp.ddouble , temp.dinteger" & _
                    " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno) " & _
                    " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON sale.TAXPLAN = temp.dstring" & _
                    " where  sale.taxper<>0 and sale.gross > " & dEtaxamnt & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "

            'Untaxed sale bills above the GST limit, taken at half the B2B tax percent
            StrQry = " select distinct taxname from taxplan where percent=" & Val((Gr3 / 2)) & " order by taxname"
            dtTemp2 = pmsFillTable(StrQry, asCon)
            Dim halfTaxName As String = ""
            ' Takes the alphabetically first plan at half the B2B percent. If no plan has that
            ' percent, the untaxed rows carry an empty TAXPER.
            If dtTemp2.Rows.Count > 0 Then halfTaxName = dtTemp2.Rows(0).Item("taxname").ToString
            sa2 = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & Replace(halfTaxName, "'", "''") & "'  AS TAXPER, saledetail.tax, " & _
                  " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, " & Val((Gr3 / 2)) & " as ddouble , 0 as dinteger" & _
                  " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " & _
                  " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                  " where sale.taxper=0 and sale.gross > " & dEtaxamnt & " and sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            'Taxed unbilled chalans above the GST limit
            sh1 = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax, " & _
                   " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, temp.ddouble , temp.dinteger" & _
                   " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " & _
                   " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring" & _
                   " where  chalan.billno='0' and chalan.taxper<>0 and chalan.rtotal > " & dEtaxamnt & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "

            'Untaxed unbilled chalans above the GST limit
            sh2 = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, '" & Replace(halfTaxName, "'", "''") & "'  AS TAXPER, 0 as tax, " & _
                  " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, " & Val(Gr3 / 2) & " as ddouble , 0 as dinteger" & _
                  " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " & _
                  " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
                  " where  chalan.billno='0' and chalan.taxper=0 and chalan.rtotal > " & dEtaxamnt & " and chalan.cdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "

            ' If prjname is not TRA, none of these queries run, dtsale stays an empty table and
            ' the loop below does nothing.
            If stsrange = 3 Then
                StrSQL = sa1 & " union all " & sa2 & " union all " & sh1 & " union all " & sh2
            ElseIf stsrange = 2 Then
                StrSQL = sh1 & " union all " & sh2
            ElseIf stsrange = 1 Then
                StrSQL = sa1 & " union all " & sa2
            End If

            ' The ordering keeps rows of one sale bill together by date, series and numeric
            ' invoice number, which the once-per-document check in the loop relies on.
            dtsale = pmsFillTable(StrSQL & " order by  invdate,seriesname,csno, ddouble,taxper", asCon)


        End If

        IGSTTotal = 0
        G2 = 0
        Gr = 0
        CessTotal = 0
        ez = ""
        ez1 = ""
        sa4 = ""
        sa8 = ""
        sa6 = ""
        sa5 = ""
        sb6 = ""
        sb7 = ""
        srno = 0
        srno1 = 0
        a = 0
        TaxableTotal = 0
        CessTotal = 0
        NewEmptyRow = dtMain.NewRow
        ' With the three heading rows already present, this new row becomes index 3, the row that
        ' c points to.
        dtMain.Rows.Add(NewEmptyRow)
        sb6 = ""
        sb7 = ""
        c = 3
        Dim isnewc As Boolean = False
        Dim tax5count As Integer = 3
        Dim mincsinv As Integer = 0
        Dim oa As Integer = 0
        Dim TotalQty As Double = 0
        For a = 0 To dtsale.Rows.Count - 1
            sb6 = CStr(dtsale.Rows(a).Item("bstno").ToString & " " & dtsale.Rows(a).Item("InvNo").ToString & " " & dtsale.Rows(a).Item("gross").ToString & " " & dtsale.Rows(a).Item("ddouble").ToString)
            sb7 = CStr(dtsale.Rows(a).Item("bstno").ToString & " " & dtsale.Rows(a).Item("InvNo").ToString & " " & dtsale.Rows(a).Item("gross").ToString & " " & dtsale.Rows(a).Item("ddouble").ToString)


            gt = 0
            ' The same row is overwritten on every pass, with the configured HSN code and a fixed
            ' unit "PAC-PACKS".
            dtMain.Rows(c).Item(0) = Hsnp '     rnhsn no
            dtMain.Rows(c).Item(1) = "" '     rndesc
            dtMain.Rows(c).Item(2) = "PAC-PACKS" '    rnunit
            sa4 = dtsale.Rows(a).Item("InvNo")
            sa6 = dtsale.Rows(a).Item("doctype")
            Gtotal = 0
            'Gross and grand total are taken once per document
            If sa4 <> sa8 Or sa6 <> sa5 Then
                TotalQty = TotalQty + Val(dtsale.Rows(a).Item("quantity").ToString)
                OpenGTotal = OpenGTotal + dtsale.Rows(a).Item("Gross")
                If UCase(prjname) = "TRA" Then
                    Gtotal = Val(dtsale.Rows(a).Item("gtotal").ToString)
                End If
            End If
            sa5 = dtsale.Rows(a).Item("doctype")
            sa8 = dtsale.Rows(a).Item("InvNo")
            dtMain.Rows(c).Item(3) = TotalQty '   rntotalqty
            dtMain.Rows(c).Item(4) = 0 '     rntotvalue

            Prtax = ""
            Addr = txcNum(dtsale.Rows(a).Item("discountrs")) + txcNum(dtsale.Rows(a).Item("DisForNet"))


            ' Prtax is cleared before the call and read back afterwards as the tax breakdown. The
            ' queries supply 0 for rate, mrp and DisForNet.
            TaxMain = pmsCalTaxAmt(asCon, dtsale.Rows(a).Item("taxper"), dtsale.Rows(a).Item("quantity"), dtsale.Rows(a).Item("rate"), dtsale.Rows(a).Item("mrp"), dtsale.Rows(a).Item("freequantity"), dtsale.Rows(a).Item("discountper"), 0, 0, 0, Addr, Prtax, dtPlan, dtPlanStructure, prjname, Gtotal, Nothing)

            slMinTax = 0
            dEGSTcategory = 0.0
            If Prtax <> "" Then
                ' Entries are separated by "|PMS|" and fields by ";". Field 0 is the taxable
                ' value, field 2 a tax amount and field 5 the tax type.
                ary = Split(Prtax, "|PMS|")
                For zab As Integer = 0 To ary.Length - 1

                    Dim arytax() As String = Split(ary(zab), ";")

                    Dim AcName As String = ""
                    AcName = asFilterParty(dtParty, Val(arytax(3)))
                    slMinTax = slMinTax + Val(arytax(1))
                    ' Takes the taxable value from the first entry whose field 0 is non-zero, so a
                    ' document with several tax entries counts it once.
                    If dEGSTcategory = 0.0 Then
                        dEGSTcategory = Val(arytax(0))

                    End If


                    ' Val("") is 0, so the non-empty check keeps a missing type out of the type 0
                    ' total. Type 0 goes to column 8 (State/UT header), type 1 to column 6
                    ' (Integrated header) and type 2 to column 7 (Central header).
                    If Val(arytax(5)) = 0 And arytax(5) <> "" Then
                        G2 = G2 + Val(arytax(2))
                        dtMain.Rows(c).Item(8) = Format(G2, "#######0.00")
                    ElseIf Val(arytax(5)) = 1 Then
                        Gr = Gr + Val(arytax(2))
                        dtMain.Rows(c).Item(6) = Format(Gr, "#######0.00")
                    ElseIf Val(arytax(5)) = 2 Then
                        IGSTTotal = IGSTTotal + Val(arytax(2))
                        dtMain.Rows(c).Item(7) = Format(IGSTTotal, "#######0.00")
                    End If

                    If arytax(5) <> "" Then
                        ' Type 4 is cess and goes to column 9.
                        If Val(arytax(5)) = 4 Then

                            CessTotal = CessTotal + Val(arytax(2))
                            dtMain.Rows(c).Item(9) = Format(CessTotal, "#######0.00")
                            BT5 = BT5 + Val(arytax(2))
                        End If

                    End If

                Next
            End If

            ' Added once per dtsale row. For example, rows with taxable values of 1000 and 500
            ' give "1500.00".
            TaxableTotal = TaxableTotal + Val(dEGSTcategory)
            dtMain.Rows(c).Item(5) = Format(TaxableTotal, "#######0.00")
            BT0 = BT0 + Val(dEGSTcategory)

        Next

        ' Total value is the taxable value plus every tax and cess total. For example, 1000 + 25 +
        ' 25 + 0 gives "1050.00". With no rows, it is "0.00".
        dtMain.Rows(c).Item(4) = Format(Val(TaxableTotal) + Val(IGSTTotal) + Val(G2) + Val(Gr) + Val(CessTotal), "#######0.00")
        ' Row 1 sits under the "No. of HSN" headings. It gets a count of 1 because everything is
        ' summed under one HSN line, plus a copy of row 3's totals.
        dtMain.Rows(1).Item(0) = 1
        dtMain.Rows(1).Item(4) = Format(Val(TaxableTotal) + Val(IGSTTotal) + Val(G2) + Val(Gr) + Val(CessTotal), "#######0.00")
        dtMain.Rows(1).Item(5) = Format(Val(TaxableTotal), "#######0.00")
        dtMain.Rows(1).Item(6) = Format(Val(Gr), "#######0.00")
        dtMain.Rows(1).Item(7) = Format(Val(IGSTTotal), "#######0.00")
        dtMain.Rows(1).Item(8) = Format(Val(G2), "#######0.00")
        dtMain.Rows(1).Item(9) = Format(Val(CessTotal), "#######0.00")

    End Sub
    ''' <summary>
    ''' Adds ten Object columns. The nine unnamed columns get default names from the
    ''' DataColumnCollection, so they do not clash, and the heading text lives in the rows that
    ''' MR_CreateColumnForTMSGSTR1 adds.
    ''' </summary>
    Private Sub MR_CreateColumnForTMSGSTR11(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For HSN(12)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("", GetType(Object)))

    End Sub
    ''' <summary>
    ''' Must run after the columns exist and before MR_PrepairDataTableTMSGSTR1. Row 0 holds the
    ''' summary headings, row 1 is left blank for the grand totals, and row 2 holds the detail
    ''' headings.
    ''' </summary>
    Private Sub MR_CreateColumnForTMSGSTR1(ByVal dtAdv As DataTable)
        On Error Resume Next
        Dim drNew As DataRow
        Dim i As Integer
        For i = 0 To 2
            drNew = dtAdv.NewRow
            dtAdv.Rows.Add(drNew)
        Next
        For i = 0 To 2
            If i = 2 Then
                ' The column order here matches the item indices the fill method writes: 3
                ' quantity, 4 total value, 5 taxable value, 6 to 8 taxes and 9 cess.
                dtAdv.Rows(i).Item(0) = "HSN"
                dtAdv.Rows(i).Item(1) = "Description"
                dtAdv.Rows(i).Item(2) = "UQC"
                dtAdv.Rows(i).Item(3) = "Total Quantity"

                dtAdv.Rows(i).Item(4) = "Total Value"
                dtAdv.Rows(i).Item(5) = "Taxable Value"
                dtAdv.Rows(i).Item(6) = "Integrated Tax Amount"
                dtAdv.Rows(i).Item(7) = "Central Tax Amount"
                dtAdv.Rows(i).Item(8) = "State/UT Tax Amount"
                dtAdv.Rows(i).Item(9) = "Cess Amount"

            ElseIf i = 0 Then
                dtAdv.Rows(i).Item(0) = "No. of HSN"
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""

                dtAdv.Rows(i).Item(4) = "Total Value"
                dtAdv.Rows(i).Item(5) = "Total Taxable Value"
                dtAdv.Rows(i).Item(6) = "Total Integrated Tax"
                dtAdv.Rows(i).Item(7) = "Total Central Tax"
                dtAdv.Rows(i).Item(8) = "Total State/UT Tax"
                dtAdv.Rows(i).Item(9) = "Total Cess"
            Else
                dtAdv.Rows(i).Item(0) = ""
                dtAdv.Rows(i).Item(1) = ""
                dtAdv.Rows(i).Item(2) = ""
                dtAdv.Rows(i).Item(3) = ""
                dtAdv.Rows(i).Item(4) = ""
                dtAdv.Rows(i).Item(5) = ""
                dtAdv.Rows(i).Item(6) = ""
                dtAdv.Rows(i).Item(7) = ""
                dtAdv.Rows(i).Item(8) = ""
                dtAdv.Rows(i).Item(9) = ""

            End If
        Next
        drNew = Nothing
    End Sub
End Module
