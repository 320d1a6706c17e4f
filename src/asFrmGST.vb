' Builds GST return tables from the sale, credit, purchase and debit tables of an Access (.mdb)
' database over OleDb, shows them in two grids, and keeps copies for a Crystal Reports preview and
' for upload. Button1_Click reads the return type, invoice-mode and status combos, then calls one
' of two builders. asPrepairGSTR1 fills Dg with sales and then calls cdn, which puts credit notes
' in dg1. asPrepairGSTR2 fills Dg with purchases and calls cdn1, which puts debit notes in dg1;
' both carry running ITC columns that start from ITCOpening. Every builder asks pmsCalTaxAmt for a
' per-line breakup string and spreads it over three columns per distinct tax structure name.
' Results go into dsSale, dsCredit, dsGstr2 and crDs, and asShowGross fills txtGross, which the
' GSTR-1 header row and btnSend_Click both read.
Imports System.Data.OleDb
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine

Public Class asFrmGST
    ''' <summary>
    ''' Holds the GSTR-1 sales grid table dtReturn, replaced on each GSTR-1 build and sent by
    ''' btnSend_Click; its rows carry party and invoice fields only on the first line of each
    ''' invoice.
    ''' </summary>
    Dim dsSale As New DataSet
    ''' <summary>
    ''' Holds the credit-note grid table built by cdn, in the same grouped layout, sent together
    ''' with dsSale for GSTR-1.
    ''' </summary>
    Dim dsCredit As New DataSet
    ''' <summary>
    ''' Holds the GSTR-2 tables: PUR, a copy of the purchase grid table, at index 0 and DEBIT, the
    ''' full-row debit table returned by cdn1, at index 1; emptied at the start of each GSTR-2
    ''' build.
    ''' </summary>
    Dim dsGstr2 As New DataSet
    ''' <summary>
    ''' Report tables for the GSTR-1 preview, in a fixed order: 0 sale rows with a party CSTIN, 1
    ''' company, 2 the single header row, 3 sale rows with invoice value above 250000, 4 credit
    ''' notes added by cdn. btnPreview_Click binds by these indexes, so adding or reordering tables
    ''' shifts every report source. It stays Nothing until the first GSTR-1 build.
    ''' </summary>
    Dim crDs As DataSet
    ''' <summary>
    ''' Builds the GSTR-1 sales table from sale lines dated between dtp1 and dtp2, filtered by
    ''' invoice mode and upload status, then hands the same open connection and tax tables to cdn
    ''' for credit notes. Two tables grow side by side: dtReturn for the grid, where a new invoice
    ''' opens a header row and its further lines get item-only rows, and dtSaveReturn, which gets
    ''' every field on every line for the report.
    ''' </summary>
    Private Sub asPrepairGSTR1(ByVal asInvType As String, ByVal asStatus As String)
        Dim lc_Connection As New OleDbConnection
        pmsOpenConnection(lc_Connection)

        Dim dtReturn As New DataTable
        ' The name and namespace given here do not survive, because the variable is reassigned to
        ' a clone of dtReturn once the structure columns exist.
        Dim dtSaveReturn As New DataTable("gstr1", "gst1")

        ' Seventeen fixed columns, indexes 0 to 16; the loop below writes them by index, so their
        ' order must match the trailing index comments. Tax columns are appended after them.
        dtReturn.Columns.Add(New DataColumn("PARTY NAME"))      '0
        dtReturn.Columns.Add(New DataColumn("PARTY CSTIN"))     '1
        dtReturn.Columns.Add(New DataColumn("TYPE"))            '2
        dtReturn.Columns.Add(New DataColumn("INV NO"))          '3
        dtReturn.Columns.Add(New DataColumn("INV DATE"))        '4
        dtReturn.Columns.Add(New DataColumn("INV VALUE"))       '5
        dtReturn.Columns.Add(New DataColumn("POS"))             '6
        dtReturn.Columns.Add(New DataColumn("REVERSE CHRG"))    '7
        dtReturn.Columns.Add(New DataColumn("PRVSNL ASS"))      '8
        dtReturn.Columns.Add(New DataColumn("PRD SNO"))         '9
        dtReturn.Columns.Add(New DataColumn("PRD STATUS"))      '10
        dtReturn.Columns.Add(New DataColumn("PRODUCT NAME"))    '11
        dtReturn.Columns.Add(New DataColumn("BATCHNO"))         '12
        dtReturn.Columns.Add(New DataColumn("ITEM TYPE"))       '13
        dtReturn.Columns.Add(New DataColumn("HSN NO"))          '14
        dtReturn.Columns.Add(New DataColumn("TAXABLE VALUE"))   '15
        dtReturn.Columns.Add(New DataColumn("-"))   '16

        Dim dtTP As New DataTable
        ' The whole tax plan and structure tables are read once here and passed to every
        ' pmsCalTaxAmt call, and on to cdn, rather than read per line.
        dtTP = pmsFillTable("Select * from taxplan", lc_Connection)

        'Get Tax Structure 
        Dim dtTS As New DataTable
        dtTS = pmsFillTable("select * from taxplanstructure", lc_Connection)

        Dim asQry = ""
        asQry = "Select DISTINCT StructureName from taxplanstructure "
        Dim dtStru As New DataTable
        Dim alStruct As New ArrayList
        Dim alCol As New ArrayList

        Dim asInvTypeSale = ""

        ' 'New' keeps sales whose INVMODE is 'A' or null, 'Modified' keeps 'M', and 'All' or any
        ' other text adds no mode filter. This comparison is case-sensitive, unlike the status
        ' test below.
        If asInvType = "New" Then
            asInvTypeSale = " and iif(sale.invmode is null,'A',SALE.INVMODE)='A' "
        ElseIf asInvType = "Modified" Then
            asInvTypeSale = " and sale.INVMODE='M' "
        ElseIf asInvType = "All" Then

        End If
        ' Status is upper-cased before comparing. PENDING needs GSTUPLOADED null or 0 and
        ' GSTRESPONSE null or empty; SENT needs GSTUPLOADED 1 and a non-empty response, so an
        ' uploaded row without a response matches neither; any other value adds no filter.
        If asStatus.ToUpper = "PENDING" Then
            asInvTypeSale = asInvTypeSale + " AND IIF(SALE.GSTUPLOADED IS NULL,0,SALE.GSTUPLOADED)=0 AND IIF(SALE.GSTRESPONSE IS NULL,'',SALE.GSTRESPONSE)='' "
        ElseIf asStatus.ToUpper = "SENT" Then
            asInvTypeSale = asInvTypeSale + " AND IIF(SALE.GSTUPLOADED IS NULL,0,SALE.GSTUPLOADED)=1 AND IIF(SALE.GSTRESPONSE IS NULL,'',SALE.GSTRESPONSE)<>'' "
        End If

        dtStru = pmsFillTable(asQry, lc_Connection)

        Dim asKey As String = ""

        ' Adds three columns per distinct structure name and records in alCol the index of the
        ' first of them, at the same position as the name in alStruct. With names P and Q in that
        ' order, P ON AMT, TAX PER and TAX AMT are 17, 18 and 19, Q's are 20, 21 and 22, and alCol
        ' is {17, 20}.
        For Each drStru As DataRow In dtStru.Rows
            Dim asColName As String = ""
            asColName = drStru("StructureName") & " ON AMT"
            dtReturn.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " TAX PER"
            dtReturn.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " TAX AMT"
            dtReturn.Columns.Add(New DataColumn(asColName))

            alStruct.Add(drStru("StructureName"))
            alCol.Add(dtReturn.Columns.Count - 3)
        Next

        lblStruct.Text = asKey

        ' Cloned only after the structure columns exist, so dtSaveReturn has the same column
        ' indexes as dtReturn; the index writes into drDummy depend on that.
        dtSaveReturn = dtReturn.Clone

        'sale
        Dim dtFrom As Date = dtp1.Value
        Dim dtTo As Date = dtp2.Value

        Dim dtSale As New DataTable
        Dim dtCredit As New DataTable
        Dim dtStru1 As New DataTable


        ' Party, state and product are LEFT JOINed, so a sale with no matching party or product
        ' still appears with nulls; the INNER JOIN drops sales without detail lines. PARTYTYPE is
        ' B2B when the party has a non-empty bstno, otherwise B2C. Dates are written month first
        ' with a literal slash, as Jet # literals are read, and carry no time. The loop opens a
        ' header row whenever party name plus invoice number changes, so the lines of one invoice
        ' must come out adjacent in this order.
        asQry = "SELECT party.pname, party.bstno, " &
             "IIF(IIF(PARTY.BSTNO IS NULL,'',PARTY.BSTNO)='','B2C','B2B') AS PARTYTYPE, " &
             "sale.invno, sale.invdate, sale.invtime,sale.gross, statemaster.statecode, " &
             "saledetail.productPos AS SerialNo,  'A' AS status, product.producttype, product.pname AS productname, " &
             "product.pno1, saledetail.batchno, product.ProdPack AS HSN,  0 AS TaxableValue,0 as igstrate, 0 as igstamt, 0 as sgstrate, " &
             "0 as sgstamt, 0 as cgstrate, 0 as gstamt, saledetail.taxper,saledetail.quantity,saledetail.rate,saledetail.mrp, " &
             "saledetail.freequantity,saledetail.discountper,saledetail.discountrs,saledetail.disfornet  " &
             "FROM (((sale LEFT JOIN party ON sale.pcode = party.pcode) INNER JOIN saledetail ON sale.invno = saledetail.invno)  " &
             "LEFT JOIN statemaster ON party.statecode = statemaster.statecode) LEFT JOIN product ON saledetail.pno1 = product.pno1  " &
             "where SALE.invdate between #" & Format(dtFrom, "MM\/dd\/yyyy") & "# and #" & Format(dtTo, "MM\/dd\/yyyy") & "# " &
             "" & asInvTypeSale & " order by party.pname, sale.invdate desc, sale.invtime desc, saledetail.productpos"

        dtSale = pmsFillTable(asQry, lc_Connection)


        asQry = ""
        asQry = "select distinct structurename from taxplanstructure "
        ' Same distinct names as dtStru; its row order sets the positions in arPer and the three
        ' amount lists for every line.
        dtStru1 = pmsFillTable(asQry, lc_Connection)


        Dim lnRowIndex As Integer = 0
        tspBar.Minimum = 0
        tspBar.Maximum = dtSale.Rows.Count

        Dim lnTmpRow As Integer = 0
        Dim lnR As Integer = 0
        Dim asTmp As String = ""

        Dim lnTmpAmount As Integer = 0
        Dim lnTmpTaxAmount As Double = 0
        tspBar.Minimum = 0
        tspBar.Maximum = dtSale.Rows.Count
        Dim lnStI As Integer = 1
        ' One pass per sale line: drDummy is always a new dtSaveReturn row, while dr is a new
        ' dtReturn row that carries header fields only when the group key changes.
        For Each drSale As DataRow In dtSale.Rows

            tspBar.Value = lnStI
            tsStatus.Text = "Prepairing Sales: " & lnStI.ToString & " of " & dtSale.Rows.Count.ToString & " [" & Format(((lnStI * 100) / dtSale.Rows.Count), "##0") & "%] completed..."
            lnStI += 1
            Application.DoEvents()

            Dim asKey1 = ""
            ' The party name is part of the key, so the same invoice number under another party
            ' still opens a new group.
            asKey1 = drSale("pname") + drSale("invno")

            lnRowIndex = lnRowIndex + 1
            lnR = lnR + 1

            Dim drDummy As DataRow
            drDummy = dtSaveReturn.NewRow
            dtSaveReturn.Rows.Add(drDummy)

            Dim dr As DataRow
            ' asTmp is empty only before the first line. Example: three lines of one invoice give
            ' a header row on the first line, where lnR is reset to 1, and two item-only rows on
            ' the next lines, where lnR reaches 2 and 3.
            If asTmp = "" Or asTmp <> asKey1 Then
                dr = dtReturn.NewRow
                dtReturn.Rows.Add(dr)
                lnTmpRow = dtReturn.Rows.Count - 1
                dr(0) = drSale("pname")
                dr(1) = drSale("bstno")
                dr(2) = drSale("PARTYTYPE")
                dr(3) = drSale("invno")
                dr(4) = Format(drSale("invdate"), "dd/MM/yyyy")
                dr(5) = Format(drSale("gross"), "########0.00")
                dr(6) = IIf(IsDBNull(drSale("statecode")), "", drSale("statecode"))
                dr(7) = 0 'REVERSE CHARGE
                dr(8) = 0 'PROVISIONAL ASSES
                asTmp = asKey1
                lnR = 1
            End If

            ' Skipped on the line that just opened a header row, because lnR was reset to 1 there;
            ' that line's item fields go into the header row itself.
            If lnR > 1 Then
                dr = dtReturn.NewRow
                dtReturn.Rows.Add(dr)
            End If

            '*****ITEMS WISE TAX
            dr(9) = drSale("SerialNo")
            dr(10) = drSale("status")
            dr(11) = drSale("productname")
            dr(12) = drSale("batchno")
            dr(13) = drSale("producttype")
            dr(14) = drSale("hsn")

            ' drDummy repeats the header fields on every line, so each dtSaveReturn row stands
            ' alone when the rows are filtered for the report.
            drDummy(0) = drSale("pname")
            drDummy(1) = drSale("bstno")
            drDummy(2) = drSale("PARTYTYPE")
            drDummy(3) = drSale("invno")
            drDummy(4) = Format(drSale("invdate"), "dd/MM/yyyy")
            drDummy(5) = Format(drSale("gross"), "########0.00")
            drDummy(6) = IIf(IsDBNull(drSale("statecode")), "", drSale("statecode"))
            drDummy(7) = 0 'REVERSE CHARGE
            drDummy(8) = 0 'PROVISIONAL ASSES
            drDummy(9) = drSale("SerialNo")
            drDummy(10) = drSale("status")
            drDummy(11) = drSale("productname")
            drDummy(12) = drSale("batchno")
            drDummy(13) = drSale("producttype")
            drDummy(14) = drSale("hsn")

            '*****TAX TAX**************************
            Dim arPer As New ArrayList
            Dim arAmount As New ArrayList
            Dim arOnAmount As New ArrayList
            Dim arOnNewAmount As New ArrayList
            ' Rebuilt for each line; position i in arPer, arAmount, arOnAmount and arOnNewAmount
            ' always refers to the same structure name.
            For lnrw As Integer = 0 To dtStru1.Rows.Count - 1
                arPer.Add(dtStru1.Rows(lnrw)("structurename"))
                arAmount.Add(0.0)
                arOnAmount.Add(0.0)
                arOnNewAmount.Add(0.0)
            Next

            'IN TAXED RATES
            Dim dTotalTaxable As Double = 0
            ' The line's discountrs plus DisForNet, each read through txcNum, goes to pmsCalTaxAmt
            ' as its tenth argument.
            dTotalTaxable = txcNum(drSale("discountrs")) + txcNum(drSale("DisForNet"))
            Dim asBreakups As String = ""

            lnTmpTaxAmount = 0

            Dim lc_TaxAmount As Double
            ' What the code uses afterwards is asBreakups: segments joined by '|PMS|', each a
            ' ';'-separated list of which fields 0, 1, 2 and 4 are read.
            lc_TaxAmount = pmsCalTaxAmt(lc_Connection,
                                              drSale("taxper"),
                                              drSale("quantity"),
                                              drSale("rate"),
                                              drSale("mrp"), drSale("freequantity"),
                                              drSale("discountper"), 0, 0, 0, dTotalTaxable, asBreakups, dtTP, dtTS, "PMS", 0, Nothing)

            ' For each segment whose field 4 equals a structure name, field 0 is added into
            ' arAmount, field 1 replaces arOnAmount so the last match wins, and field 2 is added
            ' into arOnNewAmount. lnTmpTaxAmount takes field 0 of the first match while it is
            ' still 0. Example: '100;6;6;x;P' and '100;6;6;x;Q' give P and Q each 100, 6 and 6,
            ' and lnTmpTaxAmount 100. Every segment, including an empty one after a trailing
            ' separator, needs at least five fields, or asNew1(4) is out of range.
            If asBreakups <> "" Then
                Dim asDetails() As String = Split(asBreakups, "|PMS|")
                For declres As Integer = 0 To asDetails.Length - 1
                    Dim asNew1() As String = Split(asDetails(declres), ";")
                    For lnT1 As Integer = 0 To arPer.Count - 1
                        If asNew1(4) = arPer(lnT1) Then
                            If lnTmpTaxAmount = 0 Then lnTmpTaxAmount = asNew1(0)
                            arAmount(lnT1) = arAmount(lnT1) + asNew1(0)
                            arOnAmount(lnT1) = asNew1(1)
                            arOnNewAmount(lnT1) = arOnNewAmount(lnT1) + asNew1(2)
                        End If
                    Next
                Next
            End If


            ' TAXABLE VALUE shows two to four decimals: 100 becomes 100.00 and 12.34567 becomes
            ' 12.3457.
            dr(15) = Format(lnTmpTaxAmount, "#######0.00##")
            '*******************

            drDummy(15) = Format(lnTmpTaxAmount, "#######0.00##")

            For loopIndex As Integer = 0 To arPer.Count - 1
                ' ArrayList.BinarySearch assumes alStruct is sorted ascending; it is filled in the
                ' order the DISTINCT query returns names, which Jet gives sorted. A name not found
                ' gives a negative index, and alCol then throws.
                Dim asKeyIndex As Integer = alStruct.BinarySearch(arPer(loopIndex))
                ' The index found is the first column of the structure's triple: +0 ON AMT takes
                ' arAmount, +1 TAX PER takes arOnAmount, +2 TAX AMT takes arOnNewAmount.
                Dim lnColIndex As Integer = alCol(asKeyIndex)
                ' In the grid row a zero or negative value becomes an empty cell, ON AMT and TAX
                ' PER keep the raw value, and TAX AMT is formatted; drDummy below always gets text
                ' such as 0.00, so the report copy has no blanks in these columns.
                If Val(arAmount(loopIndex)) > 0 Then
                    dr(lnColIndex) = arAmount(loopIndex)
                Else
                    dr(lnColIndex) = ""
                End If

                If Val(arOnAmount(loopIndex)) > 0 Then
                    dr(lnColIndex + 1) = arOnAmount(loopIndex)
                Else
                    dr(lnColIndex + 1) = ""
                End If
                If Val(arOnNewAmount(loopIndex)) > 0 Then
                    dr(lnColIndex + 2) = Format(arOnNewAmount(loopIndex), "#######0.00")
                Else
                    dr(lnColIndex + 2) = ""
                End If

                drDummy(lnColIndex) = Format(arAmount(loopIndex), "#######0.00")
                drDummy(lnColIndex + 1) = arOnAmount(loopIndex)
                drDummy(lnColIndex + 2) = Format(arOnNewAmount(loopIndex), "#######0.00")
            Next
        Next

        ' crDs is rebuilt from scratch here; cdn appends table 4 to it later, so cdn must only run
        ' after this line.
        crDs = New DataSet
        Dim tbl As New DataTable
        ' tbl and dt are Merge copies of dtSaveReturn; dt is taken before tbl is filtered on
        ' CSTIN, so dtFinal keeps rows with or without a CSTIN.
        tbl.Merge(dtSaveReturn)
        Dim dt As New DataTable
        dt.Merge(tbl)
        Dim dv As New DataView(dt)
        ' INV VALUE holds formatted text such as 260000.00, so Convert makes it a number before
        ' comparing. Every line of an invoice repeats the invoice value, so an invoice above
        ' 250000 contributes one row per line.
        dv.RowFilter = "convert([INV VALUE] , 'System.Double') > 250000 "
        Dim dtFinal As New DataTable
        dtFinal = dv.ToTable

        Dim dv1 As New DataView(tbl)
        ' Keeps rows whose PARTY CSTIN is non-empty, which by the PARTYTYPE rule are the B2B rows;
        ' the result becomes crDs table 0.
        dv1.RowFilter = "[PARTY CSTIN]<>''"
        tbl = dv1.ToTable

        crDs.Tables.Add(tbl)

        Dim dtc As New DataTable
        ' The company table becomes crDs table 1.
        Dim da As New OleDbDataAdapter("select * from company", lc_Connection)
        da.Fill(dtc)
        crDs.Tables.Add(dtc)

        Dim dtGsr1Ref As New DataTable
        dtGsr1Ref.Columns.Add(New DataColumn("string1"))
        dtGsr1Ref.Columns.Add(New DataColumn("string2"))
        dtGsr1Ref.Columns.Add(New DataColumn("string3"))
        dtGsr1Ref.Columns.Add(New DataColumn("string4"))
        dtGsr1Ref.Columns.Add(New DataColumn("string5"))

        dtGsr1Ref.Columns.Add(New DataColumn("double1"))
        dtGsr1Ref.Columns.Add(New DataColumn("double2"))
        dtGsr1Ref.Columns.Add(New DataColumn("double3"))
        dtGsr1Ref.Columns.Add(New DataColumn("double4"))
        dtGsr1Ref.Columns.Add(New DataColumn("double5"))

        ' The single header row, crDs table 2: upper-case month name of the start date, year of
        ' the end date and the gross from txtGross. Double.Parse uses the current culture and
        ' throws on empty text, so txtGross must already hold a number from asShowGross. Firm name
        ' and GSTIN are written only when pmsRegNo is empty; otherwise those cells are empty
        ' strings.
        Dim drNew As DataRow = dtGsr1Ref.NewRow
        drNew("string1") = dtp1.Value.ToString("MMMM").ToUpper

        drNew("double1") = dtp2.Value.Year
        drNew("double2") = Double.Parse(txtGross.Text)
        If pmsRegNo = "" Then
            drNew("string2") = txtFirmName.Text
            drNew("string3") = txtGSTIN.Text
        Else
            drNew("string2") = ""
            drNew("string3") = ""
        End If
        dtGsr1Ref.Rows.Add(drNew)
        crDs.Tables.Add(dtGsr1Ref)

        ' Added after the header row so that dtFinal is index 3, the source of SREPORT1.
        crDs.Tables.Add(dtFinal)


        Dg.DataSource = Nothing
        Dg.DataSource = dtReturn
        Dg.Columns(0).Visible = False

        Dg.Columns(1).Width = 50
        Dg.Columns(1).Visible = False
        Dg.Columns(2).Width = 150
        Dg.Columns(3).Width = 100
        Dg.Columns(4).Width = 70
        Dg.Columns(5).Width = 150
        Dg.Columns(6).Width = 80
        Dg.Columns(7).Width = 80

        Dg.Columns(8).Width = 50

        Dg.Columns(9).Width = 80
        Dg.Columns(10).Width = 80
        Dg.Columns(11).Width = 50
        Dg.Columns(12).Width = 60
        Dg.Columns(13).Width = 120
        Dg.Columns(14).Width = 80

        ' Index 18 is the first structure's TAX PER column, after the 17 fixed columns; with no
        ' structure names it does not exist and this line throws. Indexes from 17 on are the
        ' right-aligned tax columns.
        Dg.Columns(18).Visible = False

        Dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        For Iu As Integer = 17 To Dg.Columns.Count - 1
            Dg.Columns(Iu).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        ' A new DataSet each run drops the previous build; dsSale and the grid share the same
        ' dtReturn object.
        dsSale = New DataSet
        dsSale.Tables.Add(dtReturn)

        ' cdn reuses the open connection and the tax tables already loaded, and appends the credit
        ' table to crDs as index 4.
        cdn(lc_Connection, asInvType, asStatus, dtTP, dtTS)

        ' Closed only after cdn has finished with the same connection.
        pmsCloseConnection(lc_Connection)
    End Sub


    ''' <summary>
    ''' Builds the GSTR-1 credit-note table from credit lines that name an original invoice, shows
    ''' it in dg1, stores it in dsCredit and appends a copy to crDs. It uses the same filters,
    ''' grouping and breakup parsing as asPrepairGSTR1, but keeps a single table: note fields 5 to
    ''' 10 go on every line's row, and party fields only on the first row of each note.
    ''' </summary>
    Private Sub cdn(asCon As OleDbConnection, asInvType As String, asStatus As String, ByVal dtTaxPlan As DataTable,
                    ByVal dtTaxStructure As DataTable)

        ' Same mode and status rules as the sale filter, applied to CREDIT; there is no 'All'
        ' branch, but any other mode text still adds nothing.
        Dim lc_Condition As String = ""
        If asInvType = "New" Then
            lc_Condition = " and iif(CREDIT.invmode IS null,'A',CREDIT.INVMODE)='A' "
        ElseIf asInvType = "Modified" Then
            lc_Condition = " and CREDIT.INVMODE='M' "
        End If

        If asStatus.ToUpper = "PENDING" Then
            lc_Condition = lc_Condition + " AND IIF(CREDIT.GSTUPLOADED IS NULL,0,CREDIT.GSTUPLOADED)=0 AND IIF(CREDIT.GSTRESPONSE IS NULL,'',CREDIT.GSTRESPONSE)='' "
        ElseIf asStatus.ToUpper = "SENT" Then
            lc_Condition = lc_Condition + " AND IIF(CREDIT.GSTUPLOADED IS NULL,0,CREDIT.GSTUPLOADED)=1 AND IIF(CREDIT.GSTRESPONSE IS NULL,'',CREDIT.GSTRESPONSE)<>'' "
        End If

        Dim asQry As String = ""

        Dim dtFrom As Date = dtp1.Value
        Dim dtTo As Date = dtp2.Value

        ' retinvno<>'' keeps only lines that name an original invoice; a null retinvno also fails
        ' that comparison. Ordering by party, credit date and credit number keeps the lines of one
        ' note adjacent for the grouping key below.
        asQry = "SELECT party.pname, party.pcode, party.bstno,  IIF(IIF(PARTY.BSTNO IS NULL,'',PARTY.BSTNO)='','B2C','B2B') AS PARTYTYPE, " &
            "credit.creditno, credit.creditdate, creditdetail.RetInvno, creditdetail.RetInvDate,  creditdetail.rate1, creditdetail.rate2,creditdetail.mrp, " &
            "creditdetail.discountper, creditdetail.quantity, creditdetail.quantityfree,  creditdetail.taxamount, creditdetail.taxtype " &
            "FROM (credit INNER JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN party ON credit.pcode = party.pcode  " &
            "where credit.creditdate between #" & Format(dtFrom, "MM\/dd\/yyyy") & "# and #" & Format(dtTo, "MM\/dd\/yyyy") & "#  and creditdetail.retinvno<>''" &
                lc_Condition & " " &
            " order by party.pname asc, credit.creditdate asc, credit.creditno asc "

        Dim dtCredit As New DataTable
        dtCredit = pmsFillTable(asQry, asCon)

        Dim dtres As New DataTable

        ' Thirteen fixed columns, 0 to 12, so the structure triples start at 13; the dg1 styling
        ' at the end relies on that.
        dtres.Columns.Add(New DataColumn("PARTY NAME"))         '0
        dtres.Columns.Add(New DataColumn("PARTY CGSTIN"))            '1
        dtres.Columns.Add(New DataColumn("SUPPLY TYPE"))                '2
        dtres.Columns.Add(New DataColumn("FLAG"))                 '3
        dtres.Columns.Add(New DataColumn("CHK SUM"))             '4
        dtres.Columns.Add(New DataColumn("CR TYPE"))     '5
        dtres.Columns.Add(New DataColumn("CDT NO"))    '6
        dtres.Columns.Add(New DataColumn("CDT DATE"))          '7
        dtres.Columns.Add(New DataColumn("REASON"))       '8
        dtres.Columns.Add(New DataColumn("ORG INV NO"))       '9
        dtres.Columns.Add(New DataColumn("ORG INV DATE"))       '10
        dtres.Columns.Add(New DataColumn("TAXABLE VALUE"))     '11

        dtres.Columns.Add(New DataColumn("-"))     '12

        Dim dtStru As New DataTable

        asQry = "Select DISTINCT StructureName from taxplanstructure "
        Dim alStruct As New ArrayList
        Dim alCol As New ArrayList
        dtStru = pmsFillTable(asQry, asCon)

        Dim asKey As String = ""

        For Each drStru As DataRow In dtStru.Rows
            Dim asColName As String = ""
            asColName = drStru("StructureName") & " ON AMT"
            dtres.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " TAX PER"
            dtres.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " TAX AMT"
            dtres.Columns.Add(New DataColumn(asColName))

            alStruct.Add(drStru("StructureName"))
            alCol.Add(dtres.Columns.Count - 3)
        Next

        Dim lnRowIndex = 0
        Dim lnTmpRow As Object
        Dim lnR = 0
        Dim asTmp = ""

        tspBar.Minimum = 0
        tspBar.Maximum = dtCredit.Rows.Count
        Dim lnI = 1
        For Each drCredit As DataRow In dtCredit.Rows
            tspBar.Value = lnI
            tsStatus.Text = "Prepairing Credit Note: " & lnI.ToString & " of " & dtCredit.Rows.Count.ToString & " [" & Format(((lnI * 100) / dtCredit.Rows.Count), "##0") & "%] completed..."
            lnI += 1
            Application.DoEvents()

            Dim asKey1 = ""
            ' ToString lets a numeric credit number join the party name; a new group starts
            ' whenever party or note changes.
            asKey1 = drCredit("pname") + drCredit("creditno").ToString


            lnRowIndex = lnRowIndex + 1
            lnR = lnR + 1


            Dim dr As DataRow
            If asTmp = "" Or asTmp <> asKey1 Then
                dr = dtres.NewRow
                dtres.Rows.Add(dr)
                lnTmpRow = dtres.Rows.Count - 1
                dr(0) = drCredit("pname")
                dr(1) = drCredit("bstno")
                dr(2) = drCredit("PARTYTYPE")
                ' FLAG and CHK SUM are both set to 'A' on the first row of each note.
                dr(3) = "A"
                dr(4) = "A"
                asTmp = asKey1
                lnR = 1
            End If

            If lnR > 1 Then
                dr = dtres.NewRow
                dtres.Rows.Add(dr)
            End If

            dr(5) = "CR"
            dr(6) = drCredit("CREDITNO")
            ' Note and original invoice dates use dashes here, unlike the slash format of the sale
            ' table.
            dr(7) = Format(drCredit("CREDITDATE"), "dd-MM-yyyy")
            dr(8) = ""
            dr(9) = drCredit("RetInvno")
            dr(10) = Format(drCredit("RetInvDate"), "dd-MM-yyyy")

            Dim arPer As New ArrayList
            Dim arAmount As New ArrayList
            Dim arOnAmount As New ArrayList
            Dim arOnNewAmount As New ArrayList

            asQry = ""
            asQry = "select distinct structurename from taxplanstructure "
            Dim dtStru1 As Object
            ' The structure list is read again for each credit line; its row order must match
            ' alStruct for the name-to-column lookup below.
            dtStru1 = pmsFillTable(asQry, asCon)
            For lnrw As Integer = 0 To dtStru1.Rows.Count - 1
                arPer.Add(dtStru1.Rows(lnrw).Item("structurename"))
                arAmount.Add(0.0)
                arOnAmount.Add(0.0)
                arOnNewAmount.Add(0.0)
            Next
            'IN TAXED RATES
            Dim dTotalTaxable As Double = 0
            Dim asBreakups As String = ""
            Dim lnTmpAmount As Object = 0
            Dim lc_TaxAmount As Double
            ' Unlike sales, 0 is passed as the tenth argument, and the tax argument comes from
            ' taxtype with rate1 as the rate.
            lc_TaxAmount = pmsCalTaxAmt(asCon, drCredit("taxtype"), drCredit("quantity"), drCredit("rate1"),
                                               drCredit("mrp"), drCredit("quantityfree"), drCredit("discountper"), 0, 0, 0, 0, asBreakups, dtTaxPlan, dtTaxStructure, "PMS", 0, Nothing)

            If asBreakups <> "" Then
                Dim asDetails() As String = Split(asBreakups, "|PMS|")
                For declres As Integer = 0 To asDetails.Length - 1
                    Dim asNew1() As String = Split(asDetails(declres), ";")
                    For lnT1 As Integer = 0 To arPer.Count - 1
                        If asNew1(4) = arPer(lnT1) Then
                            ' lnTmpAmount starts as the number 0 inside an Object; the first
                            ' matching field 0 replaces it with that string and later matches
                            ' leave it, so TAXABLE VALUE is the first matching segment's field 0.
                            If lnTmpAmount = 0 Then lnTmpAmount = asNew1(0)
                            arAmount(lnT1) = arAmount(lnT1) + asNew1(0)
                            arOnAmount(lnT1) = asNew1(1)
                            arOnNewAmount(lnT1) = arOnNewAmount(lnT1) + asNew1(2)
                        End If
                    Next
                Next
            End If

            For loopIndex As Integer = 0 To arPer.Count - 1
                Dim asKeyIndex As Integer = alStruct.BinarySearch(arPer(loopIndex))
                Dim lnColIndexNew As Integer = alCol(asKeyIndex)
                ' All three cells of a triple are blanked when the value is not positive; ON AMT
                ' and TAX AMT are formatted, TAX PER keeps the raw value.
                If Val(arAmount(loopIndex)) > 0 Then
                    dr(lnColIndexNew) = Format(Val(arAmount(loopIndex)), "#######0.00")
                Else
                    dr(lnColIndexNew) = ""
                End If

                If Val(arOnAmount(loopIndex)) > 0 Then
                    dr(lnColIndexNew + 1) = arOnAmount(loopIndex)
                Else
                    dr(lnColIndexNew + 1) = ""
                End If
                If Val(arOnNewAmount(loopIndex)) > 0 Then
                    dr(lnColIndexNew + 2) = Format(Val(arOnNewAmount(loopIndex)), "#######0.00")
                Else
                    dr(lnColIndexNew + 2) = ""
                End If

            Next

            ' Written after the tax loop; Val turns the stored string back into a number and gives
            ' 0 when no segment matched.
            dr(11) = Format(Val(lnTmpAmount), "#######0.00##")
        Next
        dg1.DataSource = Nothing

        dg1.Rows.Clear()
        dg1.DataSource = dtres
        dsCredit = New DataSet
        dsCredit.Tables.Add(dtres)
        ' crDs gets a merged copy because dtres already belongs to dsCredit, and a DataTable can
        ' sit in only one DataSet.
        Dim tbl1 As New DataTable
        tbl1.Merge(dtres)
        crDs.Tables.Add(tbl1)
        dg1.Columns(0).Width = 150
        dg1.Columns(2).Width = 60
        dg1.Columns(3).Width = 40
        dg1.Columns(4).Width = 50
        dg1.Columns(5).Width = 50
        dg1.Columns(6).Width = 60
        dg1.Columns(7).Width = 70
        dg1.Columns(10).Width = 70
        ' Column 12 is the '-' separator; columns from 13 on are the tax triples, right-aligned
        ' below.
        dg1.Columns(12).Visible = False

        dg1.Columns(11).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        'CREDIT
        For Iu As Integer = 13 To dg1.Columns.Count - 1
            dg1.Columns(Iu).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
    End Sub

    ''' <summary>
    ''' Writes a table's schema and data as an .xsd and .xml pair in OPERATION\GSTRFILES under the
    ''' application folder, creating both folders when missing, and returns only the .xml file name
    ''' without its folder. The table is renamed to 'gstr' in place, so the caller's table keeps
    ''' that name afterwards.
    ''' </summary>
    Private Function asWriteXMLFile(ByVal dtN As DataTable) As String
        Dim asS As String = Application.StartupPath & "\OPERATION"
        If Directory.Exists(asS) = False Then
            Directory.CreateDirectory(asS)
        End If
        asS = Application.StartupPath & "\OPERATION\GSTRFILES"
        If Directory.Exists(asS) = False Then
            Directory.CreateDirectory(asS)
        End If


        Dim asF As String = ""
        ' The base name comes from the current time through this pattern, which ends in seconds;
        ' two calls within the same second produce the same name and overwrite the earlier pair.
        asF = Format(Now, "ddmmyyyyHHmmss")
        ' The function name serves as a variable holding the full path without extension until the
        ' last line replaces it with just the file name.
        asWriteXMLFile = asS & "\" & asF

        dtN.TableName = "gstr"
        dtN.WriteXmlSchema(asWriteXMLFile & ".xsd")
        dtN.WriteXml(asWriteXMLFile & ".xml")

        asWriteXMLFile = asF & ".xml"
    End Function
    ''' <summary>
    ''' Builds the GSTR-2 purchase table from purchases entered between dtp1 and dtp2, with two
    ''' running ITC columns per structure ahead of the per-line tax triples, then calls cdn1 for
    ''' debit notes on the same connection. Opening credit per structure comes from ITCOpening up to
    ''' the start date; the first purchase line shows it unchanged, and each later line adds its own
    ''' field 2 to the previous row's running figure. The purchase table is stored as PUR and the
    ''' debit table as DEBIT in dsGstr2.
    ''' </summary>
    Private Sub asPrepairGSTR2(ByVal asInvType As String, ByVal asStatus As String)
        ' Emptying first makes PUR index 0 and DEBIT index 1, which the rename at the end relies
        ' on.
        dsGstr2.Tables.Clear()
        Dim lc_Connection As New OleDbConnection
        pmsOpenConnection(lc_Connection)

        tsStatus.Text = "Prepairing ITC Opening..."
        Application.DoEvents()

        Dim asQry As String = ""


        Dim dtTP As New DataTable
        dtTP = pmsFillTable("Select * from taxplan", lc_Connection)

        'Get Tax Structure 
        Dim dtTS As New DataTable
        dtTS = pmsFillTable("select * from taxplanstructure", lc_Connection)

        'Get Tax Structure List
        Dim dtStru1 As New DataTable
        asQry = ""
        asQry = "select distinct structurename from taxplanstructure "
        dtStru1 = pmsFillTable(asQry, lc_Connection)
        Dim itcStruct As New ArrayList
        Dim itcAmount As New ArrayList

        For lnStr As Integer = 0 To dtStru1.Rows.Count - 1
            itcStruct.Add(dtStru1.Rows(lnStr)("structurename"))
            itcAmount.Add(0.0)
        Next

        Dim txITCDt As New DataTable
        ' Opening credit uses dtp1's date, so only documents dated before the first day of the
        ' period count.
        txITCDt = ITCOpening(dtp1.Value.Date, lc_Connection, dtTP, dtTS)

        If txITCDt.Rows.Count > 0 Then
            ' Matching is by name. txITCDt has a row per structure and gsttype, so each
            ' structure takes the sum of its rows' amounts.
            For itcStrCnt As Integer = 0 To itcStruct.Count - 1
                For itcRowCnt As Integer = 0 To txITCDt.Rows.Count - 1
                    If itcStruct(itcStrCnt) = txITCDt.Rows(itcRowCnt).Item("STRUCTURENAME") Then
                        itcAmount(itcStrCnt) = Val(itcAmount(itcStrCnt)) + Val(txITCDt.Rows(itcRowCnt).Item("AMOUNT"))
                    End If
                Next
            Next
        End If

        'end of itc opening code


        Dim dtres As New DataTable
        Dim dtSaveReturn As New DataTable("gstr1", "gst1")

        ' Seventeen fixed columns, 0 to 16; after them come two ITC columns per structure, the
        ' '_2_' separator, and then the ON AMT, RATE and TAX AMT triples.
        dtres.Columns.Add(New DataColumn("SUPPLIER NAME"))      '0
        dtres.Columns.Add(New DataColumn("CGTIN"))              '1
        dtres.Columns.Add(New DataColumn("INV TYPE"))           '2
        dtres.Columns.Add(New DataColumn("CHKSUM"))             '3

        dtres.Columns.Add(New DataColumn("SNO"))            '4
        dtres.Columns.Add(New DataColumn("SDATE"))          '5
        dtres.Columns.Add(New DataColumn("INV NO"))         '6
        dtres.Columns.Add(New DataColumn("INV DATE"))       '7
        dtres.Columns.Add(New DataColumn("INV VALUE"))      '8
        dtres.Columns.Add(New DataColumn("POS"))            '9
        dtres.Columns.Add(New DataColumn("REVERSE CHRG"))   '10
        dtres.Columns.Add(New DataColumn("LINE NO"))        '11
        dtres.Columns.Add(New DataColumn("STATUS"))         '12
        dtres.Columns.Add(New DataColumn("ITEM TYPE"))      '13
        dtres.Columns.Add(New DataColumn("HSN NO"))         '14
        dtres.Columns.Add(New DataColumn("TAXABLE VALUE"))  '15
        dtres.Columns.Add(New DataColumn("_1_"))            '16

        Dim dtStru As New DataTable

        asQry = "Select DISTINCT StructureName from taxplanstructure "
        Dim alStruct As New ArrayList
        Dim alCol As New ArrayList
        Dim alStructRate As New ArrayList
        Dim alColRate As New ArrayList
        dtStru = pmsFillTable(asQry, lc_Connection)

        Dim asKey As String = ""

        ' alCol gets the first of each structure's two ITC columns and alColRate the first of its
        ' triple. With names P and Q: P ITC 17, P month 18, Q 19 and 20, '_2_' at 21, P triple 22
        ' to 24, Q triple 25 to 27; alCol is {17, 19} and alColRate {22, 25}.
        For Each drStru As DataRow In dtStru.Rows
            Dim asColName As String = ""
            asColName = drStru("StructureName") & " ITC (Total Tax Available)"
            dtres.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " (Total ITC available This Month)"
            dtres.Columns.Add(New DataColumn(asColName))

            alStruct.Add(drStru("StructureName"))
            alCol.Add(dtres.Columns.Count - 2)

        Next

        dtres.Columns.Add(New DataColumn("_2_"))

        For Each drStru As DataRow In dtStru.Rows
            Dim asColName As String = ""
            asColName = drStru("StructureName") & " ON AMT"
            dtres.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " RATE"
            dtres.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " TAX AMT"
            dtres.Columns.Add(New DataColumn(asColName))

            alStructRate.Add(drStru("StructureName"))
            alColRate.Add(dtres.Columns.Count - 3)
        Next
        '================================
        Dim asInvTypeSale = ""

        ' Same mode and status rules as for sales, applied to PURCHASE.
        If asInvType = "New" Then
            asInvTypeSale = " and iif(purchase.invmode IS null,'A',purchase.INVMODE)='A' "
        ElseIf asInvType = "Modified" Then
            asInvTypeSale = " and purchase.INVMODE='M' "
        ElseIf asInvType = "All" Then

        End If
        If asStatus.ToUpper = "PENDING" Then
            asInvTypeSale = asInvTypeSale + " AND IIF(PURCHASE.GSTUPLOADED IS NULL,0,PURCHASE.GSTUPLOADED)=0 AND IIF(PURCHASE.GSTRESPONSE IS NULL,'',PURCHASE.GSTRESPONSE)='' "
        ElseIf asStatus.ToUpper = "SENT" Then
            asInvTypeSale = asInvTypeSale + " AND IIF(PURCHASE.GSTUPLOADED IS NULL,0,PURCHASE.GSTUPLOADED)=1 AND IIF(PURCHASE.GSTRESPONSE IS NULL,'',PURCHASE.GSTRESPONSE)<>'' "
        End If
        lblStruct.Text = asKey

        dtSaveReturn = dtres.Clone

        Dim dtFrom As Date = dtp1.Value
        Dim dtTo As Date = dtp2.Value

        Dim dtPur As New DataTable
        Dim dtDebit As New DataTable


        ' Filters on sdate, the entry date, while ITCOpening filters purchases on invdate.
        ' Ordering by party, sdate, AutoInc and product position keeps each entry's lines adjacent
        ' for the party-plus-SNO key, and fixes the order in which the running credit builds up.
        asQry = "SELECT party.pname, party.bstno, " &
                "IIF(IIF(PARTY.BSTNO IS NULL,'',PARTY.BSTNO)='','B2C','B2B') AS PARTYTYPE, " &
                " purchase.sno, purchase.sdate, " &
                " purchase.invno, purchase.invdate, purchase.gross, statemaster.statecode, " &
                "purchasedetail.productPos AS SerialNo,  'A' AS status, product.producttype, product.pname AS productname, product.pno1, purchasedetail.batchno, " &
                "product.ProdPack AS HSN,  0 AS TaxableValue,0 as igstrate, 0 as igstamt, 0 as sgstrate, 0 as sgstamt, 0 as cgstrate, 0 as gstamt, " &
                "purchasedetail.taxper,purchasedetail.qtybilled,purchasedetail.purchaserate,purchasedetail.mrp,  " &
                "purchasedetail.qtyfree,purchasedetail.discountper  " &
                "FROM (((purchase LEFT JOIN party ON purchase.pcode = party.pcode) INNER JOIN purchasedetail ON purchase.sno= purchasedetail.sno)  " &
                "LEFT JOIN statemaster ON party.statecode = statemaster.statecode) LEFT JOIN product ON purchasedetail.pno1 = product.pno1  " &
                "where purchase.sdate between #" & Format(dtFrom, "MM\/dd\/yyyy") & "# and #" & Format(dtTo, "MM\/dd\/yyyy") & "# " &
                "" & asInvTypeSale & " order by party.pname, purchase.sdate, purchase.AutoInc, purchasedetail.productpos"

        dtPur = pmsFillTable(asQry, lc_Connection)

        Dim lnRowIndex As Integer = 0
        tspBar.Minimum = 0
        tspBar.Maximum = dtPur.Rows.Count

        Dim lnTmpRow As Integer = 0
        Dim lnR As Integer = 0
        Dim asTmp As String = ""

        Dim lnTmpAmount As Integer = 0
        Dim lnTmpTaxAmount As Double = 0
        tspBar.Minimum = 0
        tspBar.Maximum = dtPur.Rows.Count
        Dim lnStI As Integer = 1
        'purchase
        Dim itcCnt As Integer = 0
        For Each drPur As DataRow In dtPur.Rows

            tspBar.Value = lnStI
            tsStatus.Text = "Prepairing GSTR-2 (PURCHASE): " & lnStI.ToString & " of " & dtPur.Rows.Count.ToString & " [" & Format(((lnStI * 100) / dtPur.Rows.Count), "##0") & "%] completed..."
            lnStI += 1
            Application.DoEvents()

            Dim asKey1 = ""
            asKey1 = drPur("pname") + drPur("SNO").ToString

            lnRowIndex = lnRowIndex + 1
            lnR = lnR + 1

            Dim drDummy As DataRow
            drDummy = dtSaveReturn.NewRow
            dtSaveReturn.Rows.Add(drDummy)

            Dim dr As DataRow
            ' Header fields 0 to 10 go only on the first line of each entry, as in the sale table.
            If asTmp = "" Or asTmp <> asKey1 Then
                dr = dtres.NewRow
                dtres.Rows.Add(dr)
                lnTmpRow = dtres.Rows.Count - 1
                dr(0) = drPur("pname")
                dr(1) = drPur("bstno")
                dr(2) = drPur("PARTYTYPE")
                ' CHKSUM is left empty.
                dr(3) = ""
                dr(4) = drPur("SNO")
                dr(5) = Format(drPur("Sdate"), "dd/MM/yyyy")
                dr(6) = drPur("invno")
                dr(7) = Format(drPur("invdate"), "dd/MM/yyyy")
                dr(8) = Format(drPur("gross"), "########0.00")
                dr(9) = drPur("statecode")
                dr(10) = 0 'REVERSE CHARGE
                asTmp = asKey1
                lnR = 1
            End If

            If lnR > 1 Then
                dr = dtres.NewRow
                dtres.Rows.Add(dr)
            End If

            '*****ITEMS WISE TAX
            dr(11) = drPur("SerialNo")
            dr(12) = drPur("status")
            dr(13) = drPur("producttype")
            dr(14) = drPur("hsn")


            '*****TAX TAX**************************
            Dim arPer As New ArrayList
            Dim arAmount As New ArrayList
            Dim arOnAmount As New ArrayList
            Dim arOnNewAmount As New ArrayList
            For lnrw As Integer = 0 To dtStru1.Rows.Count - 1
                arPer.Add(dtStru1.Rows(lnrw)("structurename"))
                arAmount.Add(0.0)
                arOnAmount.Add(0.0)
                arOnNewAmount.Add(0.0)
            Next

            'IN TAXED RATES
            Dim dTotalTaxable As Double = 0
            dTotalTaxable = 0
            Dim asBreakups As String = ""

            lnTmpTaxAmount = 0

            Dim lc_TaxAmount As Double
            ' Purchases pass qtybilled, purchaserate and qtyfree, with 0 as the tenth argument.
            lc_TaxAmount = pmsCalTaxAmt(lc_Connection, drPur("taxper"), drPur("qtybilled"), drPur("purchaserate"),
                                            drPur("mrp"), drPur("qtyfree"),
                                            drPur("discountper"), 0, 0, 0, dTotalTaxable, asBreakups, dtTP, dtTS, "PMS", 0, Nothing)

            If asBreakups <> "" Then
                Dim asDetails() As String = Split(asBreakups, "|PMS|")
                For declres As Integer = 0 To asDetails.Length - 1
                    Dim asNew1() As String = Split(asDetails(declres), ";")
                    For lnT1 As Integer = 0 To arPer.Count - 1
                        If asNew1(4) = arPer(lnT1) Then
                            If lnTmpTaxAmount = 0 Then lnTmpTaxAmount = asNew1(0)
                            arAmount(lnT1) = arAmount(lnT1) + asNew1(0)
                            arOnAmount(lnT1) = asNew1(1)
                            arOnNewAmount(lnT1) = arOnNewAmount(lnT1) + asNew1(2)
                        End If
                    Next
                Next
            End If


            dr(15) = Format(lnTmpTaxAmount, "#######0.00##")
            '*******************

            For loopIndex As Integer = 0 To arPer.Count - 1
                ' Triples are found through alStructRate and alColRate, the block after '_2_';
                ' unlike the sale grid, every cell is written, zeros included, as 0.00-style text
                ' except the raw rate.
                Dim asKeyIndex As Integer = alStructRate.BinarySearch(arPer(loopIndex))
                Dim lnColIndex As Integer = alColRate(asKeyIndex)
                dr(lnColIndex) = Format(arAmount(loopIndex), "#######0.00")
                dr(lnColIndex + 1) = arOnAmount(loopIndex)
                dr(lnColIndex + 2) = Format(arOnNewAmount(loopIndex), "#######0.00")

                drDummy(lnColIndex) = Format(arAmount(loopIndex), "#######0.00")
                drDummy(lnColIndex + 1) = arOnAmount(loopIndex)
                drDummy(lnColIndex + 2) = Format(arOnNewAmount(loopIndex), "#######0.00")
            Next


            ' itcStruct and arPer are both filled from dtStru1 in the same row order, so itcLoop
            ' picks arOnNewAmount for the same structure.
            For itcLoop As Integer = 0 To itcStruct.Count - 1
                Dim asKeyIndex As Integer = alStruct.BinarySearch(itcStruct(itcLoop))
                Dim lnColumn1 As Integer = alCol(asKeyIndex)

                ' itcCnt counts purchase lines, not entries, so only the very first line of the
                ' table takes this branch.
                If itcCnt = 0 Then
                    dr(lnColumn1) = Format(Val(itcAmount(itcLoop)), "#######0.00")
                    dr(lnColumn1 + 1) = Format(Val(arOnNewAmount(itcLoop)), "#######0.00") 'CURRENT MONTH ITC 
                    drDummy(lnColumn1) = Format(Val(itcAmount(itcLoop)), "#######0.00")
                    drDummy(lnColumn1 + 1) = Format(Val(arOnNewAmount(itcLoop)), "#######0.00") 'CURRENT MONTH ITC 

                Else
                    Dim dblLasi As Double = 0
                    Dim dblCurrents As Double = 0

                    'ITC OPENING + CURRENT MONTH ITC
                    dblLasi = Val(arOnNewAmount(itcLoop)) + dtres.Rows(dtres.Rows.Count - 2).Item(lnColumn1 + 1)
                    dr(lnColumn1 + 1) = Format(dblLasi, "#######0.00")
                    dr(lnColumn1) = Format(Val(itcAmount(itcLoop)) + dblLasi, "#######0.00")

                    drDummy(lnColumn1 + 1) = Format(dblLasi, "#######0.00")
                    drDummy(lnColumn1) = Format(Val(itcAmount(itcLoop)) + dblLasi, "#######0.00")
                End If
            Next
            itcCnt += 1
        Next
        Dg.DataSource = Nothing
        ' dsGstr2 gets a copy named PUR, so later changes to the grid's table do not reach it.
        Dg.DataSource = dtres
        If dsGstr2.Tables.Contains("PUR") Then
            dsGstr2.Tables.Remove("PUR")
        End If
        dtres.TableName = "PUR"
        dsGstr2.Tables.Add(dtres.Copy)

        Dg.Columns(0).Visible = False

        Dg.Columns(1).Width = 50
        Dg.Columns(1).Visible = False
        Dg.Columns(2).Width = 150
        Dg.Columns(3).Width = 100
        Dg.Columns(4).Width = 70
        Dg.Columns(5).Width = 150
        Dg.Columns(6).Width = 80
        Dg.Columns(7).Width = 80

        Dg.Columns(8).Width = 50

        Dg.Columns(9).Width = 80
        Dg.Columns(10).Width = 80
        Dg.Columns(11).Width = 50
        Dg.Columns(12).Width = 60
        Dg.Columns(13).Width = 120
        Dg.Columns(14).Width = 80

        ' With 17 fixed columns, index 18 here is the first structure's monthly ITC column.
        Dg.Columns(18).Visible = False

        Dg.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Dg.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        For Iu As Integer = 17 To Dg.Columns.Count - 1
            Dg.Columns(Iu).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        Dg.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' Hides the first structure's monthly ITC column, already hidden as index 18, and its RATE
        ' column.
        Dg.Columns(CInt(alCol(0)) + 1).Visible = False
        Dg.Columns(CInt(alColRate(0)) + 1).Visible = False


        '*************DEBIT NOTE CODE
        Dim dtDebitNote As New DataTable("DEBIT")
        dtDebitNote.TableName = "DEBIT"
        ' The table created above is replaced by cdn1's return value, the full-row debit table
        ' cloned from an unnamed table, so the DEBIT name set above does not carry over.
        dtDebitNote = cdn1(lc_Connection, asInvType, asStatus, txITCDt, dtTP, dtTS)
        If dsGstr2.Tables.Contains("DEBIT") Then
            dsGstr2.Tables.Remove("DEBIT")
        End If
        dsGstr2.Tables.Add(dtDebitNote.Copy)

        ' The debit copy was added without the DEBIT name, so it is renamed here; index 1 holds
        ' because the set was emptied at the start and PUR was added first.
        dsGstr2.Tables(1).TableName = "DEBIT"

        pmsCloseConnection(lc_Connection)
    End Sub


    ''' <summary>
    ''' Builds the GSTR-2 debit-note table from debit lines that name an original invoice, shows the
    ''' grouped version in dg1 and returns the full-row version for dsGstr2. The layout follows the
    ''' purchase table, with two running ITC columns per structure, a separator and tax triples, but
    ''' with 15 fixed columns. Its running credit starts again from the opening amounts instead of
    ''' continuing from the purchases.
    ''' </summary>
    Private Function cdn1(asCon As OleDbConnection, asInvType As String, asStatus As String, ByVal txITCDt As DataTable,
                    ByVal dtTaxPlan As DataTable, ByVal dtTaxStructure As DataTable) As DataTable

        tsStatus.Text = "Prepairing ITC Opening..."
        Application.DoEvents()

        Dim asQry As String = ""

        'Get Tax Structure List
        Dim dtStru1 As New DataTable
        asQry = ""
        asQry = "select distinct structurename from taxplanstructure "
        dtStru1 = pmsFillTable(asQry, asCon)
        ' Opening amounts are summed again from the txITCDt passed in, by the same name matching
        ' as in asPrepairGSTR2.
        Dim itcStruct As New ArrayList
        Dim itcAmount As New ArrayList

        For lnStr As Integer = 0 To dtStru1.Rows.Count - 1
            itcStruct.Add(dtStru1.Rows(lnStr)("structurename"))
            itcAmount.Add(0.0)
        Next

        If txITCDt.Rows.Count > 0 Then
            For itcStrCnt As Integer = 0 To itcStruct.Count - 1
                For itcRowCnt As Integer = 0 To txITCDt.Rows.Count - 1
                    If itcStruct(itcStrCnt) = txITCDt.Rows(itcRowCnt).Item("STRUCTURENAME") Then
                        itcAmount(itcStrCnt) = Val(itcAmount(itcStrCnt)) + Val(txITCDt.Rows(itcRowCnt).Item("AMOUNT"))
                    End If
                Next
            Next
        End If

        'end of itc opening code


        Dim dtres As New DataTable
        Dim dtSaveReturn As New DataTable("gstr1", "gst1")

        ' Fifteen fixed columns, 0 to 14, so the ITC columns start at 15.
        dtres.Columns.Add(New DataColumn("SUPPLIER NAME"))      '0
        dtres.Columns.Add(New DataColumn("CGTIN"))              '1
        dtres.Columns.Add(New DataColumn("TYPE"))               '2
        dtres.Columns.Add(New DataColumn("CNAME"))              '3
        dtres.Columns.Add(New DataColumn("INV TYPE"))           '4
        dtres.Columns.Add(New DataColumn("CHKSUM"))             '5

        dtres.Columns.Add(New DataColumn("NOTE TYPE"))      '6
        dtres.Columns.Add(New DataColumn("SNO"))            '7
        dtres.Columns.Add(New DataColumn("SDATE"))          '8
        dtres.Columns.Add(New DataColumn("INV NO"))         '9
        dtres.Columns.Add(New DataColumn("INV DATE"))       '10
        dtres.Columns.Add(New DataColumn("RSN"))            '11
        dtres.Columns.Add(New DataColumn("VALUE"))             '12
        dtres.Columns.Add(New DataColumn("TAX AMT"))    '13
        dtres.Columns.Add(New DataColumn("_1_"))        '14

        Dim dtStru As New DataTable

        Dim alStruct As New ArrayList
        Dim alCol As New ArrayList

        ' arColCred receives the structure names and alStructCred the first-column index of each
        ' triple; the lookup below searches arColCred and reads alStructCred.
        Dim alStructCred As New ArrayList
        Dim arColCred As New ArrayList

        asQry = "Select DISTINCT StructureName from taxplanstructure "

        dtStru = pmsFillTable(asQry, asCon)

        Dim asKey As String = ""
        For Each drStru As DataRow In dtStru.Rows
            Dim asColName As String = ""
            asColName = drStru("StructureName") & " ITC (Total Tax Available)"
            dtres.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " (Total ITC available This Month)"
            dtres.Columns.Add(New DataColumn(asColName))

            alStruct.Add(drStru("StructureName"))
            alCol.Add(dtres.Columns.Count - 2)
        Next
        dtres.Columns.Add(New DataColumn("_2_"))

        For Each drStru As DataRow In dtStru.Rows
            Dim asColName As String = ""
            asColName = drStru("StructureName") & " ON AMT"
            dtres.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " RATE"
            dtres.Columns.Add(New DataColumn(asColName))

            asColName = drStru("StructureName") & " TAX AMT"
            dtres.Columns.Add(New DataColumn(asColName))

            arColCred.Add(drStru("StructureName"))
            alStructCred.Add(dtres.Columns.Count - 3)
        Next

        Dim asInvTypeSale = ""

        ' For debit notes a null INVMODE reads as 'N' and 'New' keeps 'N', where sales, credits
        ' and purchases use 'A'; the query returns the same IIF as flag.
        If asInvType = "New" Then
            asInvTypeSale = " and iif(DEBIT.invmode is null,'N',DEBIT.INVMODE)='N' "
        ElseIf asInvType = "Modified" Then
            asInvTypeSale = " and DEBIT.INVMODE='M' "
        End If

        If asStatus.ToUpper = "PENDING" Then
            asInvTypeSale = asInvTypeSale + " AND IIF(DEBIT.GSTUPLOADED IS NULL,0,DEBIT.GSTUPLOADED)=0 AND IIF(DEBIT.GSTRESPONSE IS NULL,'',DEBIT.GSTRESPONSE)='' "
        ElseIf asStatus.ToUpper = "SENT" Then
            asInvTypeSale = asInvTypeSale + " AND IIF(DEBIT.GSTUPLOADED IS NULL,0,DEBIT.GSTUPLOADED)=1 AND IIF(DEBIT.GSTRESPONSE IS NULL,'',DEBIT.GSTRESPONSE)<>'' "
        End If
        lblStruct.Text = asKey

        dtSaveReturn = dtres.Clone

        Dim dtFrom As Date = dtp1.Value
        Dim dtTo As Date = dtp2.Value

        Dim dtDebit As New DataTable
        Dim dtCrtemp1 As New DataTable()

        ' Debit columns are aliased to SNO, SDATE, INVNO and INVDATE so the loop reads them by
        ' those names; detail status comes back as notetype and fills RSN.
        asQry = "SELECT party.pname, party.pcode, party.bstno,  IIF(IIF(PARTY.BSTNO IS NULL,'',PARTY.BSTNO)='','B2C','B2B') AS PARTYTYPE, " &
                "DEBIT.creditno AS SNO, DEBIT.creditdate AS SDATE , DEBITdetail.RetInvno AS INVNO, DEBITdetail.RetInvDate AS INVDATE, " &
                " DEBITdetail.rate1, DEBITdetail.rate2,DEBITdetail.mrp,DEBITdetail.discountper, DEBITdetail.quantity, " &
                "DEBITdetail.quantityfree, " &
                " DEBITdetail.taxamount, DEBITdetail.taxtype,iif(DEBIT.invmode is null,'N',DEBIT.INVMODE) AS flag,debitdetail.[status] as notetype,DEBITDETAIL.AMOUNT " &
                "FROM (DEBIT INNER JOIN DEBITdetail ON DEBIT.creditno = DEBITdetail.creditno) LEFT JOIN party ON DEBIT.pcode = party.pcode  " &
                "where DEBIT.creditdate between #" & Format(dtFrom, "MM\/dd\/yyyy") & "# and #" & Format(dtTo, "MM\/dd\/yyyy") & "#  and DEBITdetail.retinvno<>''" &
                    asInvTypeSale & " order by party.pname asc, DEBIT.creditdate asc, DEBIT.creditno asc"

        dtCrtemp1 = pmsFillTable(asQry, asCon)

        Dim lnRowIndex = 0
        tspBar.Minimum = 0
        tspBar.Maximum = dtCrtemp1.Rows.Count
        Dim lnTmpRow = 0
        Dim lnR = 0
        Dim asTmp = ""
        Dim lnTmpAmount As Integer = 0
        Dim lnTmpTaxAmount As Double = 0

        tspBar.Minimum = 0
        tspBar.Maximum = dtCrtemp1.Rows.Count
        Dim lnI = 1

        Dim itcCnt As Integer = 0

        '********************DEBIT NOTE***********************
        For Each drCredit As DataRow In dtCrtemp1.Rows
            tspBar.Value = lnI
            tsStatus.Text = "Prepairing GSTR-2 (DEBIT): " & lnI.ToString & " of " & dtCrtemp1.Rows.Count.ToString & " [" & Format(((lnI * 100) / dtCrtemp1.Rows.Count), "##0") & "%] completed..."
            lnI += 1
            Application.DoEvents()

            Dim asKey1 As String = ""
            asKey1 = drCredit("pname") + drCredit("SNO").ToString

            lnRowIndex = lnRowIndex + 1
            lnR = lnR + 1

            Dim drDummy As DataRow
            drDummy = dtSaveReturn.NewRow
            dtSaveReturn.Rows.Add(drDummy)


            Dim dr As DataRow
            If asTmp = "" Or asTmp <> asKey1 Then
                dr = dtres.NewRow
                dtres.Rows.Add(dr)
                lnTmpRow = dtres.Rows.Count - 1
                dr(0) = drCredit("pname")
                dr(1) = drCredit("bstno")
                dr(2) = drCredit("PARTYTYPE")
                dr(3) = ""
                ' CNAME carries the party name only for B2C parties; B2B rows leave it empty.
                If drCredit("PARTYTYPE") = "B2C" Then
                    dr(3) = drCredit("pname")
                End If


                ' INV TYPE and CHKSUM both take flag, the invoice mode with null read as 'N'.
                dr(4) = drCredit("flag")
                dr(5) = drCredit("flag")
                dr(6) = "D"
                dr(7) = drCredit("sno")
                dr(8) = Format(drCredit("Sdate"), "dd/MM/yyyy")
                asTmp = asKey1
                lnR = 1
            End If


            If lnR > 1 Then
                dr = dtres.NewRow
                dtres.Rows.Add(dr)
            End If
            ' Invoice, reason, value and tax amount go on every line's row, header row or not.
            dr(9) = drCredit("invno")
            dr(10) = Format(drCredit("invdate"), "dd/MM/yyyy")
            dr(11) = drCredit("notetype")

            dr(12) = Format(drCredit("AMOUNT"), "#######0.00")
            dr(13) = Format(drCredit("TAXAMOUNT"), "#######0.00")

            ' drDummy repeats every field, so the returned table has complete rows.
            drDummy(0) = drCredit("pname")
            drDummy(1) = drCredit("bstno")
            drDummy(2) = drCredit("PARTYTYPE")
            drDummy(3) = ""
            If drCredit("PARTYTYPE") = "B2C" Then
                drDummy(3) = drCredit("pname")
            End If

            drDummy(4) = drCredit("flag")
            drDummy(5) = drCredit("flag")
            drDummy(6) = "D"
            drDummy(7) = drCredit("sno")
            drDummy(8) = Format(drCredit("Sdate"), "dd/MM/yyyy")

            drDummy(9) = drCredit("invno")
            drDummy(10) = Format(drCredit("invdate"), "dd/MM/yyyy")
            drDummy(11) = drCredit("notetype")
            drDummy(12) = Format(drCredit("AMOUNT"), "#######0.00")
            drDummy(13) = Format(drCredit("TAXAMOUNT"), "#######0.00")

            Dim arPer As New ArrayList
            Dim arAmount As New ArrayList
            Dim arOnAmount As New ArrayList
            Dim arOnNewAmount As New ArrayList

            For lnrw As Integer = 0 To dtStru1.Rows.Count - 1
                arPer.Add(dtStru1.Rows(lnrw)("structurename"))
                arAmount.Add(0.0)
                arOnAmount.Add(0.0)
                arOnNewAmount.Add(0.0)
            Next
            'IN TAXED RATES
            Dim dTotalTaxable As Double = 0
            dTotalTaxable = 0
            Dim asBreakups As String = ""
            lnTmpTaxAmount = 0
            Dim lc_TaxAmount As Double
            ' Like credit notes, debit lines pass taxtype as the tax argument with rate1, and 0 as
            ' the tenth argument.
            lc_TaxAmount = pmsCalTaxAmt(asCon, drCredit("taxtype"), drCredit("quantity"), drCredit("rate1"),
                                               drCredit("mrp"), drCredit("quantityFREE"), drCredit("DISCOUNTPER"), 0, 0, 0, dTotalTaxable, asBreakups, dtTaxPlan, dtTaxStructure, "PMS", 0, Nothing)

            If asBreakups <> "" Then
                Dim asDetails() As String = Split(asBreakups, "|PMS|")
                For declres As Integer = 0 To asDetails.Length - 1
                    Dim asNew1() As String = Split(asDetails(declres), ";")
                    For lnT1 As Integer = 0 To arPer.Count - 1
                        If asNew1(4) = arPer(lnT1) Then
                            If lnTmpTaxAmount = 0 Then lnTmpTaxAmount = asNew1(0)
                            arAmount(lnT1) = arAmount(lnT1) + asNew1(0)
                            arOnAmount(lnT1) = asNew1(1)
                            arOnNewAmount(lnT1) = arOnNewAmount(lnT1) + asNew1(2)
                        End If
                    Next
                Next
            End If


            For loopIndex As Integer = 0 To arPer.Count - 1
                ' Every cell of a triple is written, zeros as 0.00, on both the grid row and the
                ' full-row copy.
                Dim asKeyIndex As Integer = arColCred.BinarySearch(arPer(loopIndex))

                Dim lnColIndexNew As Integer = alStructCred(asKeyIndex)

                dr(lnColIndexNew) = Format(arAmount(loopIndex), "#######0.00")
                dr(lnColIndexNew + 1) = arOnAmount(loopIndex)
                dr(lnColIndexNew + 2) = Format(arOnNewAmount(loopIndex), "#######0.00")

                drDummy(lnColIndexNew) = Format(arAmount(loopIndex), "#######0.00")
                drDummy(lnColIndexNew + 1) = arOnAmount(loopIndex)
                drDummy(lnColIndexNew + 2) = Format(arOnNewAmount(loopIndex), "#######0.00")
            Next

            'ITC OPENING
            For itcLoop As Integer = 0 To itcStruct.Count - 1
                Dim asKeyIndex As Integer = alStruct.BinarySearch(itcStruct(itcLoop))
                Dim lnColumn1 As Integer = alCol(asKeyIndex)
                ' itcCnt restarts at 0 in this function, so the first debit line shows the opening
                ' amounts again rather than continuing the purchase table's running total.
                If itcCnt = 0 Then
                    dr(lnColumn1) = Format(Val(itcAmount(itcLoop)), "#######0.00")
                    dr(lnColumn1 + 1) = Format(Val(arOnNewAmount(itcLoop)), "#######0.00") 'CURRENT MONTH ITC 
                    drDummy(lnColumn1) = Format(Val(itcAmount(itcLoop)), "#######0.00")
                    drDummy(lnColumn1 + 1) = Format(Val(arOnNewAmount(itcLoop)), "#######0.00") 'CURRENT MONTH ITC 
                Else

                    Dim dblLasi As Double = 0
                    Dim dblCurrents As Double = 0
                    Dim dblLast As Integer = dtres.Rows.Count - 2
                    'ITC OPENING + CURRENT MONTH ITC
                    dblLasi = Val(arOnNewAmount(itcLoop)) + Val(dtres.Rows(dblLast).Item(lnColumn1 + 1))
                    dblLast = dtres.Rows.Count - 1
                    dr(lnColumn1 + 1) = Format(dblLasi, "#######0.00")
                    dr(lnColumn1) = Format(Val(itcAmount(itcLoop)) + dblLasi, "#######0.00")

                    drDummy(lnColumn1 + 1) = Format(dblLasi, "#######0.00")
                    drDummy(lnColumn1) = Format(Val(itcAmount(itcLoop)) + dblLasi, "#######0.00")
                End If
            Next
            itcCnt += 1
        Next
        dg1.DataSource = Nothing

        dg1.Rows.Clear()
        dg1.DataSource = dtres


        dg1.Columns(0).Width = 175
        dg1.Columns(1).Width = 100
        dg1.Columns(2).Width = 50
        dg1.Columns(3).Width = 100
        dg1.Columns(4).Width = 50
        dg1.Columns(5).Width = 50
        dg1.Columns(6).Width = 50
        dg1.Columns(7).Width = 50
        dg1.Columns(8).Width = 75
        dg1.Columns(9).Width = 80
        dg1.Columns(10).Width = 80
        dg1.Columns(11).Width = 40
        dg1.Columns(12).Width = 75
        dg1.Columns(13).Width = 75
        dg1.Columns(14).Width = 80

        '************************************
        dg1.Columns(6).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dg1.Columns(7).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        'DEBIT
        For Iu As Integer = 12 To dg1.Columns.Count - 1
            dg1.Columns(Iu).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        dg1.Columns(10).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' alCol(0) - 1 is '_1_' at index 14 and alStructCred(0) - 1 is '_2_', so both separator
        ' columns are hidden.
        dg1.Columns(CInt(alCol(0)) - 1).Visible = False
        dg1.Columns(CInt(alStructCred(0)) - 1).Visible = False

        ' Returns the full-row table; dtres stays bound only to dg1.
        Return dtSaveReturn
    End Function


    ''' <summary>
    ''' Computes a net amount per structure-and-gsttype row of taxplanstructure from every purchase
    ''' and sale line dated before sdate: field 2 of each breakup segment is added for purchases and
    ''' subtracted for sales. No period, mode, status or party filter applies, so all earlier
    ''' history counts.
    ''' </summary>
    Private Function ITCOpening(ByVal sdate As Date, ByVal asCon As OleDbConnection, ByVal dtTaxPlan As DataTable, ByVal dtTaxStructure As DataTable) As DataTable
        Dim asQry As String = ""
        ' UNION merges fully identical rows before the loop, and the TP column keeps a purchase
        ' apart from a sale. Purchases pass zero for discountrs and disfornet; sales pass their
        ' own values.
        asQry = "select 'PUR' AS TP,a.invno,a.invdate,null as invtime,B.taxper as Tax,B.QTYBILLED as Qty,B.PURCHASErate as Rate,B.mrp, " &
            "B.QtyFree as FreeQty, B.discountper as Discount,0 as discountrs, 0 as disfornet,b.productpos  from purchase a inner join " &
            "purchasedetail b on a.sno=b.sno where a.invdate<#" & Format(sdate, "MM\/dd\/yyyy") & "# " &
            " union select 'SALE' AS TP,a.invno,a.invdate,a.invtime,B.taxper as Tax,B.quantity as Qty,B.rate ,B.mrp, " &
            "B.freequantity as FreeQty, B.discountper as Discount,B.discountrs,B.disfornet,b.productpos  from sale a inner join " &
            "saledetail b on a.invno=b.invno where a.invdate<#" & Format(sdate, "MM\/dd\/yyyy") & "#" &
            " order by invno,invdate,invtime, productpos"

        Dim dtStruct As New DataTable
        dtStruct = pmsFillTable("Select distinct StructureName,gsttype from taxplanstructure", asCon)
        ' The Amount column is added and set to 0 in every row, so the Val sums below start from
        ' zero.
        dtStruct.Columns.Add("Amount")
        For lnI1 As Integer = 0 To dtStruct.Rows.Count - 1
            dtStruct.Rows(lnI1)("Amount") = 0
        Next

        Dim dtt As New DataTable
        dtt = pmsFillTable(asQry, asCon)
        Dim tot As Double = 0
        For Each dr As DataRow In dtt.Rows
            Dim asTax As String = ""
            asTax = ""
            Dim total1 As Double = 0

            total1 = txcNum(dr("discountrs")) + txcNum(dr("disfornet"))

            pmsCalTaxAmt(asCon, dr("Tax"), dr("Qty"), dr("rate"),
                                        dr("mrp"), dr("FreeQty"),
                                        dr("Discount"), 0, 0, 0, total1, asTax, dtTaxPlan, dtTaxStructure, "PMS", 0, Nothing)
            If asTax <> "" Then
                If asTax <> "" Then
                    Dim asDetails1() As String = Split(asTax, "|PMS|")
                    For declres1 As Integer = 0 To asDetails1.Length - 1
                        Dim asNew11() As String = Split(asDetails1(declres1), ";")

                        ' Exit For stops at the first row with the segment's name, so when a name
                        ' has several gsttype rows only the first accumulates and the others stay
                        ' 0.
                        For lnTaxrow As Integer = 0 To dtStruct.Rows.Count - 1
                            If asNew11(4) = dtStruct.Rows(lnTaxrow)("StructureName") Then
                                ' Example: a purchase segment for P with field 2 of 6 and a sale
                                ' segment for P with field 2 of 4 leave P's Amount at 2.
                                If dr("tp") = "SALE" Then
                                    dtStruct.Rows(lnTaxrow)("Amount") = Val(dtStruct.Rows(lnTaxrow)("Amount")) - Val(asNew11(2))
                                Else
                                    dtStruct.Rows(lnTaxrow)("Amount") = Val(dtStruct.Rows(lnTaxrow)("Amount")) + Val(asNew11(2))
                                End If
                                Exit For
                            End If
                        Next
                    Next
                End If
            End If
        Next
        Return dtStruct
    End Function

    ''' <summary>
    ''' Runs one build: empty combos default to New, Pending and GSTR-1 and are written back, both
    ''' grids are cleared, the return type picks the builder, then column sorting is locked and the
    ''' elapsed seconds are reported. GSTR-3 and GSTR-4 build nothing.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        tsStatus.Text = ""
        Dim dtCalTime As Date = New Date
        dtCalTime = Now

        ' The builders call DoEvents, so these stay disabled until the build ends; otherwise a
        ' click could start another build or send or preview half-built tables.
        Button1.Enabled = False
        btnSend.Enabled = False
        btnPreview.Enabled = False
        btnReject.Enabled = False

        Dim asInvType As String = "" : Dim asStatus As String = "" : Dim asGSTType As String = ""
        asInvType = cmbInvType.Text
        If asInvType = "" Then
            asInvType = "New"
            cmbInvType.Text = asInvType
        End If

        asStatus = cmbStatus.Text
        If asStatus = "" Then
            asStatus = "Pending"
            cmbStatus.Text = asStatus
        End If

        asGSTType = cmbGSTType.Text
        If asGSTType = "" Then
            asGSTType = "GSTR-1"
            cmbGSTType.Text = asGSTType
        End If

        Dg.DataSource = Nothing
        Dg.Rows.Clear()

        dg1.DataSource = Nothing
        dg1.Rows.Clear()

        Application.DoEvents()

        If asGSTType = "GSTR-1" Then
            Label2.Text = "Sale"
            Label3.Text = "Credit Note"
            asPrepairGSTR1(asInvType, asStatus)
        ElseIf asGSTType = "GSTR-2" Then
            Label2.Text = "Purchase"
            Label3.Text = "Debit Note"
            asPrepairGSTR2(asInvType, asStatus)
        ElseIf asGSTType = "GSTR-3" Then

        ElseIf asGSTType = "GSTR-4" Then

        End If

        ' Item rows carry no party or invoice fields and the running ITC columns follow row order,
        ' so a sorted view would separate lines from their header row.
        For lnW As Integer = 0 To Dg.Columns.Count - 1
            Dg.Columns(lnW).SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        For lnW As Integer = 0 To dg1.Columns.Count - 1
            dg1.Columns(lnW).SortMode = DataGridViewColumnSortMode.NotSortable
        Next

        Dg.AllowUserToOrderColumns = False

        Button1.Enabled = True
        btnSend.Enabled = True
        btnPreview.Enabled = True
        btnReject.Enabled = True

        Dim dtCal As Date = New Date
        dtCal = Now

        ' Elapsed whole seconds are appended to the last status text the build left.
        tsStatus.Text = tsStatus.Text & "[Total Seconds: " & DateDiff(DateInterval.Second, dtCalTime, dtCal).ToString & "]"
    End Sub

    ''' <summary>
    ''' Fills the firm name and GSTIN from the first company row when pmsRegNo is set, otherwise
    ''' writes demo values, then selects gross mode 1 and computes txtGross.
    ''' </summary>
    Private Sub asFrmGST_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = My.Resources.dst
        Label9.Text = "Current Year"
        Dim lc_Connection As New OleDbConnection
        Dim dtC As New DataTable

        ToolStripMenuItem1.Checked = True
        pmsOpenConnection(lc_Connection)
        If pmsRegNo <> "" Then
            dtC = pmsFillTable("select * from company", lc_Connection)
            If dtC.Rows.Count > 0 Then
                txtFirmName.Text = dtC.Rows(0)("name")
                ' A null bstno gives an empty GSTIN text instead of DBNull.
                txtGSTIN.Text = IIf(IsDBNull(dtC.Rows(0)("bstno")), "", dtC.Rows(0)("bstno"))
            End If
        Else
            txtFirmName.Text = "DEMO COMPANY "
            txtGSTIN.Text = "123456789000"
        End If

        ' lblGrossType holds the gross mode that asShowGross reads with Val; menu item 1 is
        ' checked above to match.
        lblGrossType.Text = 1 'CURRENT
        asShowGross()

        pmsCloseConnection(lc_Connection)
    End Sub

    Private Sub Button4_MouseClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            ContextMenuStrip1.Show(sender, e.Location)
        End If
    End Sub

    ''' <summary>
    ''' Opens the gross-mode menu at the point where the picture was clicked.
    ''' </summary>
    Private Sub PictureBox1_MouseClick(sender As Object, e As MouseEventArgs) Handles PictureBox1.MouseClick
        If e.Button = MouseButtons.Left Then
            ContextMenuStrip1.Show(sender, e.Location.X, e.Location.Y)
        End If
    End Sub
    ''' <summary>
    ''' Sets txtGross from the mode in lblGrossType: 1 sum of sale gross, 2 sale gross minus credit
    ''' gross, 3 sale gross minus product-wise discount; any other mode leaves 0.00. With rbCY
    ''' checked, the current database is summed up to today. Otherwise the database file named by
    ''' the highest companyno in companylist is opened and summed with no date limit, and a missing
    ''' file or empty list also gives 0.00.
    ''' </summary>
    Private Sub asShowGross()
        Dim asQry As String = ""
        Dim lc_Connection As New OleDbConnection
        pmsOpenConnection(lc_Connection)
        Dim lnGross As Double = 0

        Dim lnSelected As Integer = 0
        If rbCY.Checked = True Then
            lnSelected = 0
        Else
            lnSelected = 1
        End If

        If lnSelected = 1 Then
            Dim lc_cs As String = ""
            Dim lc_dt As New DataTable
            asQry = "Select * from companylist order by companyno desc"
            lc_dt = pmsFillTable(asQry, lc_Connection)
            pmsCloseConnection(lc_Connection)

            Dim asSelectedYear As String = ""
            If lc_dt.Rows.Count > 0 Then
                ' companylist is read highest companyno first, so row 0 names the file used as the
                ' other year's database; lc_Connection was already closed above.
                asSelectedYear = lc_dt.Rows(0)("datafile")
                lc_cs = pmsConnectionString

                ' DataSource still returns the path after the connection is closed. The datafile
                ' value and .mdb follow the folder path and a separator.
                Dim lc_mainDBPath As String = lc_Connection.DataSource
                Dim lc_di As DirectoryInfo = New DirectoryInfo(lc_mainDBPath)
                Dim asRefDBPath As String = ""
                asRefDBPath = lc_di.Parent.FullName & Path.DirectorySeparatorChar
                asRefDBPath = asRefDBPath & asSelectedYear & ".mdb"

                If File.Exists(asRefDBPath) Then
                    'Change the connection string here
                    lc_cs = pmsConnectionString
                    ' The other year's connection string is the main one with the file path
                    ' swapped, so every other setting stays the same; if the path does not appear
                    ' verbatim, Replace changes nothing.
                    lc_cs = lc_cs.Replace(lc_mainDBPath, asRefDBPath)

                    Dim lc_selectConnection As New OleDbConnection
                    lc_selectConnection.ConnectionString = lc_cs
                    lc_selectConnection.Open()

                    Dim dtGrossPrevious As New DataTable
                    If Val(lblGrossType.Text) = 1 Then 'SALE GROSS
                        asQry = "select sum(gross) as tot from sale"
                        dtGrossPrevious = pmsFillTable(asQry, lc_selectConnection)
                        pmsCloseConnection(lc_selectConnection)
                        If dtGrossPrevious.Rows.Count > 0 Then
                            lnGross = txcNum(dtGrossPrevious.Rows(0)("tot"))
                        End If
                    ElseIf Val(lblGrossType.Text) = 2 Then 'SALE GROSS - CREDIT NOTE GROSS
                        ' The two single-row selects are tagged 1 and 2: tp 1 is added and tp 2
                        ' subtracted. Example: sales of 1000 and credits of 150 give 850.00.
                        asQry = "select 1 as tp, sum(gross) as tot from sale union select 2 as tp, sum(gross) as tot from credit"
                        dtGrossPrevious = pmsFillTable(asQry, lc_selectConnection)
                        pmsCloseConnection(lc_selectConnection)
                        For lnR As Integer = 0 To dtGrossPrevious.Rows.Count - 1
                            If dtGrossPrevious.Rows(lnR)("tp") = 1 Then
                                lnGross = lnGross + txcNum(dtGrossPrevious.Rows(lnR)("tot"))
                            Else
                                lnGross = lnGross - txcNum(dtGrossPrevious.Rows(lnR)("tot"))
                            End If
                        Next
                    ElseIf Val(lblGrossType.Text) = 3 Then 'SALE GROSS - SALEDISCOUNT
                        asQry = "select sum(gross)-sum(prodwisediscount) as tot from sale"
                        dtGrossPrevious = pmsFillTable(asQry, lc_selectConnection)
                        pmsCloseConnection(lc_selectConnection)
                        If dtGrossPrevious.Rows.Count > 0 Then
                            lnGross = txcNum(dtGrossPrevious.Rows(0)("tot"))
                        End If
                    End If
                End If
            End If
        ElseIf lnSelected = 0 Then
            ' Today's date goes in as a month-first literal without time, so sales dated today
            ' count.
            Dim asToday As Date = Today.Date()
            Dim dtGrossPrevious As New DataTable
            If Val(lblGrossType.Text) = 1 Then 'SALE GROSS
                asQry = "select sum(gross) as tot from sale where invdate<=#" & Format(asToday, "MM\/dd\/yyyy") & "#"
                dtGrossPrevious = pmsFillTable(asQry, lc_Connection)
                pmsCloseConnection(lc_Connection)
                If dtGrossPrevious.Rows.Count > 0 Then
                    lnGross = txcNum(dtGrossPrevious.Rows(0)("tot"))
                End If
            ElseIf Val(lblGrossType.Text) = 2 Then 'SALE GROSS - CREDIT NOTE GROSS
                asQry = "select 1 as tp, sum(gross) as tot from sale  where invdate<=#" & Format(asToday, "MM\/dd\/yyyy") & "# union select 2 as tp, sum(gross) as tot from credit  where creditdate<=#" & Format(asToday, "MM\/dd\/yyyy") & "#"
                dtGrossPrevious = pmsFillTable(asQry, lc_Connection)
                pmsCloseConnection(lc_Connection)
                For lnR As Integer = 0 To dtGrossPrevious.Rows.Count - 1
                    If dtGrossPrevious.Rows(lnR)("tp") = 1 Then
                        lnGross = lnGross + txcNum(dtGrossPrevious.Rows(lnR)("tot"))
                    Else
                        lnGross = lnGross - txcNum(dtGrossPrevious.Rows(lnR)("tot"))
                    End If
                Next
            ElseIf Val(lblGrossType.Text) = 3 Then 'SALE GROSS - SALEDISCOUNT
                asQry = "select sum(gross)-sum(prodwisediscount) as tot from sale  where invdate<=#" & Format(asToday, "MM\/dd\/yyyy") & "#"
                dtGrossPrevious = pmsFillTable(asQry, lc_Connection)
                pmsCloseConnection(lc_Connection)
                If dtGrossPrevious.Rows.Count > 0 Then
                    lnGross = txcNum(dtGrossPrevious.Rows(0)("tot"))
                End If
            End If
        End If
        ' Two decimals; asPrepairGSTR1 parses this text back and btnSend_Click sends it as it
        ' stands.
        txtGross.Text = Format(lnGross, "########0.00")
    End Sub

    Private Sub ContextMenuStrip1_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening

    End Sub

    ''' <summary>
    ''' The four items act as a radio group: the clicked one is checked, the rest cleared, its mode
    ''' stored and the total recomputed.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem1.Click
        ToolStripMenuItem1.Checked = True
        ToolStripMenuItem2.Checked = False
        ToolStripMenuItem3.Checked = False
        ToolStripMenuItem4.Checked = False
        lblGrossType.Text = 1
        asShowGross()
    End Sub

    Private Sub ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem2.Click
        ToolStripMenuItem1.Checked = False
        ToolStripMenuItem2.Checked = True
        ToolStripMenuItem3.Checked = False
        ToolStripMenuItem4.Checked = False
        lblGrossType.Text = 2
        asShowGross()
    End Sub

    Private Sub ToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem3.Click
        ToolStripMenuItem1.Checked = False
        ToolStripMenuItem2.Checked = False
        ToolStripMenuItem3.Checked = True
        ToolStripMenuItem4.Checked = False
        lblGrossType.Text = 3
        asShowGross()
    End Sub

    Private Sub ToolStripMenuItem4_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem4.Click
        ToolStripMenuItem1.Checked = False
        ToolStripMenuItem2.Checked = False
        ToolStripMenuItem3.Checked = False
        ToolStripMenuItem4.Checked = True
        ' Mode 4 matches no branch in asShowGross, so the total shows 0.00.
        lblGrossType.Text = 4
        asShowGross()
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles btnReject.Click
        Me.Close()
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbGSTType.SelectedIndexChanged
    End Sub

    Private Sub btnStop_Click(sender As Object, e As EventArgs)
        lblSt.Text = "1"
    End Sub

    ''' <summary>
    ''' Switching year changes only the label and the total; grids already built are not rebuilt.
    ''' </summary>
    Private Sub rbCY_Click(sender As Object, e As EventArgs) Handles rbCY.Click
        Label9.Text = "Current Year"
        asShowGross()
    End Sub

    Private Sub rbPY_Click(sender As Object, e As EventArgs) Handles rbPY.Click
        Label9.Text = "Previous Year"
        asShowGross()
    End Sub

    Private Sub Label4_Click(sender As Object, e As EventArgs) Handles Label4.Click

    End Sub

    ''' <summary>
    ''' Opens the report for the chosen return type in a modal viewer. GSTR-2, GSTR-3 and GSTR-8
    ''' reports get only the company table, while GSTR-1 gets crDs tables bound by index to the main
    ''' report and five subreports. Any exception, such as a missing report file or crDs still
    ''' Nothing before a GSTR-1 build, is caught and dropped, so nothing is shown.
    ''' </summary>
    Private Sub btnPreview_Click(sender As Object, e As EventArgs) Handles btnPreview.Click
        Try
            Dim clM1 As New ReportDocument
            Dim frm As New pmsReportViewer

            If cmbGSTType.Text = "GSTR-2" Then
                clM1.FileName = Application.StartupPath & "\GSTR-2.rpt"
            ElseIf cmbGSTType.Text = "GSTR-3" Then
                clM1.FileName = Application.StartupPath & "\GSTR-3.rpt"
            ElseIf cmbGSTType.Text = "GSTR-8" Then
                clM1.FileName = Application.StartupPath & "\GSTR-8.rpt"
            End If

            ' Every type other than GSTR-1 takes this branch, including text for which no report
            ' file was set above.
            If cmbGSTType.Text <> "GSTR-1" Then

                Dim dc As New OleDbConnection
                dc.ConnectionString = pmsConnectionString
                dc.Open()

                Dim da As New OleDbDataAdapter("select * from company", dc)

                Dim dtc As New DataTable
                Dim dsC As New DataSet
                da.Fill(dtc)

                dsC.Tables.Add(dtc)

                ' Only the company table is bound for these report types.
                clM1.Database.Tables(0).SetDataSource(dsC.Tables(0))

                clM1.Refresh()
                clM1.VerifyDatabase()

                With frm
                    .CrystalReportViewer1.DisplayGroupTree = False
                    .CrystalReportViewer1.ReportSource = clM1
                    .CrystalReportViewer1.Zoom(75)
                    .ShowDialog()
                End With

                Exit Sub
            End If

            ' Mapping: main tables 0 to 2 take crDs 0 (CSTIN rows), 1 (company) and 2 (header
            ' row); SREPORT1 takes 3 (invoices above 250000), SREPORT2 and SREPORT4 take 0,
            ' SREPORT3 takes 4 (credit notes), and SREPORT5 takes 2.
            If cmbGSTType.Text = "GSTR-1" Then
                clM1.FileName = Application.StartupPath & "\Gstr1.rpt"
                clM1.Database.Tables(0).SetDataSource(crDs.Tables(0))
                clM1.Database.Tables(1).SetDataSource(crDs.Tables(1))
                clM1.Database.Tables(2).SetDataSource(crDs.Tables(2))

                Dim subRepl1 As New ReportDocument
                subRepl1 = clM1.OpenSubreport("SREPORT1")
                subRepl1.Database.Tables(0).SetDataSource(crDs.Tables(3))

                Dim subRep2 As New ReportDocument
                subRep2 = clM1.OpenSubreport("SREPORT2")
                subRep2.Database.Tables(0).SetDataSource(crDs.Tables(0))

                Dim subRep3 As New ReportDocument
                subRep3 = clM1.OpenSubreport("SREPORT3")
                subRep3.Database.Tables(0).SetDataSource(crDs.Tables(4))

                Dim subRep4 As New ReportDocument
                subRep4 = clM1.OpenSubreport("SREPORT4")
                subRep4.Database.Tables(0).SetDataSource(crDs.Tables(0))

                Dim subRep5 As New ReportDocument
                subRep5 = clM1.OpenSubreport("SREPORT5")
                subRep5.Database.Tables(0).SetDataSource(crDs.Tables(2))

                clM1.Refresh()
                clM1.VerifyDatabase()

                With frm
                    .CrystalReportViewer1.DisplayGroupTree = False
                    .CrystalReportViewer1.ReportSource = clM1
                    .CrystalReportViewer1.Zoom(75)
                    .ShowDialog()
                End With


            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub rbPY_CheckedChanged(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' This sends whatever the last Show built. Changing the combo or dates afterwards does not
    ''' rebuild the datasets. The period sent is the start date's month (written as MMyyyy).
    ''' </summary>
    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        ' GSTR-1 sends the grouped grid tables in dsSale and dsCredit, not the full-row copies in
        ' crDs; GSTR-2 sends dsGstr2 with PUR and DEBIT. Both pass the GSTIN text, the start date
        ' and the gross text.
        Dim gstFileUpload As New dorlelioClsGSTFileUpload
        If cmbGSTType.Text = "GSTR-1" Then
            gstFileUpload.dmSaveGSTR_1_Data(txtGSTIN.Text, dtp1.Value, txtGross.Text, dsSale, dsCredit)
        ElseIf cmbGSTType.Text = "GSTR-2" Then
            gstFileUpload.dmSaveGSTR_2_Data(txtGSTIN.Text, dtp1.Value, txtGross.Text, dsGstr2)
        ElseIf cmbGSTType.Text = "GSTR-3" Then
            Exit Sub
        ElseIf cmbGSTType.Text = "GSTR-8" Then

        End If

    End Sub
End Class
