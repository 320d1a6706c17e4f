' Builds the table for the summary of composition, nil-rated, exempted and non-GST inward supplies
' in a GST return report, using purchase and debit-note data read over an OLE DB connection. The
' one-argument MR_NILRATED_EXEMPTED_NONGST4GST2 adds five columns.
' MR_NILRATED_EXEMPTED_NONGST4GST22 then seeds three fixed rows: total labels, a blank totals row
' and column headings. The main MR_NILRATED_EXEMPTED_NONGST4GST2 overload appends an Inter-State
' and an Intra-State row, writes running totals into row 1, and adds the finished table to gsthsn
' as EXEMPTED. In each appended row, every purchase sum per product category is reduced by
' debit-note amounts of the same category on the same state side.
Imports brimeRa.ModMain
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Newtonsoft.Json
Imports System.Drawing.Printing

Partial Module pmsMdlGSTReports
#Region "GSTR7 ReportSection"
    ''' <summary>
    ''' Fills a dtMain that must already have its columns and three seed rows, because totals are
    ''' written into row 1 and new rows are appended after the headings. FromDate and ToDate are
    ''' overwritten from P_Dt1 and P_Dt2 below, so the argument values are never used. lcrall loads
    ''' every debit note in the range. Otherwise lcr loads them with an extra join. With both False,
    ''' no debit notes are loaded and nothing is subtracted from the purchase sums.
    ''' </summary>
    Private Sub MR_NILRATED_EXEMPTED_NONGST4GST2(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal lcr As Boolean, ByVal lcrall As Boolean, ByVal asCon As OleDb.OleDbConnection)
        ' Under On Error Resume Next, any failing statement is skipped silently and execution
        ' continues with whatever values remain, for example when the company table is empty or
        ' dtMain has fewer than two rows.
        On Error Resume Next
        Dim dsCreditnote, dsInvoice, dsRCM, dstemp As New DataTable
        Dim CR As DataRow
        Dim curpurInter, curpurintra, curpurimport, curpurtotal, curTemp, curAmt, curFreePrd, curDiscount As Double

        Dim AdvMonth, x, i, j As Integer
        Dim NoCreditNotes As Long = 0
        Dim PurInter, PurIntra, PurImport, PurImportGross As String
        Dim PurInv As String
        Dim CNDate, Rmrk, Remarks1, Remarks2, Remarks3, State As String
        Dim Gross As Double
        Dim scheme As Double

        Dim ArrItem() As String
        Dim dtTaxplan As New DataTable
        Dim dtTaxplanStructure As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        ' These tables are loaded once and shared by every pmsCalTaxAmt and asFilterParty call in
        ' both loops. The company table's first row supplies the own-state code that splits
        ' purchases into inter-state and intra-state.
        dtTaxplan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxplanStructure = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)
        FromDate = P_Dt1
        ToDate = P_Dt2
        PurInter = ""
        PurIntra = ""
        PurImport = ""
        PurImportGross = ""
        AdvMonth = 0
        x = 0
        curpurInter = 0
        curpurintra = 0
        curpurimport = 0
        curpurtotal = 0
        Dim totalcol3 As Boolean = False
        Dim valueAt As Double = 0
        Dim dsDetails As New DataTable
        Dim dsPurInter As New DataTable
        Dim dsPurIntra As New DataTable
        Dim dsPurImport As New DataTable
        Dim strGross As String
        ' The value from parameter2 is used only when it is positive. A missing row, zero or
        ' non-numeric text falls back to 250000.
        strGross = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dstemp = pmsFillTable(strGross, asCon)
        If dstemp.Rows.Count > 0 Then
            If Val(dstemp.Rows(0).Item("ugross")) > 0 Then
                gross = dstemp.Rows(0).Item("ugross")
                dstemp.Dispose()
            Else
                gross = 250000
            End If
        Else
            gross = 250000
        End If

        Dim Sql As String = ""
        NoCreditNotes = 0
        ' NoCreditNotes keeps its 0 unless one of these queries runs, and a 0 makes every later
        ' Compute subtraction be skipped.
        If lcrall = True Then
            Sql = " SELECT product.ITC AS ITC, CSNO as no1, 1 as tp, 'DEBIT' " & _
                    " as DocumentType,Debit.INVMODE, Debit.creditno as invno, Debit.creditdate as invdate, " & _
                    "Debit.pcode as PartyCode, party.pname as PartyName, party.bstno as GSTIN, " & _
                    "party.STATECODE,  StateMaster.StateName, Debit.gross, Debitdetail.pno1 as ProductCode, "
            Sql = Sql & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory as productcategory, Debitdetail.batchno, Debitdetail.quantity, "
            Sql = Sql & " Debitdetail.quantityfree as freequantity, 0 as repqty, Debitdetail.taxtype as taxper, Debitdetail.taxamount as tax, " & _
                    " '' as orderno, Null as orderdate, Debitdetail.discountper, 0 as discountrs, 0 as DisForNet, Debitdetail.rate1 as rate, Debitdetail.orgrate, Debitdetail.status, Debitdetail.scheme,Debitdetail.rate1,Debitdetail.rate2, Debitdetail.mrp,0 as StateType, Debitdetail.RetInvno, Debitdetail.RetInvDate, "
            ' NetAmount per debit line is quantity times rate1, less discount, plus tax. For
            ' example, 10 units at 50 with 20 discount and 24 tax give 504. This is the amount
            ' later subtracted from the purchase sums.
            Sql = Sql & " Debitdetail.MRP, 0 as NetRate,(((Debitdetail.quantity*Debitdetail.rate1)-Debitdetail.discount)+Debitdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " & _
                    " FROM (((((Debit LEFT JOIN Debitdetail ON Debit.creditno = Debitdetail.creditno) LEFT JOIN product ON Debitdetail.pno1 = product.pno1) " & _
                    " LEFT JOIN party ON Debit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) where Debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "


            dsDetails = pmsFillTable(Sql, asCon)
            NoCreditNotes = dsDetails.Rows.Count
        Else
            If lcr = True Then
                ' This variant also left-joins PURCHASE by matching the concatenated return
                ' invoice number and date against purchase invoice number and date. No PURCHASE
                ' column is selected.
                Sql = " SELECT product.ITC AS ITC, Debit.CSNO as no1, 1 as tp, 'DEBIT' " & _
                                "as DocumentType,Debit.INVMODE, Debit.creditno as invno, Debit.creditdate as invdate, " & _
                                "Debit.pcode as PartyCode, party.pname as PartyName, party.bstno as GSTIN, " & _
                                "party.STATECODE,  StateMaster.StateName, Debit.gross, Debitdetail.pno1 as ProductCode, "
                Sql = Sql & " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory as productcategory, Debitdetail.batchno, Debitdetail.quantity, "
                Sql = Sql & " Debitdetail.quantityfree as freequantity, 0 as repqty, Debitdetail.taxtype as taxper, Debitdetail.taxamount as tax, " & _
                        " '' as orderno, Null as orderdate, Debitdetail.discountper, 0 as discountrs, 0 as DisForNet, Debitdetail.rate1 as rate, Debitdetail.orgrate, Debitdetail.status, Debitdetail.scheme,Debitdetail.rate1,Debitdetail.rate2, Debitdetail.mrp,0 as StateType, Debitdetail.RetInvno, Debitdetail.RetInvDate, "
                Sql = Sql & " Debitdetail.MRP, 0 as NetRate,(((Debitdetail.quantity*Debitdetail.rate1)-Debitdetail.discount)+Debitdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname " & _
                        " FROM ((((((Debit LEFT JOIN Debitdetail ON Debit.creditno = Debitdetail.creditno) LEFT JOIN product ON Debitdetail.pno1 = product.pno1) " & _
                        " LEFT JOIN party ON Debit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate)) where Debit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  "

                dsDetails = pmsFillTable(Sql, asCon)
                NoCreditNotes = dsDetails.Rows.Count
            End If
        End If

        ' Purchases from parties whose state differs from the company's, with product category 2,
        ' are summed for the Nil Rated column. Dates are written as Jet/Access literals between #
        ' signs in month/day/year order, and the escaped slashes keep the separator literal
        ' regardless of the system culture.
        PurInter = "select sum(Purchasedetail.netamount) as gross " & _
                   "FROM ((Purchase LEFT JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) " & _
                   "LEFT JOIN product ON Purchasedetail.pno1 = product.pno1)left join party on Purchase.pcode=party.pcode  " & _
                   "where Party.STATECODE <> '" & dtCompany.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and  Purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dsPurInter = pmsFillTable(PurInter, asCon)

        ' Category 3 feeds the Exempted column, with the same other-state and date filter as
        ' above.
        PurIntra = "select sum(Purchasedetail.netamount) " & _
                   "as gross FROM ((Purchase LEFT JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) " & _
                   "LEFT JOIN product ON Purchasedetail.pno1 = product.pno1)left join party on Purchase.pcode=party.pcode  " & _
                   "where Party.STATECODE <> '" & dtCompany.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and  Purchase.sdate " & _
                   "between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dsPurIntra = pmsFillTable(PurIntra, asCon)


        ' Category 4 lines are fetched one by one rather than summed, because their value comes
        ' from pmsCalTaxAmt per line. discountrs and DisForNet are selected as constant 0.
        PurImportGross = "SELECT Purchasedetail.qtybilled as quantity,Purchasedetail.qtyfree as freequantity, purchasedetail.taxper,purchasedetail.discountper, " & _
                        "0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate As rate, purchasedetail.mrp " & _
                        "FROM ((Purchase LEFT JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) " & _
                        "LEFT JOIN product ON Purchasedetail.pno1 = product.pno1)left join party on Purchase.pcode=party.pcode  " & _
                        "where Party.STATECODE <> '" & dtCompany.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and  Purchase.sdate " & _
                        "between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dsPurImport = pmsFillTable(PurImportGross, asCon)
        ' An aggregate with no matching lines still returns one row with a null sum. ToString
        ' turns it into an empty string and Val into 0, so Rows(0) exists. The row is emitted if
        ' either sum is positive or any category-4 line exists.
        If Val(dsPurInter.Rows(0).Item("Gross").ToString) > 0 Then
            totalcol3 = True
        Else
            If Val(dsPurIntra.Rows(0).Item("Gross").ToString) > 0 Then
                totalcol3 = True
            Else
                If Val(dsPurImport.Rows.Count) > 0 Then
                    totalcol3 = True
                End If
            End If
        End If
        If Val(dsPurImport.Rows.Count) > 0 Then
            For i = 0 To dsPurImport.Rows.Count - 1
                Dim PMSString As String = ""
                Dim PurValue As Double = 0
                PurValue = dsPurImport.Rows(i).Item("discountrs") + dsPurImport.Rows(i).Item("DisForNet")
                ' PurValue is always 0 here because both source columns are constant 0. PMSString
                ' is read after the call as its output.
                valueAt = pmsCalTaxAmt(asCon, dsPurImport.Rows(i).Item("taxper"), dsPurImport.Rows(i).Item("quantity"), dsPurImport.Rows(i).Item("rate"), dsPurImport.Rows(i).Item("mrp"), dsPurImport.Rows(i).Item("freequantity"), dsPurImport.Rows(i).Item("discountper"), 0, 0, 0, PurValue, PMSString, dtTaxplan, dtTaxplanStructure, "PMS", 0, Nothing)
                Dim curigst As Double = 0
                Dim curcgst As Double = 0
                curTemp = 0
                If PMSString <> "" Then
                    Dim TaxSplit() As String
                    ' PMSString is split into segments on "|PMS|", and each segment is split on
                    ' semicolons. Field 0 of the first segment whose field 0 is non-zero becomes
                    ' the line's value, field 1 is summed over all segments, and field 3 is passed
                    ' to asFilterParty. For example, segments "0;5;…" then "120;7;…" yield 120.
                    TaxSplit = Split(PMSString, "|PMS|")
                    For k = 0 To TaxSplit.Length - 1
                        ArrItem = Split(TaxSplit(k), ";")
                        Dim otaxid As String = ""
                        otaxid = asFilterParty(dtParty, Val(ArrItem(3)))
                        curigst += Val(ArrItem(1))
                        If curcgst = 0 Then curcgst = Val(ArrItem(0))
                    Next
                End If
                ' The per-line values accumulate into curpurimport, which becomes column 4 of this
                ' block's row.
                curpurimport += Val(curcgst)

            Next
        End If

        ' Each value column is the purchase amount minus the debit-note NetAmount for the same
        ' category and state side. For example, an other-state Nil Rated sum of 10000 with 1500 of
        ' matching debit notes writes 8500.00. Columns 2, 3 and 4 go under the Nil Rated, Exempted
        ' and Non-GST headings.
        If totalcol3 = True Then
            CR = dtMain.NewRow()
            CR(0) = "Inter-State supplies"
            Dim totalnetvalue As Double = 0
            If NoCreditNotes > 0 Then
                ' Compute filters on the productcategory alias of gstProdCategory. When no rows
                ' match, it returns DBNull, which ToString and Val turn into 0.
                totalnetvalue = Val(dsDetails.Compute("sum(netamount)", "productcategory in(2) and DocumentType='DEBIT' and statecode<>'" & dtCompany.Rows(0).Item("STATECODE") & "'").ToString)
            End If
            CR(2) = Format(Val(dsPurInter.Rows(0).Item("Gross").ToString) - totalnetvalue, "########0.00")
            ' curpurInter, curpurintra and curpurtotal hold the running totals of columns 2, 3 and
            ' 4 across both blocks, and end up in the totals row.
            curpurInter += Val(dsPurInter.Rows(0).Item("Gross").ToString) - totalnetvalue
            totalnetvalue = 0
            If NoCreditNotes > 0 Then
                totalnetvalue = Val(dsDetails.Compute("sum(netamount)", "productcategory in(3) and DocumentType='DEBIT' and statecode<>'" & dtCompany.Rows(0).Item("STATECODE") & "'").ToString)
            End If
            CR(3) = Format(Val(dsPurIntra.Rows(0).Item("Gross").ToString) - totalnetvalue, "########0.00")
            curpurintra += Val(dsPurIntra.Rows(0).Item("Gross").ToString) - totalnetvalue
            totalnetvalue = 0
            If NoCreditNotes > 0 Then
                totalnetvalue = Val(dsDetails.Compute("sum(netamount)", "productcategory in(4) and DocumentType='DEBIT' and statecode<>'" & dtCompany.Rows(0).Item("STATECODE") & "'").ToString)
            End If
            CR(4) = Format(Val(curpurimport) - totalnetvalue, "########0.00")
            curpurtotal += Val(curpurimport) - totalnetvalue
            dtMain.Rows.Add(CR)
        End If
        ' The flag and the category-4 accumulator are reset so the intra-state block starts from
        ' zero. The three running column totals are kept.
        totalcol3 = False
        curpurimport = 0

        ' These are the same three queries with = instead of <>, so they select purchases from
        ' parties in the company's own state.
        PurInter = "select sum(Purchasedetail.netamount) as gross " & _
                   "FROM ((Purchase LEFT JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) " & _
                   "LEFT JOIN product ON Purchasedetail.pno1 = product.pno1)left join party on Purchase.pcode=party.pcode  " & _
                   "where Party.STATECODE = '" & dtCompany.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=2 and  Purchase.sdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dsPurInter = pmsFillTable(PurInter, asCon)

        PurIntra = "select sum(Purchasedetail.netamount) " & _
                   "as gross FROM ((Purchase LEFT JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) " & _
                   "LEFT JOIN product ON Purchasedetail.pno1 = product.pno1)left join party on Purchase.pcode=party.pcode  " & _
                   "where Party.STATECODE = '" & dtCompany.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=3 and  Purchase.sdate " & _
                   "between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dsPurIntra = pmsFillTable(PurIntra, asCon)


        PurImportGross = "SELECT Purchasedetail.qtybilled as quantity,Purchasedetail.qtyfree as freequantity, purchasedetail.taxper,purchasedetail.discountper, " & _
                        "0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate As rate, purchasedetail.mrp " & _
                        "FROM ((Purchase LEFT JOIN Purchasedetail ON Purchase.sno = Purchasedetail.sno) " & _
                        "LEFT JOIN product ON Purchasedetail.pno1 = product.pno1)left join party on Purchase.pcode=party.pcode  " & _
                        "where Party.STATECODE = '" & dtCompany.Rows(0).Item("STATECODE") & "' and product.gstProdCategory=4 and  Purchase.sdate " & _
                        "between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#"
        dsPurImport = pmsFillTable(PurImportGross, asCon)
        ' The same rule decides whether an Intra-State row is added. The two blocks are
        ' independent, so both rows, either one, or neither can appear.
        If Val(dsPurInter.Rows(0).Item("Gross").ToString) > 0 Then
            totalcol3 = True
        Else
            If Val(dsPurIntra.Rows(0).Item("Gross").ToString) > 0 Then
                totalcol3 = True
            Else
                If Val(dsPurImport.Rows.Count) > 0 Then
                    totalcol3 = True
                End If
            End If
        End If
        If Val(dsPurImport.Rows.Count) > 0 Then
            For i = 0 To dsPurImport.Rows.Count - 1
                Dim PMSString As String = ""
                Dim PurValue As Double = 0
                PurValue = dsPurImport.Rows(i).Item("discountrs") + dsPurImport.Rows(i).Item("DisForNet")
                valueAt = pmsCalTaxAmt(asCon, dsPurImport.Rows(i).Item("taxper"), dsPurImport.Rows(i).Item("quantity"), dsPurImport.Rows(i).Item("rate"), dsPurImport.Rows(i).Item("mrp"), dsPurImport.Rows(i).Item("freequantity"), dsPurImport.Rows(i).Item("discountper"), 0, 0, 0, PurValue, PMSString, dtTaxplan, dtTaxplanStructure, "PMS", 0, Nothing)
                Dim curigst As Double = 0
                Dim curcgst As Double = 0
                curTemp = 0
                If PMSString <> "" Then
                    Dim TaxSplit() As String
                    TaxSplit = Split(PMSString, "|PMS|")
                    For k = 0 To TaxSplit.Length - 1
                        ArrItem = Split(TaxSplit(k), ";")
                        Dim otaxid As String = ""
                        otaxid = asFilterParty(dtParty, Val(ArrItem(3)))
                        curigst += Val(ArrItem(1))
                        If curcgst = 0 Then curcgst = Val(ArrItem(0))
                    Next
                End If
                curpurimport += Val(curcgst)
            Next
        End If

        If totalcol3 = True Then
            CR = dtMain.NewRow()
            CR(0) = "Intra-State supplies"
            Dim totalnetvalue As Double = 0
            If NoCreditNotes > 0 Then
                ' Debit notes are matched by a statecode equal to the company's, mirroring the <>
                ' filter of the Inter-State row.
                totalnetvalue = Val(dsDetails.Compute("sum(netamount)", "productcategory in(2) and DocumentType='DEBIT' and statecode='" & dtCompany.Rows(0).Item("STATECODE") & "'").ToString)
            End If
            CR(2) = Format(Val(dsPurInter.Rows(0).Item("Gross").ToString) - totalnetvalue, "########0.00")
            curpurInter += Val(dsPurInter.Rows(0).Item("Gross").ToString) - totalnetvalue
            totalnetvalue = 0
            If NoCreditNotes > 0 Then
                totalnetvalue = Val(dsDetails.Compute("sum(netamount)", "productcategory in(3) and DocumentType='DEBIT' and statecode='" & dtCompany.Rows(0).Item("STATECODE") & "'").ToString)
            End If
            CR(3) = Format(Val(dsPurIntra.Rows(0).Item("Gross").ToString) - totalnetvalue, "########0.00")
            curpurintra += Val(dsPurIntra.Rows(0).Item("Gross").ToString) - totalnetvalue
            totalnetvalue = 0
            If NoCreditNotes > 0 Then
                totalnetvalue = Val(dsDetails.Compute("sum(netamount)", "productcategory in(4) and DocumentType='DEBIT' and statecode='" & dtCompany.Rows(0).Item("STATECODE") & "'").ToString)
            End If
            CR(4) = Format(Val(curpurimport) - totalnetvalue, "########0.00")
            curpurtotal += Val(curpurimport) - totalnetvalue
            dtMain.Rows.Add(CR)
        End If
        totalcol3 = False
        curpurimport = 0

        ' Row 1 is the blank seed row directly under the Total labels in row 0. If either data row
        ' is present, its sums are already in the three totals, for example 8500 inter-state plus
        ' 2000 intra-state giving 10500.00 in column 2. The # placeholders never cut integer
        ' digits, so the shorter pattern gives the same output as the per-row format.
        dtMain.Rows(1).Item(2) = Format(curpurInter, "#######0.00")
        dtMain.Rows(1).Item(3) = Format(curpurintra, "#######0.00")
        dtMain.Rows(1).Item(4) = Format(curpurtotal, "#######0.00")
        dtMain.TableName = "EXEMPTED"
        ' DataSet rejects a second table with the same name, and On Error Resume Next swallows
        ' that error. A repeat run into the same gsthsn therefore leaves the earlier EXEMPTED
        ' table in place.
        gsthsn.Tables.Add(dtMain)
    End Sub
    ''' <summary>
    ''' Defines the five columns that the other two methods address by position 0 to 4: a titled
    ''' description column followed by four headerless value columns. Blank names are replaced by
    ''' generated default column names when added, so the four additions do not clash. It must run
    ''' before MR_NILRATED_EXEMPTED_NONGST4GST22.
    ''' </summary>
    Private Sub MR_NILRATED_EXEMPTED_NONGST4GST2(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New System.Data.DataColumn("Summary For Composition, Nil rated, exempted and non GST inward supplies (7)", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
        dtAdv.Columns.Add(New System.Data.DataColumn("", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Seeds the three rows that the main overload depends on by index. Row 0 holds the Total
    ''' labels, row 1 stays blank until the totals are written into it, and row 2 holds the column
    ''' headings, so data rows start at index 3. Column 1 is labelled here, but the main overload
    ''' writes only columns 0, 2, 3 and 4 of its rows.
    ''' </summary>
    Private Sub MR_NILRATED_EXEMPTED_NONGST4GST22(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim CR As DataRow
        Dim j As Integer
        ' All three rows are added before any is filled, so every Rows(j) index used in the second
        ' loop already exists.
        For j = 0 To 2
            CR = dtMain.NewRow()
            dtMain.Rows.Add(CR)
        Next
        For j = 0 To 2
            If j = 2 Then
                dtMain.Rows(j).Item(0) = "Description"
                dtMain.Rows(j).Item(1) = "Composition taxable person"
                dtMain.Rows(j).Item(2) = "Nil Rated Supplies"
                dtMain.Rows(j).Item(3) = "Exempted (other than nil rated/non GST supply )"
                dtMain.Rows(j).Item(4) = "Non-GST supplies"
            Else
                If j = 0 Then
                    dtMain.Rows(j).Item(0) = ""
                    dtMain.Rows(j).Item(1) = "Total Composition taxable person"
                    dtMain.Rows(j).Item(2) = "Total Nil Rated Supplies"
                    dtMain.Rows(j).Item(3) = "Total Exempted Supplies"
                    dtMain.Rows(j).Item(4) = "Total Non-GST Supplies"
                Else
                    dtMain.Rows(j).Item(0) = ""
                    dtMain.Rows(j).Item(1) = ""
                    dtMain.Rows(j).Item(2) = ""
                    dtMain.Rows(j).Item(3) = ""
                    dtMain.Rows(j).Item(4) = ""
                End If
            End If
        Next
        CR = Nothing
    End Sub
#End Region
End Module
