' Produces the CDNR detail of a GST return from credit notes held in an OleDb database, and can
' lay it out as a sheet-like table with totals. MR_CDNRCOLUMN1 gives a DataTable thirteen generic
' columns. MR_CDNRCOLUMN2 fills its first three rows with summary labels, a blank totals row and
' column headings. MR_CDNRGSTREPORT queries the notes, stores the result in gsthsn as "CDNR
' DETAIL" and, when pflag is True, copies it below those rows and writes the totals into row 1.
' Every routine runs under On Error Resume Next, so a failing statement is skipped rather than
' ending the routine.
Imports System
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Builds the report query at run time from the tax ledger accounts: each account contributes a
    ''' tax column and a taxable-base column, and these are summed into CGST, SGST, IGST, cess and
    ''' taxable-value expressions. The query returns one row per note and tax rate.
    ''' </summary>
    Private Sub MR_CDNRGSTREPORT(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal pflag As Boolean = False)
        On Error Resume Next
        Dim dtGstHsn As New DataTable : Dim dtGstHsnSummary As New DataTable
        Dim dtGstb2cs As New DataTable : Dim dtTaxStructureErr As New DataTable
        Dim drCDNR As DataRow
        Dim recipientcnt, notecnt As Integer
        Dim sqlstring As String
        Dim dtTaxStructure As New DataTable
        Dim dtMaster As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        Dim CGST, SGST, IGST, cess, taxtypecollect, VALUECOLUMNSUM, AmountColumnName, ValueColumnName, accountar, CGSTCASE, SGSTCASE, IGSTCASE, CESSCASE As String
        Dim i As Integer = 0
        Dim productid, cgstcntrecd, sgstcntrecd As Long
        Dim CGSTCASESUM, SGSTCASESUM, IGSTCASESUM, CESSCASESUM As String
        Dim dtDistinct As New DataTable
        Dim namr As Double = 0
        Dim namt As Double = 0
        Dim ntax As Double = 0
        Dim ngross As Double = 0
        Dim ntottax As Double = 0
        Dim ntotgross As Double = 0
        Dim ncessamt As Double = 0
        dtTaxStructure = pmsFillTable("Select * from taxplan", asCon)
        dtMaster = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)
        Dim qryrate() As DataRow
        Dim sqlstring1 As String = ""
        ' The dates passed in are replaced here by JK_ModCommonForAll.P_Dt1 and P_Dt2, so those
        ' globals set the report period.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)
        Dim pa As Object = 0
        Dim pb As Object = 0
        Dim dtCalc70 As New DataTable
        Dim dtCdnr As New DataTable
        Dim dtCalcR As New DataTable
        Dim dtCalcHSNR As New DataTable
        Dim dtCalcHSN As New DataTable

        ' Default column aliases, kept only when taxplanstructure supplies no StructureName for
        ' that gsttype.
        CGST = "[CGST]"
        SGST = "[SGST]"
        IGST = "[IGST]"
        cess = "[CESS]"
        cgstcntrecd = 0
        sgstcntrecd = 0

        ' Lists tax ledger accounts (accounttype 20) with their rate and gsttype. An account with
        ' several rates gives several rows, and ordering by pcode then percent keeps those rows
        ' next to each other.
        sqlstring = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
        dtTaxStructureErr = pmsFillTable(sqlstring, asCon)
        If dtTaxStructureErr.Rows.Count > 0 Then
            ' These counts decide whether SGST bases must stand in for CGST bases when the taxable
            ' value is summed further down.
            qryrate = dtTaxStructureErr.Select("gsttype=2 and percent>0")
            cgstcntrecd = qryrate.Length
            qryrate = dtTaxStructureErr.Select("gsttype=0 and percent>0")
            sgstcntrecd = qryrate.Length
            i = 0
            While i <= dtTaxStructureErr.Rows.Count - 1
                ' Rows for which MR_SameLedgerAsRowBefore returns True add no terms to any
                ' expression.
                If MR_SameLedgerAsRowBefore(dtTaxStructureErr, i) Then
                    i += 1
                    Continue While
                End If
                accountar = dtTaxStructureErr.Rows(i)("pname").ToString
                ' Per-account column names are pcode, an underscore, and the account name with
                ' dots turned into "@" and spaces removed. For example, pcode 15 named "Output
                ' CGST 2.5" gives [15_OutputCGST2@5] for tax and [15_ON_AMT_OutputCGST2@5] for its
                ' base.
                accountar = accountar.Replace(".", "@").Replace(" ", "")
                productid = Val(dtTaxStructureErr.Rows(i)("pcode").ToString)
                If Not IsDBNull(dtTaxStructureErr.Rows(i)("gsttype")) Then
                    ' gsttype 0 feeds SGST, 2 feeds CGST, 1 feeds IGST and 4 feeds cess. Each
                    ' expression is a "+"-joined chain of null-safe SUMs, one per account, and any
                    ' other gsttype adds to none of them.
                    If dtTaxStructureErr.Rows(i)("gsttype") = 0 Then
                        If SGSTCASE = "" Then
                            SGSTCASE = "iif(SUM([" & productid & "_" & accountar & "]) is null,0,SUM([" & productid & "_" & accountar & "]))"
                        Else
                            SGSTCASE = SGSTCASE & "+iif(SUM([" & productid & "_" & accountar & "]) is null,0,SUM([" & productid & "_" & accountar & "]))"
                        End If
                    End If
                    If dtTaxStructureErr.Rows(i)("gsttype") = 2 Then
                        If CGSTCASE = "" Then
                            CGSTCASE = "iif(SUM([" & productid & "_" & accountar & "]) is null,0,SUM([" & productid & "_" & accountar & "]))"
                        Else
                            CGSTCASE = CGSTCASE & "+iif(SUM([" & productid & "_" & accountar & "]) is null,0,SUM([" & productid & "_" & accountar & "]))"
                        End If
                    End If
                    If dtTaxStructureErr.Rows(i)("gsttype") = 1 Then
                        If IGSTCASE = "" Then
                            IGSTCASE = "iif(SUM([" & productid & "_" & accountar & "]) is null,0,SUM([" & productid & "_" & accountar & "]))"
                        Else
                            IGSTCASE = IGSTCASE & "+iif(SUM([" & productid & "_" & accountar & "]) is null,0,SUM([" & productid & "_" & accountar & "]))"
                        End If
                    End If
                    If dtTaxStructureErr.Rows(i)("gsttype") = 4 Then
                        If CESSCASE = "" Then
                            CESSCASE = "iif(SUM([" & productid & "_" & accountar & "]) is null,0,SUM([" & productid & "_" & accountar & "]))"
                        Else
                            CESSCASE = CESSCASE & "+iif(SUM([" & productid & "_" & accountar & "]) is null,0,SUM([" & productid & "_" & accountar & "]))"
                        End If
                    End If
                End If
                ' Alias under which the summed taxable base appears in the inner query.
                ValueColumnName = "[ON AMT(T)]"
                ' An empty taxtypecollect means no base term has been added yet. Because a row may
                ' qualify for none, this first branch is taken again until some row adds a term.
                If taxtypecollect = "" Then
                    AmountColumnName = "iif(SUM([" & productid & "_" & accountar & "])is null,0,SUM([" & productid & "_" & accountar & "]))"
                    If Not IsDBNull(dtTaxStructureErr.Rows(i)("gsttype")) Then
                        ' Only CGST and IGST bases are added, so a line charged both CGST and SGST
                        ' counts its base once. When no CGST account has a rate but SGST accounts
                        ' do, SGST bases are added too. Zero-rate SGST accounts and accounts with no
                        ' gsttype are also included.
                        If dtTaxStructureErr.Rows(i)("gsttype") = 2 Or dtTaxStructureErr.Rows(i)("gsttype") = 1 Or (dtTaxStructureErr.Rows(i)("gsttype") = 0 And cgstcntrecd = 0 And sgstcntrecd >= 1) Then
                            taxtypecollect = "iif(SUM([" & productid & "_ON_AMT_" & accountar & "]) is null,0,SUM([" & productid & "_ON_AMT_" & accountar & "]))"
                        Else
                            If Val(dtTaxStructureErr.Rows(i)("gsttype").ToString) = 0 And Val(dtTaxStructureErr.Rows(i)("percent").ToString) = 0 Then
                                taxtypecollect = "iif(SUM([" & productid & "_ON_AMT_" & accountar & "]) is null,0,SUM([" & productid & "_ON_AMT_" & accountar & "]))"
                            End If
                        End If
                    Else
                        taxtypecollect = "iif(SUM([" & productid & "_ON_AMT_" & accountar & "]) is null,0,SUM([" & productid & "_ON_AMT_" & accountar & "]))"
                    End If
                Else
                    AmountColumnName = AmountColumnName & "+iif(SUM([" & productid & "_" & accountar & "])is null,0,SUM([" & productid & "_" & accountar & "]))"
                    If Not IsDBNull(dtTaxStructureErr.Rows(i)("gsttype")) Then
                        If dtTaxStructureErr.Rows(i)("gsttype") = 2 Or dtTaxStructureErr.Rows(i)("gsttype") = 1 Or (dtTaxStructureErr.Rows(i)("gsttype") = 0 And cgstcntrecd = 0 And sgstcntrecd >= 1) Then
                            taxtypecollect = taxtypecollect & "+iif(SUM([" & productid & "_ON_AMT_" & accountar & "]) is null,0,SUM([" & productid & "_ON_AMT_" & accountar & "]))"
                        Else
                            If Val(dtTaxStructureErr.Rows(i)("gsttype").ToString) = 0 And Val(dtTaxStructureErr.Rows(i)("percent").ToString) = 0 Then
                                taxtypecollect = taxtypecollect & "+iif(SUM([" & productid & "_ON_AMT_" & accountar & "]) is null,0,SUM([" & productid & "_ON_AMT_" & accountar & "]))"
                            End If
                        End If
                    Else
                        taxtypecollect = taxtypecollect & "+iif(SUM([" & productid & "_ON_AMT_" & accountar & "]) is null,0,SUM([" & productid & "_ON_AMT_" & accountar & "]))"
                    End If
                End If
                i += 1
            End While
            ' Reads the structure names so the tax columns take the names defined in
            ' taxplanstructure. When several names share a gsttype, the last one read wins.
            sqlstring = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            dtTaxStructureErr = pmsFillTable(sqlstring, asCon)
            If dtTaxStructureErr.Rows.Count > 0 Then
                i = 0
                While i <= dtTaxStructureErr.Rows.Count - 1
                    If Not IsDBNull(dtTaxStructureErr.Rows(i)("gsttype")) Then
                        If dtTaxStructureErr.Rows(i)("gsttype") = 0 Then
                            SGST = "[" & dtTaxStructureErr.Rows(i)("StructureName").ToString & "]"
                        End If
                        If dtTaxStructureErr.Rows(i)("gsttype") = 2 Then
                            CGST = "[" & dtTaxStructureErr.Rows(i)("StructureName").ToString & "]"
                        End If
                        If dtTaxStructureErr.Rows(i)("gsttype") = 1 Then
                            IGST = "[" & dtTaxStructureErr.Rows(i)("StructureName").ToString & "]"
                        End If
                        If dtTaxStructureErr.Rows(i)("gsttype") = 4 Then
                            cess = "[" & dtTaxStructureErr.Rows(i)("StructureName").ToString & "]"
                        End If
                    End If
                    i = i + 1
                End While
            End If
            ' A tax type with no accounts still needs a column, so a literal 0 is aliased, and its
            ' outer sum becomes the string "0" instead of SUM of a column.
            If CGSTCASE = "" Then
                CGSTCASE = "0 AS " & CGST
                CGSTCASESUM = 0
            Else
                CGSTCASE = "(" & CGSTCASE & ") AS " & CGST
                CGSTCASESUM = "SUM(" & CGST & ")"
            End If
            If SGSTCASE = "" Then
                SGSTCASE = "0 AS " & SGST
                SGSTCASESUM = 0
            Else
                SGSTCASE = "(" & SGSTCASE & ") AS " & SGST
                SGSTCASESUM = "SUM(" & SGST & ")"
            End If
            If IGSTCASE = "" Then
                IGSTCASE = "0 AS " & IGST
                IGSTCASESUM = 0
            Else
                IGSTCASE = "(" & IGSTCASE & ") AS " & IGST
                IGSTCASESUM = "SUM(" & IGST & ")"
            End If
            If CESSCASE = "" Then
                CESSCASE = "0 AS " & cess
                CESSCASESUM = 0
            Else
                CESSCASE = "(" & CESSCASE & ") AS " & cess
                CESSCASESUM = "SUM(" & cess & ")"
            End If
            ' The base expression becomes one aliased column, and the outer query sums it into the
            ' note's taxable value.
            taxtypecollect = "(" & taxtypecollect & ") AS " & ValueColumnName
            VALUECOLUMNSUM = "SUM(" & ValueColumnName & ")"
        End If

        ' The inner query (mrsql3) gives one row per credit-note line in the period for parties
        ' with a GSTIN, skipping lines with zero quantity. Line items are matched on note,
        ' product, batch and position, with a null position treated as 0. The rate query (mrsql4)
        ' adds the percents of gsttype 0, 1 and 2 accounts per tax plan, so 9% CGST plus 9% SGST
        ' gives Rate 18. The outer query groups by note and that rate, so a note carrying two
        ' rates yields two rows. Applicable % is 100 minus LessPerOnAmt when it is positive: 35
        ' gives 65.
        sqlstring1 = "Select bstno AS [GSTIN/UIN of Recipient] ,PARTYNAME AS [Receiver Name],crdno as [Note Number],Format(crddate,'dd-MMM-yy') as [Note Date],doctype as [Note Type],STATECODE & ' - ' & StateName as [Place Of Supply],iif(SEZTYPE=5,'Y','N') AS [Reverse Charge],iif(SEZTYPE=0 or SEZTYPE=4 or SEZTYPE is NULL,'Regular B2B',iif(SEZTYPE=1,'SEZ supplies with payment',iif(SEZTYPE=2,'SEZ supplies without payment',iif(SEZTYPE=3,'Deemed Exp',iif(SEZTYPE=5,'Intra-State supplies attracting IGST','Regular B2B'))))) AS [Note Supply Type],gross as [Note Value],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate],mrsql4.taxwprcnt as [Rate]," &
            VALUECOLUMNSUM & " as [Taxable Value], " & CESSCASESUM &
            " as [Cess Amount] from( Select distinct 'C' as doctype ,Credit.creditno as crdno,'' as seriesname,credit.csno ,Credit.creditdate as crddate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, Credit.gross,credit.PREGST,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " &
            taxtypecollect & "," & CGSTCASE & "," & SGSTCASE & "," & IGSTCASE & "," & CESSCASE &
            " from ((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   left join product On Creditdetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where party.bstno <> '' AND Credit.Creditdate between #" &
            Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") &
            "# and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) AND Creditdetail.quantity>0  group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,party.SEZTYPE,  StateMaster.StateName, Credit.gross ,credit.PREGST,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount ) As mrsql3 left join (Select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by bstno  ,PARTYNAME ,crdno ,crddate,doctype ,STATECODE , StateName,SEZTYPE ,gross,mrsql4.taxwprcnt,PREGST order by crddate,crdno"
        ' The table is emptied and rebuilt so nothing from an earlier fill survives into the new
        ' result.
        dtCdnr.Clear()
        dtCdnr.Columns.Clear()
        dtCdnr.Dispose()
        dtCdnr = New DataTable
        dtCdnr = pmsFillTable(sqlstring1, asCon)
        ' Nulls in string and Double columns become empty text and 0, so the later Val, Format and
        ' Compute calls see values and not DBNull.
        For Each drRow As DataRow In dtCdnr.Rows
            For Each dColumn As DataColumn In dtCdnr.Columns
                If dColumn.DataType Is GetType(String) AndAlso IsDBNull(drRow(dColumn)) Then
                    drRow(dColumn) = String.Empty
                ElseIf dColumn.DataType Is GetType(Double) AndAlso IsDBNull(drRow(dColumn)) Then
                    drRow(dColumn) = 0
                End If
            Next
        Next
        ' The table name is how the pflag branch finds the result again in gsthsn.
        dtCdnr.TableName = "CDNR DETAIL"
        gsthsn.Tables.Add(dtCdnr)
        ' The sheet layout expects rows 0 to 2 as set up by MR_CDNRCOLUMN2. The row added here is
        ' the first detail row, index 3.
        If pflag Then
            drCDNR = dtMain.NewRow() : dtMain.Rows.Add(drCDNR)
            dtCdnr.Dispose()
            dtCdnr = New DataTable
            If gsthsn.Tables.Contains("CDNR DETAIL") Then
                dtCdnr = gsthsn.Tables("CDNR DETAIL")
                For rowIndex As Integer = 0 To dtCdnr.Rows.Count - 1
                    ' Detail row k goes to sheet row k+3, below the two summary rows and the
                    ' header row. Rows are appended until that index exists.
                    While dtMain.Rows.Count <= rowIndex + 3
                        drCDNR = dtMain.NewRow() : dtMain.Rows.Add(drCDNR)
                    End While
                    ' Cells are copied by position, so the query's column order must match the
                    ' heading order written by MR_CDNRCOLUMN2.
                    For colIndex As Integer = 0 To dtCdnr.Columns.Count - 1
                        dtMain.Rows(rowIndex + 3)(colIndex) = dtCdnr.Rows(rowIndex)(colIndex)
                        ' Note Value, Taxable Value and Cess Amount are written as two-decimal
                        ' text, so 1234.5 becomes "1234.50".
                        If colIndex = 8 Or colIndex = 11 Or colIndex = 12 Then
                            dtMain.Rows(rowIndex + 3)(colIndex) = Format(Val(dtMain.Rows(rowIndex + 3)(colIndex).ToString), "########0.00")
                        End If
                    Next
                Next
                dtDistinct.Dispose()
                dtDistinct = New DataTable
                ' Recipients and notes are counted as distinct values. A note split over two rate
                ' rows therefore counts once.
                dtDistinct = dtCdnr.DefaultView.ToTable(True, New String() {"GSTIN/UIN of Recipient"})
                recipientcnt = dtDistinct.Rows.Count
                dtDistinct.Dispose()
                dtDistinct = New DataTable
                dtDistinct = dtCdnr.DefaultView.ToTable(True, New String() {"Note Number"})
                notecnt = dtDistinct.Rows.Count
                dtDistinct.Dispose()
                dtDistinct = New DataTable
                ' Note Value repeats on each rate row of a note, so it is summed over distinct
                ' number and value pairs. A note of 1180 on two rows adds 1180 once, while taxable
                ' value and cess are summed over every row.
                dtDistinct = dtCdnr.DefaultView.ToTable(True, New String() {"Note Number", "Note Value"})
                namt = Val(dtDistinct.Compute("sum([Note Value])", "").ToString)
                ntax = Val(dtCdnr.Compute("sum([Taxable Value])", "").ToString)
                ncessamt = Val(dtCdnr.Compute("sum([Cess Amount])", "").ToString)
                ' Totals go into row 1, under the labels that MR_CDNRCOLUMN2 placed in row 0 at
                ' the same column positions.
                dtMain.Rows(1)(0) = recipientcnt
                dtMain.Rows(1)(2) = notecnt
                dtMain.Rows(1)(8) = Format(namt, "#########0.00")
                dtMain.Rows(1)(11) = Format(ntax, "#########0.00")
                dtMain.Rows(1)(12) = Format(ncessamt, "#########0.00")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds the thirteen columns the CDNR sheet uses. Only the first has a descriptive name; the
    ''' headings themselves are data in row 2. Object typing lets a cell hold text labels or
    ''' numbers.
    ''' </summary>
    Private Sub MR_CDNRCOLUMN1(dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For CDNR(9B)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A7", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A8", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A9", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A10", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A11", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A12", GetType(Object)))
    End Sub
    ''' <summary>
    ''' Adds the three top rows of the sheet and needs the thirteen columns from MR_CDNRCOLUMN1 to
    ''' exist beforehand. Row 0 holds summary labels, row 1 stays blank for the totals
    ''' MR_CDNRGSTREPORT fills in, and row 2 holds the detail column headings.
    ''' </summary>
    Private Sub MR_CDNRCOLUMN2(dtMain As DataTable)
        On Error Resume Next
        Dim drAdd As DataRow
        For i As Integer = 0 To 2
            drAdd = dtMain.NewRow() : dtMain.Rows.Add(drAdd)
        Next
        For n As Integer = 0 To 2
            ' Columns 8, 11 and 12 of row 0 label the same positions that carry note value,
            ' taxable value and cess in the detail rows.
            If n = 2 Then
                dtMain.Rows(n).Item(0) = "GSTIN/UIN of Recipient" : dtMain.Rows(n).Item(1) = "Receiver Name" : dtMain.Rows(n).Item(2) = "Note Number"
                dtMain.Rows(n).Item(3) = "Note Date" : dtMain.Rows(n).Item(4) = "Note Type" : dtMain.Rows(n).Item(5) = "Place Of Supply"
                dtMain.Rows(n).Item(6) = "Reverse Charge" : dtMain.Rows(n).Item(7) = "Note Supply Type" : dtMain.Rows(n).Item(8) = "Note Value"
                dtMain.Rows(n).Item(9) = "Applicable % of Tax Rate" : dtMain.Rows(n).Item(10) = "Rate" : dtMain.Rows(n).Item(11) = "Taxable Value"
                dtMain.Rows(n).Item(12) = "Cess Amount"
            ElseIf n = 0 Then
                dtMain.Rows(n).Item(0) = "No. of Recipients" : dtMain.Rows(n).Item(1) = "" : dtMain.Rows(n).Item(2) = "No. of Notes" : dtMain.Rows(n).Item(3) = ""
                dtMain.Rows(n).Item(4) = "" : dtMain.Rows(n).Item(5) = "" : dtMain.Rows(n).Item(6) = "" : dtMain.Rows(n).Item(7) = "" : dtMain.Rows(n).Item(8) = "Total Note Value"
                dtMain.Rows(n).Item(9) = "" : dtMain.Rows(n).Item(10) = "" : dtMain.Rows(n).Item(11) = "Total Taxable Value" : dtMain.Rows(n).Item(12) = "Total Cess"
            Else
                dtMain.Rows(n).Item(0) = "" : dtMain.Rows(n).Item(1) = "" : dtMain.Rows(n).Item(2) = "" : dtMain.Rows(n).Item(3) = "" : dtMain.Rows(n).Item(4) = ""
                dtMain.Rows(n).Item(5) = "" : dtMain.Rows(n).Item(6) = "" : dtMain.Rows(n).Item(7) = "" : dtMain.Rows(n).Item(8) = "" : dtMain.Rows(n).Item(9) = "" : dtMain.Rows(n).Item(10) = ""
                dtMain.Rows(n).Item(11) = "" : dtMain.Rows(n).Item(12) = ""
            End If
        Next
        drAdd = Nothing
    End Sub
End Module
