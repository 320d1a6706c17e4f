' Builds the CDNUR table of a GSTR-1 export: credit notes to parties with no bstno in another
' state, linked to sales above a gross threshold, one row per note and tax rate. MR_CDNURCOLUMN1
' gives a table ten Object columns. MR_CDNURCOLUMN2 fills its first three rows with summary
' labels, a blank totals row and detail headers. MR_CDNURGSTREPORT runs the query and stores the
' result in gsthsn as "CDNUR DETAIL"; when pflag is set, it copies the rows into that table from
' row 3 and writes totals in row 1. Tax columns are assembled at run time from the party table,
' and column positions 0 to 9 must line up across all three methods.
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports System.IO.Compression

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Fills the unregistered credit-note detail table and, with pflag, writes it and its totals
    ''' into dtMain. FromDate and ToDate are overwritten by P_Dt1 and P_Dt2 before use, so only
    ''' those set the period. Under On Error Resume Next a failing statement is skipped and the next
    ''' one runs, so a failed query or a missing row leaves the variable it would have set at its
    ''' earlier value instead of stopping the report.
    ''' </summary>
    Private Sub MR_CDNURGSTREPORT(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As Data.OleDb.OleDbConnection, Optional ByVal pflag As Boolean = False)
        On Error Resume Next
        Dim dtSubMain As DataTable = New DataTable
        Dim dtShowMain As DataTable = New DataTable
        Dim dtGSTR3 As DataTable = New DataTable
        Dim dtTemp As DataTable = New DataTable
        Dim dr As DataRow
        Dim TotUnregInvVal As Double

        Dim TaxpayerType As String
        Dim dtUnregType As DataTable
        Dim TotInvNo As Integer
        Dim sql As String
        Dim dtInvNo As DataTable = New DataTable
        Dim dtFilePartitioningBy As DataTable = New DataTable
        Dim dtPartyInf As DataTable = New DataTable
        Dim dtCompany As DataTable = New DataTable
        Dim totNoteValue As Double = 0
        Dim totTaxableValue As Double = 0
        Dim cessAmount As Double = 0
        dtTemp = pmsFillTable("Select * from taxplan", asCon)

        ' The gross threshold comes from parameter2. A missing row, or a value that Val reads as
        ' zero or less, falls back to 250000.
        sql = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtUnregType = pmsFillTable(sql, asCon)
        If dtUnregType.Rows.Count > 0 Then
            If Val(dtUnregType.Rows(0)("ugross")) > 0 Then
                TotUnregInvVal = dtUnregType.Rows(0)("ugross")
                dtUnregType.Dispose()
            Else
                TotUnregInvVal = 250000
            End If
        Else
            TotUnregInvVal = 250000
        End If

        dtFilePartitioningBy = pmsFillTable("select * from taxplanstructure", asCon)
        dtPartyInf = pmsFillTable("select * from Party", asCon)
        ' Row 0 of Company supplies the home STATECODE that the query below excludes.
        dtCompany = pmsFillTable("select * from Company", asCon)
        Dim row As DataRow()
        Dim str As String = ""
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim col1 As Integer = 0
        Dim col2 As Integer = 0
        Dim TotalInvoice As New DataTable
        Dim dtCgst As New DataTable
        Dim dtSgst As New DataTable
        Dim dtIgst As New DataTable
        Dim dtCess As New DataTable
        Dim cgsavgcode As String = "[CGST]"
        Dim sgsavgcode As String = "[SGST]"
        Dim igsavgcode As String = "[IGST]"
        Dim cessavgcode As String = "[CESS]"
        Dim cgscode As String
        Dim cgstcode As String
        Dim igstcode As String
        Dim cesscode As String
        Dim OnAmtTwoCode As String
        Dim OnAmtName As String

        Dim isgstsum As String
        Dim icgstsum As String
        Dim scgstsum As String
        Dim cgstsum As String
        Dim cessum As String
        Dim onamtsum As String


        ' Counts of gsttype 2 and gsttype 0 accounts with a positive percent. They decide below
        ' whether gsttype 0 accounts add their ON_AMT column.
        Dim blankgstcount As Long = 0
        Dim UnBlankgstcount As Long = 0

        ' One row per account of accounttype 20 and gsttype, with its highest percent. The left
        ' joins keep accounts with no taxplan or structure row, so percent and gsttype can be
        ' null.
        sql = "select pname,pcode,percent,gsttype from(select party.pname,party.pcode,max(taxplan.percent) as percent,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20 group by party.pname,party.pcode,taxplanstructure.gsttype) order by pcode"


        Dim dtPCode As New DataTable
        dtPCode = pmsFillTable(sql, asCon)

        If dtPCode.Rows.Count > 0 Then
            ' Rows whose percent or gsttype is null fail these filters and are not counted.
            row = dtPCode.Select("gsttype=2 and percent>0")
            blankgstcount = row.Length

            row = dtPCode.Select("gsttype=0 and percent>0")
            UnBlankgstcount = row.Length

            col1 = 0
            ' Walks the accounts in pcode order and builds one SQL sum expression per gsttype: 0
            ' into cgscode, 2 into cgstcode, 1 into igstcode and 4 into cesscode; other gsttype
            ' values add no tax term. Unset strings compare equal to "" in VB, so the first
            ' account of a kind starts its expression and later ones are appended with +.
            While col1 <= dtPCode.Rows.Count - 1
                Dim str1 As String = dtPCode.Rows(col1)("pname").ToString
                ' A column name is pcode, an underscore, then pname with dots turned to @ and
                ' spaces dropped. For example, pcode 12 with pname "S.G.S.T 9" gives
                ' [12_S@G@S@T9], and its base is [12_ON_AMT_S@G@S@T9]. Val drops leading zeros, so
                ' pcode "012" also gives 12. These names must match columns of the joined tables.
                str1 = str1.Replace(".", "@").Replace(" ", "")
                Dim str2 As Long = Val(dtPCode.Rows(col1)("pcode").ToString)
                If Not dtPCode.Rows(col1)("gsttype") Is DBNull.Value Then
                    If dtPCode.Rows(col1)("gsttype") = 0 Then
                        If cgscode = "" Then
                            ' Each term wraps SUM in iif(... is null,0,...), so a note with no
                            ' value in that column adds 0 instead of making the whole sum null.
                            cgscode = "iif(SUM([" & str2 & "_" & str1 & "]) is null,0,SUM([" & str2 & "_" & str1 & "]))"
                        Else
                            cgscode = cgscode + "+" & "iif(SUM([" & str2 & "_" & str1 & "]) is null,0,SUM([" & str2 & "_" & str1 & "]))"
                        End If
                    End If

                    If dtPCode.Rows(col1)("gsttype") = 2 Then
                        If cgstcode = "" Then
                            cgstcode = "iif(SUM([" & str2 & "_" & str1 & "]) is null,0,SUM([" & str2 & "_" & str1 & "]))"
                        Else
                            cgstcode = cgstcode + "+" & "iif(SUM([" & str2 & "_" & str1 & "]) is null,0,SUM([" & str2 & "_" & str1 & "]))"
                        End If
                    End If

                    If dtPCode.Rows(col1)("gsttype") = 1 Then
                        If igstcode = "" Then
                            igstcode = "iif(SUM([" & str2 & "_" & str1 & "]) is null,0,SUM([" & str2 & "_" & str1 & "]))"
                        Else
                            igstcode = igstcode + "+" & "iif(SUM([" & str2 & "_" & str1 & "]) is null,0,SUM([" & str2 & "_" & str1 & "]))"
                        End If
                    End If

                    If dtPCode.Rows(col1)("gsttype") = 4 Then
                        If cesscode = "" Then
                            cesscode = "iif(SUM([" & str2 & "_" & str1 & "]) is null,0,SUM([" & str2 & "_" & str1 & "]))"
                        Else
                            cesscode = cesscode + "+" & "iif(SUM([" & str2 & "_" & str1 & "]) is null,0,SUM([" & str2 & "_" & str1 & "]))"
                        End If
                    End If
                End If

                ' The taxable base alias is fixed; onamtsum later sums it by this name for the
                ' Taxable Value column.
                OnAmtName = "[ON AMT(T)]"
                ' An account's ON_AMT column enters the taxable value in four cases. These are
                ' gsttype 1 or 2; gsttype 0 when no gsttype 2 account has a positive percent and
                ' at least one gsttype 0 account does; gsttype 0 with zero percent; and always
                ' when gsttype is null.
                If OnAmtTwoCode = "" Then
                    cessum = "iif(SUM([" & str2 & "_" & str1 & "])is null,0,SUM([" & str2 & "_" & str1 & "]))"
                    If Not dtPCode.Rows(col1)("gsttype") Is DBNull.Value Then
                        ' Example: with a gsttype 2 account at 9 and a gsttype 0 account at 9,
                        ' blankgstcount is 1, so only the gsttype 2 account's ON_AMT enters. With
                        ' no positive gsttype 2 account, the gsttype 0 account at 9 enters
                        ' instead.
                        If dtPCode.Rows(col1)("gsttype") = 2 Or dtPCode.Rows(col1)("gsttype") = 1 Or (dtPCode.Rows(col1)("gsttype") = 0 And blankgstcount = 0 And UnBlankgstcount >= 1) Then
                            OnAmtTwoCode = "iif(SUM([" & str2 & "_ON_AMT_" & str1 & "]) is null,0,SUM([" & str2 & "_ON_AMT_" & str1 & "]))"
                        Else
                            If Val(dtPCode.Rows(col1)("gsttype").ToString) = 0 And Val(dtPCode.Rows(col1)("percent").ToString) = 0 Then
                                OnAmtTwoCode = "iif(SUM([" & str2 & "_ON_AMT_" & str1 & "]) is null,0,SUM([" & str2 & "_ON_AMT_" & str1 & "]))"
                            End If
                        End If
                    Else
                        OnAmtTwoCode = "iif(SUM([" & str2 & "_ON_AMT_" & str1 & "]) is null,0,SUM([" & str2 & "_ON_AMT_" & str1 & "]))"
                    End If
                Else
                    ' Reached once OnAmtTwoCode holds at least one term; the same tests decide
                    ' whether this account appends its base with +.
                    cessum = cessum + "+" & "iif(SUM([" & str2 & "_" & str1 & "])is null,0,SUM([" & str2 & "_" & str1 & "]))"
                    If Not dtPCode.Rows(col1)("gsttype") Is DBNull.Value Then
                        If dtPCode.Rows(col1)("gsttype") = 2 Or dtPCode.Rows(col1)("gsttype") = 1 Or (dtPCode.Rows(col1)("gsttype") = 0 And blankgstcount = 0 And UnBlankgstcount >= 1) Then
                            OnAmtTwoCode = OnAmtTwoCode + "+" & "iif(SUM([" & str2 & "_ON_AMT_" & str1 & "]) is null,0,SUM([" & str2 & "_ON_AMT_" & str1 & "]))"
                        Else
                            If Val(dtPCode.Rows(col1)("gsttype").ToString) = 0 And Val(dtPCode.Rows(col1)("percent").ToString) = 0 Then
                                OnAmtTwoCode = OnAmtTwoCode + "+" & "iif(SUM([" & str2 & "_ON_AMT_" & str1 & "]) is null,0,SUM([" & str2 & "_ON_AMT_" & str1 & "]))"
                            End If
                        End If
                    Else
                        OnAmtTwoCode = OnAmtTwoCode + "+" & "iif(SUM([" & str2 & "_ON_AMT_" & str1 & "]) is null,0,SUM([" & str2 & "_ON_AMT_" & str1 & "]))"
                    End If
                End If
                col1 = col1 + 1

            End While

            ' Alias names come from structure names. For each gsttype the last row read wins, and
            ' a gsttype with no structure keeps its default bracketed name. gsttype 0 names the
            ' cgscode column and gsttype 2 names the cgstcode column.
            sql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"

            Dim dtStructure As New DataTable
            dtStructure = pmsFillTable(sql, asCon)
            If dtStructure.Rows.Count > 0 Then
                col2 = 0
                While col2 <= dtStructure.Rows.Count - 1
                    If Not dtStructure.Rows(col2)("gsttype") Is DBNull.Value Then
                        If dtStructure.Rows(col2)("gsttype") = 0 Then
                            sgsavgcode = "[" & dtStructure.Rows(col2)("StructureName").ToString & "]"
                        End If
                        If dtStructure.Rows(col2)("gsttype") = 2 Then
                            cgsavgcode = "[" & dtStructure.Rows(col2)("StructureName").ToString & "]"
                        End If
                        If dtStructure.Rows(col2)("gsttype") = 1 Then
                            igsavgcode = "[" & dtStructure.Rows(col2)("StructureName").ToString & "]"
                        End If
                        If dtStructure.Rows(col2)("gsttype") = 4 Then
                            cessavgcode = "[" & dtStructure.Rows(col2)("StructureName").ToString & "]"
                        End If
                    End If
                    col2 = col2 + 1
                End While
            End If

            ' Each expression gets its alias and a matching outer SUM. A kind with no accounts
            ' becomes a constant 0 column, and its outer value is the text "0", so the outer
            ' select still has a value to read. For example, with no gsttype 4 accounts, Cess
            ' Amount is 0 on every row.
            If cgstcode = "" Then
                cgstcode = "0 AS " & cgsavgcode
                cgstsum = 0
            Else
                cgstcode = "(" & cgstcode & ") AS " & cgsavgcode
                cgstsum = "SUM(" & cgsavgcode & ")"
            End If

            If cgscode = "" Then
                cgscode = "0 AS " & sgsavgcode
                isgstsum = 0
            Else
                cgscode = "(" & cgscode & ") AS " & sgsavgcode
                isgstsum = "SUM(" & sgsavgcode & ")"
            End If

            If igstcode = "" Then
                igstcode = "0 AS " & igsavgcode
                icgstsum = 0
            Else
                igstcode = "(" & igstcode & ") AS " & igsavgcode
                icgstsum = "SUM(" & igsavgcode & ")"
            End If

            If cesscode = "" Then
                cesscode = "0 AS " & cessavgcode
                scgstsum = 0
            Else
                cesscode = "(" & cesscode & ") AS " & cessavgcode
                scgstsum = "SUM(" & cessavgcode & ")"
            End If

            OnAmtTwoCode = "(" & OnAmtTwoCode & ") AS " & OnAmtName
            onamtsum = "SUM(" & OnAmtName & ")"
        End If

        ' Selects credit notes whose party has a null or blank bstno and a STATECODE different
        ' from the first Company row. The linked sale must have a gross strictly above
        ' TotUnregInvVal, so with 250000 a sale of exactly 250000 is left out. The sale is matched
        ' on the whole retinvno or on retinvno less a "SALE-" or "TOUT-" prefix, so "SALE-1052"
        ' also matches invoice "1052". Only detail lines with quantity above zero count. Dates go month
        ' first inside # marks, and BETWEEN includes both ends. Rate sums the percent of gsttype
        ' 0, 1 and 2 accounts per taxname, e.g. 9 and 9 give 18; gsttype 4 adds nothing.
        ' Applicable % shows 100 less the first LessPerOnAmt when that is above zero (35 gives
        ' 65), otherwise blank. The outer grouping gives one row per note and rate.
        str = "Select 'B2CL' AS [UR Type],crdno as [Note Number],Format(crddate,'dd-MMM-yy') as [Note Date],doctype as [Document Type],STATECODE & ' - ' & StateName as [Place Of Supply],gross as [Note Value],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate],mrsql4.taxwprcnt as [Rate]," &
              onamtsum & " as [Taxable Value], " & scgstsum & " as [Cess Amount] from(  " &
                " Select distinct 'C' as doctype ,Credit.creditno as crdno,'' as seriesname,credit.csno ,Credit.creditdate as crddate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " &
                " StateMaster.StateName, Credit.gross,credit.PREGST,product.pno1 as ProductCode, " &
                " product.pname as ProductName,unit.unitname, " &
                " IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " &
                " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " &
                " '' as StateType, Creditdetail.quantity ,  " &
                " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " & OnAmtTwoCode & "," & cgstcode & "," & cgscode & "," & igstcode & "," & cesscode &
                " from ((((((" &
                " (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" &
                Format(ToDate, "MM\/dd\/yyyy") & "#) as Credit" &
                " left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN" &
                " StateMaster On party.STATECODE = StateMaster.StateCode) " &
                " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))  " &
                " left join product On Creditdetail.pno1=product.pno1) left join sale" &
                " on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where (party.bstno IS NULL OR  trim(party.bstno) = '') and Party.STATECODE <> '" & dtCompany.Rows(0)("STATECODE") & "' and sale.gross > " & TotUnregInvVal &
                 "  and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) AND Creditdetail.quantity>0 " &
                " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " &
                " StateMaster.StateName, Credit.gross ,credit.PREGST,product.pno1, " &
                " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno," &
                " Creditdetail.quantity , " &
                " Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount" &
                " ) As mrsql3" &
                " left join (Select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) As taxwprcnt " &
                " from ( " &
                " Select distinct " &
                " taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " &
                " ,party.pname As tx, " &
                " taxplanstructure.GSTTYPE from ( " &
                " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " &
                " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by crdno ,crddate,doctype ,STATECODE , StateName ,gross,mrsql4.taxwprcnt,PREGST order by crddate,crdno"

        dtGSTR3.Clear()
        dtGSTR3.Columns.Clear()
        dtGSTR3.Dispose()
        dtGSTR3 = New DataTable
        dtGSTR3 = pmsFillTable(str, asCon)
        ' Nulls from the left joins are replaced: string columns become "" and Double columns
        ' become 0, so the later Val, Format and Compute calls see values. Columns of other types
        ' keep their nulls.
        For Each row1 As DataRow In dtGSTR3.Rows
            For Each column As DataColumn In dtGSTR3.Columns
                If column.DataType Is GetType(System.String) AndAlso IsDBNull(row1(column)) Then
                    row1(column) = String.Empty
                ElseIf column.DataType Is GetType(System.Double) AndAlso IsDBNull(row1(column)) Then
                    row1(column) = 0
                End If
            Next
        Next
        ' The pflag branch reads the table back from gsthsn by this same name, so the two names
        ' must agree.
        dtGSTR3.TableName = "CDNUR DETAIL"
        gsthsn.Tables.Add(dtGSTR3)
        ' Without pflag the method only adds the table to gsthsn and leaves dtMain untouched.
        If pflag = True Then
            ' dtMain is expected to hold the three header rows from MR_CDNURCOLUMN2; this adds row
            ' 3, the first detail row.
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)

            dtGSTR3.Dispose()
            dtGSTR3 = New DataTable
            If gsthsn.Tables.Contains("CDNUR DETAIL") = True Then
                dtGSTR3 = gsthsn.Tables("CDNUR DETAIL")
                Dim i As Integer
                For i = 0 To dtGSTR3.Rows.Count - 1
                    Dim j As Integer
                    ' A dtMain row is added only when row i+3 does not exist yet. Trace: after the
                    ' add above there are 4 rows, so detail row 0 fills row 3 with no add. For
                    ' detail row 1 the count is 4, so one row is added and row 4 is filled. With
                    ' no detail rows, row 3 stays blank.
                    If dtMain.Rows.Count <= i + 3 Then
                        dr = dtMain.NewRow
                        dtMain.Rows.Add(dr)
                    End If
                    ' Copies by position, so detail column j lands in dtMain column j. This relies
                    ' on the query returning its ten columns in the order of the header row.
                    For j = 0 To dtGSTR3.Columns.Count - 1
                        dtMain.Rows(i + 3).Item(j) = dtGSTR3.Rows(i).Item(j)
                        ' Positions 5, 8 and 9 are Note Value, Taxable Value and Cess Amount. They
                        ' are written as text with two decimals, so 1234.5 becomes "1234.50" and
                        ' 0.5 becomes "0.50".
                        If j = 5 Or j = 8 Or j = 9 Then
                            dtMain.Rows(i + 3).Item(j) = Format(Val(dtMain.Rows(i + 3).Item(j).ToString), "########0.00")
                        End If
                    Next
                Next
                dtInvNo.Dispose()
                dtInvNo = New DataTable
                ' Counts distinct note numbers, since one note gives a row for each of its rates.
                dtInvNo = dtGSTR3.DefaultView.ToTable(True, "Note Number")
                TotInvNo = dtInvNo.Rows.Count
                dtInvNo.Dispose()

                dtInvNo = New DataTable
                ' Note Value is summed over distinct note number and value pairs, so a 5000 note
                ' split over rates 12 and 18 adds 5000 once. Taxable Value and Cess Amount are
                ' summed over every row.
                dtInvNo = dtGSTR3.DefaultView.ToTable(True, "Note Number", "Note Value")
                totNoteValue = Val(dtInvNo.Compute("sum([Note Value])", "").ToString)
                totTaxableValue = Val(dtGSTR3.Compute("sum([Taxable Value])", "").ToString)
                cessAmount = Val(dtGSTR3.Compute("sum([Cess Amount])", "").ToString)
                ' Totals go into row 1, under the labels that MR_CDNURCOLUMN2 put in row 0, at the
                ' same column positions.
                dtMain.Rows(1).Item(1) = TotInvNo
                dtMain.Rows(1).Item(5) = Format(totNoteValue, "#########0.00")
                dtMain.Rows(1).Item(8) = Format(totTaxableValue, "#########0.00")
                dtMain.Rows(1).Item(9) = Format(cessAmount, "#########0.00")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds ten Object columns to dtAdv: column 0, named with the section title, and A1 to A9.
    ''' Object type lets a cell hold text labels, counts or formatted numbers. MR_CDNURCOLUMN2 and
    ''' the copy in MR_CDNURGSTREPORT both write by index 0 to 9, so they need these columns to
    ''' exist first.
    ''' </summary>
    Private Sub MR_CDNURCOLUMN1(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For CDNUR(9B)", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A7", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A8", GetType(Object)))
        dtAdv.Columns.Add(New DataColumn("A9", GetType(Object)))
    End Sub

    ''' <summary>
    ''' Adds three rows and fills them: row 0 with the summary labels, row 1 with blanks that
    ''' MR_CDNURGSTREPORT later replaces with totals, and row 2 with the detail headers. It writes
    ''' to indexes 0 to 2, so on a table that already has rows it overwrites those rows, and the new
    ''' rows stay empty. Under On Error Resume Next, a write to a missing column is skipped without
    ''' notice.
    ''' </summary>
    Private Sub MR_CDNURCOLUMN2(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim dr As DataRow
        Dim j As Integer = 0
        While j <= 2
            dr = dtMain.NewRow
            dtMain.Rows.Add(dr)
            j = j + 1
        End While

        Dim i As Integer = 0
        While i <= 2
            If i = 2 Then
                ' These headers sit above the detail rows copied from row 3 onward and follow the
                ' query's column order position by position.
                dtMain.Rows(i).Item(0) = "UR Type"
                dtMain.Rows(i).Item(1) = "Note/Refund Voucher Number"
                dtMain.Rows(i).Item(2) = "Note/Refund Voucher date"
                dtMain.Rows(i).Item(3) = "Document Type"
                dtMain.Rows(i).Item(4) = "Place Of Supply"
                dtMain.Rows(i).Item(5) = "Note/Refund Voucher Value"
                dtMain.Rows(i).Item(6) = "Applicable % of Tax Rate"
                dtMain.Rows(i).Item(7) = "Rate"
                dtMain.Rows(i).Item(8) = "Taxable Value"
                dtMain.Rows(i).Item(9) = "Cess Amount"

            ElseIf i = 0 Then
                dtMain.Rows(i).Item(0) = ""
                dtMain.Rows(i).Item(1) = "No. of Notes/Vouchers"
                dtMain.Rows(i).Item(2) = ""
                dtMain.Rows(i).Item(3) = ""
                dtMain.Rows(i).Item(4) = ""
                dtMain.Rows(i).Item(5) = "Total Note Value"
                dtMain.Rows(i).Item(6) = ""
                dtMain.Rows(i).Item(7) = ""
                dtMain.Rows(i).Item(8) = "Total Taxable Value"
                dtMain.Rows(i).Item(9) = "Total Cess"
            Else
                dtMain.Rows(i).Item(0) = ""
                dtMain.Rows(i).Item(1) = ""
                dtMain.Rows(i).Item(2) = ""
                dtMain.Rows(i).Item(3) = ""
                dtMain.Rows(i).Item(4) = ""
                dtMain.Rows(i).Item(5) = ""
                dtMain.Rows(i).Item(6) = ""
                dtMain.Rows(i).Item(7) = ""
                dtMain.Rows(i).Item(8) = ""
                dtMain.Rows(i).Item(9) = ""
            End If
            i = i + 1
        End While
        dr = Nothing
    End Sub
End Module
