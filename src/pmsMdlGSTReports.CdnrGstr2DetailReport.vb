' Builds a detail table of debit notes raised against purchase invoices, one row per note,
' original invoice, rate and ITC eligibility, with taxable value and the integrated, central,
' state/UT and cess amounts. MR_CDNRGST2 first reads the tax ledger accounts and turns them into
' Access SQL sum expressions. It then nests three SELECTs over the Debit tables and stores the
' result in gsthsn as "CDNR DETAIL". When pflag is set, it copies those rows into dtMain and
' writes totals into dtMain row 1. MR_CDNRCOLUMNGST2 gives a table the thirteen generic columns
' that such a layout uses.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports System.IO.Compression
Partial Module pmsMdlGSTReports

    '-----------------------------------
    'PRIVATE FUNCTIONS
    '-----------------------------------
    Private Sub MR_CDNRGST2(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal pflag As Boolean = False)
        ' Any failing statement is skipped and the next one runs. A failed fill or lookup leaves
        ' the variable as it was, such as an empty table or an empty string, instead of stopping
        ' the report.
        On Error Resume Next
        Dim dtSales As New DataTable
        Dim dtPurchase As New DataTable
        Dim dtCollection As New DataTable
        Dim dtPayment As New DataTable
        Dim rowAdv As DataRow
        Dim rowindex2, rowindex3 As Integer
        Dim asSql As String
        Dim DtTp1 As New DataTable
        Dim DtTp2 As New DataTable
        Dim dtparty As New DataTable
        Dim dtcompany As New DataTable
        Dim sCGST, sSGST, sIGST, sCESS, sCol, sCol10, sGR, sOnAmtCol, sCol3, sCol2, sCol5, sCol4, sColCess As String
        Dim RowIndex4 As Integer = 0
        Dim sPCode, rowcnt2, rowcnt6 As Int64
        Dim sCol6, sCol7, sCol8, sCol9, SResult, AS_sql As String
        Dim dtTPS As New DataTable
        Dim SalesTaxAmt, PurTaxAmt, SalesTaxAmt2, PurTaxAmt2 As Double
        Dim SalesTaxAmt3 As Double = 0
        Dim SalesTaxAmt4 As Double = 0
        Dim PurTaxAmt3 As Double = 0

        DtTp1 = pmsFillTable("Select * from taxplan", asCon)
        DtTp2 = pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = pmsFillTable("select * from Party", asCon)
        dtcompany = pmsFillTable("select * from Company", asCon)
        Dim sGSTIN As String = ""
        ' The query's date range always comes from P_Dt1 and P_Dt2, so the FromDate and ToDate
        ' arguments have no effect.
        FromDate = CType(P_Dt1, Date)
        ToDate = CType(P_Dt2, Date)
        Dim Psresult = 0
        'Sales nd return fill
        Dim dtcdnot As New DataTable
        Dim dtsale As New DataTable
        Dim dtreturn, DTPAY, DTRecei As New DataTable
        sCGST = "[CGST]" : sSGST = "[SGST]" : sIGST = "[IGST]" : sCESS = "[CESS]"
        rowcnt2 = 0 : rowcnt6 = 0
        ' Lists every account of type 20 with its tax percent and GST type. The order by pcode and
        ' percent puts the rows of one ledger together, which the skip test below relies on.
        asSql = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
        dtcdnot = pmsFillTable(asSql, asCon)
        If dtcdnot.Rows.Count > 0 Then
            ' rowcnt2 counts positive-rate gsttype 2 accounts and rowcnt6 counts positive-rate
            ' gsttype 0 accounts. Both feed the taxable-value rule further down.
            rowcnt2 = dtcdnot.Select("gsttype=2 and percent>0").Length
            rowcnt6 = dtcdnot.Select("gsttype=0 and percent>0").Length
            Dim i5 As Integer = 0
            While i5 <= dtcdnot.Rows.Count - 1
                ' A row is skipped when MR_SameLedgerAsRowBefore returns True for it. Each other
                ' row adds its account once to the expressions.
                If MR_SameLedgerAsRowBefore(dtcdnot, i5) Then
                    i5 = i5 + 1
                    Continue While
                End If
                sCol3 = dtcdnot.Rows(i5)("pname").ToString
                ' Dots become "@" and spaces are dropped to form the per-account column names. For
                ' example, pcode 105 with name "Out. CGST" gives [105_Out@CGST] for tax and
                ' [105_ON_AMT_Out@CGST] for its base.
                sCol3 = sCol3.Replace(".", "@").Replace(" ", "")
                sPCode = Val(dtcdnot.Rows(i5)("pcode").ToString)
                If Not IsDBNull(dtcdnot.Rows(i5)("gsttype")) Then
                    ' Each account's tax column is added to the sum for its GST type: 0 to sCol5,
                    ' 2 to sCol2, 1 to sCol4 and 4 to sColCess. Each term is wrapped in iif(... is
                    ' null,0,...), so an account with no amounts adds 0 and does not turn the
                    ' whole sum null.
                    If dtcdnot.Rows(i5)("gsttype") = 0 Then
                        If sCol5 = "" Then
                            sCol5 = "iif(SUM([" & sPCode & "_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"

                        Else
                            sCol5 = sCol5 & "+" & "iif(SUM([" & sPCode & "_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"
                        End If
                    End If
                    If dtcdnot.Rows(i5)("gsttype") = 2 Then
                        If sCol2 = "" Then
                            sCol2 = "iif(SUM([" & sPCode & "_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"
                        Else
                            sCol2 = sCol2 & "+" & "iif(SUM([" & sPCode & "_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"
                        End If
                    End If
                    If dtcdnot.Rows(i5)("gsttype") = 1 Then
                        If sCol4 = "" Then
                            sCol4 = "iif(SUM([" & sPCode & "_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"
                        Else
                            sCol4 = sCol4 & "+" & "iif(SUM([" & sPCode & "_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"
                        End If

                    End If
                    If dtcdnot.Rows(i5)("gsttype") = 4 Then
                        If sColCess = "" Then
                            sColCess = "iif(SUM([" & sPCode & "_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"
                        Else
                            sColCess = sColCess & "+" & "iif(SUM([" & sPCode & "_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"
                        End If

                    End If
                End If
                sOnAmtCol = "[ON AMT(T)]"

                ' sCol collects the ON_AMT base columns that make up the taxable value. An empty
                ' sCol marks the first account that qualifies, which starts the expression without
                ' a leading "+".
                If sCol = "" Then
                    sGR = "iif(SUM([" & sPCode & "_" & sCol3 & "])is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"
                    If Not IsDBNull(dtcdnot.Rows(i5)("gsttype")) Then
                        ' Every gsttype 0 account adds its base when there is no positive-rate
                        ' gsttype 2 account but at least one gsttype 0. Otherwise only gsttype 1
                        ' and 2 accounts, zero-percent gsttype 0 accounts and accounts with no
                        ' structure add to the taxable value.
                        If (dtcdnot.Rows(i5)("gsttype")) = 2 Or (dtcdnot.Rows(i5)("gsttype")) = 1 Or ((dtcdnot.Rows(i5)("gsttype")) = 0 And rowcnt2 = 0 And rowcnt6 >= 1) Then
                            sCol = "iif(SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]))"
                        Else
                            If Val(dtcdnot.Rows(i5)("gsttype").ToString) = 0 And Val(dtcdnot.Rows(i5)("percent").ToString) = 0 Then
                                sCol = "iif(SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]))"
                            End If
                        End If
                    Else
                        ' An account with no structure row, so a null gsttype, always adds its
                        ' base.
                        sCol = "iif(SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]))"
                    End If
                Else
                    sGR = sGR & "+" & "iif(SUM([" & sPCode & "_" & sCol3 & "])is null,0,SUM([" & sPCode & "_" & sCol3 & "]))"
                    If Not IsDBNull(dtcdnot.Rows(i5)("gsttype")) Then
                        If (dtcdnot.Rows(i5)("gsttype")) = 2 Or (dtcdnot.Rows(i5)("gsttype")) = 1 Or ((dtcdnot.Rows(i5)("gsttype")) = 0 And rowcnt2 = 0 And rowcnt6 >= 1) Then
                            sCol = sCol & "+" & "iif(SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]))"
                        Else
                            If Val(dtcdnot.Rows(i5)("gsttype").ToString) = 0 And Val(dtcdnot.Rows(i5)("percent").ToString) = 0 Then
                                sCol = sCol & "+" & "iif(SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]))"
                            End If
                        End If
                    Else
                        sCol = sCol & "+" & "iif(SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]) is null,0,SUM([" & sPCode & "_" & "ON_AMT_" & sCol3 & "]))"
                    End If
                End If

                i5 = i5 + 1
            End While
            ' Structure names become the column aliases for each GST type. If several structures
            ' share a type, the last row read wins. If a type has no structure, it keeps its
            ' default name, such as [CGST].
            asSql = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            dtcdnot = pmsFillTable(asSql, asCon)
            If dtcdnot.Rows.Count > 0 Then
                Dim i2 As Integer = 0
                Do While i2 <= dtcdnot.Rows.Count - 1
                    If Not IsDBNull(dtcdnot.Rows(i2)("gsttype")) Then
                        If dtcdnot.Rows(i2)("gsttype") = 0 Then
                            sSGST = "[" & dtcdnot.Rows(i2)("StructureName").ToString & "]"
                        End If
                        If dtcdnot.Rows(i2)("gsttype") = 2 Then
                            sCGST = "[" & dtcdnot.Rows(i2)("StructureName").ToString & "]"
                        End If
                        If dtcdnot.Rows(i2)("gsttype") = 1 Then
                            sIGST = "[" & dtcdnot.Rows(i2)("StructureName").ToString & "]"
                        End If
                        If dtcdnot.Rows(i2)("gsttype") = 4 Then
                            sCESS = "[" & dtcdnot.Rows(i2)("StructureName").ToString & "]"
                        End If
                    End If
                    i2 = i2 + 1
                Loop
            End If

            ' With no accounts of a type, the column is the constant 0. sCol6 is a String, so
            ' assigning 0 stores "0" and the outer SUM level also yields 0.
            If sCol2 = "" Then
                sCol2 = "0 AS " & sCGST
                sCol6 = 0
            Else
                sCol2 = "(" & sCol2 & ")" & " AS " & sCGST
                sCol6 = "SUM(" & sCGST & ")"
            End If
            If sCol5 = "" Then
                sCol5 = "0 AS " & sSGST
                sCol7 = 0
            Else
                sCol5 = "(" & sCol5 & ")" & " AS " & sSGST
                sCol7 = "SUM(" & sSGST & ")"
            End If
            If sCol4 = "" Then
                sCol4 = "0 AS " & sIGST
                sCol8 = 0
            Else
                sCol4 = "(" & sCol4 & ")" & " AS " & sIGST
                sCol8 = "SUM(" & sIGST & ")"
            End If
            If sColCess = "" Then
                sColCess = "0 AS " & sCESS
                sCol9 = 0
            Else
                sColCess = "(" & sColCess & ")" & " AS " & sCESS
                sCol9 = "SUM(" & sCESS & ")"
            End If


            ' The taxable base is named [ON AMT(T)], and sCol10 sums it at the middle query level.
            sCol = "(" & sCol & ")" & " AS " & sOnAmtCol
            sCol10 = "SUM(" & sOnAmtCol & ")"
        End If

        'By batchwise
        SResult = "Select bstno as [GSTIN of Supplier] ,invno as [Note/Refund Voucher Number],invdate,RetInvno as [Invoice/Advance Payment Voucher Number],RetInvDate," _
            & " gross as [Note/Refund Voucher Value],[Supply Type],mrsql4.taxwprcnt as [Rate], " & sCol10 & " as [Taxable Value2],"
        ' The middle query sums the inner per-line tax columns for each note, original invoice,
        ' rate, supply type, product type and ITC flag. sCol6 to sCol9 refer to the inner aliases
        ' built above.
        SResult = SResult & sCol8 & " as [Integrated Tax Paid2], "
        SResult = SResult & sCol6 & " as [Central Tax Paid2], "
        SResult = SResult & sCol7 & " as [State/UT Tax Paid2], "
        ' An itc value of 0 or 1 is eligible: producttype 'S' gives 'Input services' and any other
        ' type gives 'Inputs'. Any other itc value gives 'Ineligible'.
        SResult = SResult & sCol9 & " as [Cess Paid2],iif(itc=0 or itc=1,iif(producttype='G','Inputs',iif(producttype='S','Input services','Inputs')),'Ineligible')" _
            & " as [Eligibility For ITC],"
        ' The availed ITC columns reuse the same sums as the tax paid columns, so the two sets of
        ' amounts always match.
        SResult = SResult & sCol8 & " as [Availed ITC Integrated Tax2], "
        SResult = SResult & sCol6 & " as [Availed ITC Central Tax2], "
        SResult = SResult & sCol7 & " as [Availed ITC State/UT Tax2], "
        SResult = SResult & sCol9 & " as [Availed ITC Cess2],csno"
        ' The inner query gives one row per debit-note line. Supply Type is 'Intra State' when the
        ' party's state code equals the state code in the first Company row, and 'Inter State'
        ' otherwise.
        SResult = SResult & "  from(  Select distinct 'S' as doctype, Debit.creditno as invno,'' as seriesname,Debit.csno ,Debit.creditdate as invdate, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, Debit.gross,product.pno1 as ProductCode,  product.pname as ProductName,product.producttype,product.itc,unit.unitname,iif((Party.STATECODE = '" & dtcompany.Rows(0)("STATECODE") & "'),'Intra State','Inter State') as [Supply Type], " _
            & " IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE,  DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, " _
            & " '' as StateType, Debitdetail.quantity ,  " _
            & " Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , Debitdetail.discount as discountrs,purchase.sno as RetInvno,purchase.sdate as RetInvDate, '0.00' as DisForNet, "

        ' Detail lines are matched to tax rows by note, product, batch and position, with a null
        ' position treated as 0. The original purchase is found by comparing the concatenated
        ' invoice number and date.
        SResult = SResult & sCol & "," & sCol2 & "," & sCol5 & "," & sCol4 & "," & sColCess & " from (((((( Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN" _
            & " StateMaster On party.STATECODE = StateMaster.StateCode)  left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))  " _
            & " left join product On Debitdetail.pno1=product.pno1) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit] on product.unit=[unit].unitno where party.bstno <> '' " _
            & " and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and Debit.Creditdate " _
            & "between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and Product.itc<>2 AND Debitdetail.quantity>0 " _
            & " group by Debit.creditno,Debit.csno ,Debit.creditdate, Debit.pcode , party.pname , party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, Debit.gross,product.pno1,  Product.pname,product.producttype,product.itc,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos," _
            & "purchase.sno,purchase.sdate, product.producttype,product.gstProdCategory, Debitdetail.batchno," _
            & " Debitdetail.quantity ,  Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount ) As mrsql3 left join (Select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) As taxwprcnt " _
            & " from (  Select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " _
            & " ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " _
            & " group by bstno ,invno,invdate,RetInvno,RetInvdate, gross,csno,producttype,itc,[Supply Type],mrsql4.taxwprcnt"

        ' The outer query adds the fixed values 'N', 'D' and '01-Sales Return' and shows dates as
        ' dd-MMM-yy. A missing original invoice date becomes an empty string. It sums the middle
        ' rows again per note, invoice and rate, so product type no longer splits the rows.
        AS_sql = "Select [GSTIN of Supplier] ,[Note/Refund Voucher Number],Format(invdate,'dd-MMM-yy') as [Note/Refund Voucher date]," _
            & "[Invoice/Advance Payment Voucher Number],iif(RetInvDate is not null,Format(RetInvDate,'dd-MMM-yy'),'') as [Invoice/Advance Payment Voucher date],'N' as [Pre GST],'D' as [Document Type],'01-Sales Return' as [Reason For Issuing document],[Supply Type], [Note/Refund Voucher Value], " _
            & "[Rate], sum([Taxable Value2]) as [Taxable Value],sum([Integrated Tax Paid2]) as [Integrated Tax Paid], sum([Central Tax Paid2]) as [Central Tax Paid], " _
            & "sum([State/UT Tax Paid2]) as [State/UT Tax Paid],  sum([Cess Paid2]) as [Cess Paid],[Eligibility For ITC],sum([Availed ITC Integrated Tax2]) as [Availed ITC Integrated Tax], " _
            & "sum([Availed ITC Central Tax2]) as [Availed ITC Central Tax],  sum([Availed ITC State/UT Tax2]) as [Availed ITC State/UT Tax], " _
            & "sum([Availed ITC Cess2]) as [Availed ITC Cess],csno from( " & SResult & ")  " _
            & "group by [GSTIN of Supplier] ,[Note/Refund Voucher Number],invdate,[Invoice/Advance Payment Voucher Number]," _
            & "RetInvDate, [Note/Refund Voucher Value],[Supply Type], [Rate],[Eligibility For ITC],csno order by invdate,csno,[Rate],RetInvDate,[Invoice/Advance Payment Voucher Number]"

        ' The table is cleared and replaced before the fill, so no columns or rows from an earlier
        ' use remain.
        dtCollection.Clear()
        dtCollection.Columns.Clear()
        dtCollection.Dispose()
        dtCollection = New DataTable
        dtCollection = pmsFillTable(AS_sql, asCon)
        ' The last column is csno, which is needed only for grouping and ordering, so it is
        ' removed before the table is stored or copied.
        dtCollection.Columns.RemoveAt(dtCollection.Columns.Count - 1)
        For Each dr As DataRow In dtCollection.Rows
            For Each dc As DataColumn In dtCollection.Columns
                ' Null strings become empty and null Doubles become 0, so the copy and the totals
                ' below never see DBNull.
                If dc.DataType Is GetType(String) AndAlso IsDBNull(dr(dc)) Then
                    dr(dc) = String.Empty
                ElseIf dc.DataType Is GetType(Double) AndAlso IsDBNull(dr(dc)) Then
                    dr(dc) = 0
                End If
            Next
        Next

        dtCollection.TableName = "CDNR DETAIL"
        ' gsthsn must not already hold a table named "CDNR DETAIL", because a DataSet rejects
        ' duplicate table names.
        gsthsn.Tables.Add(dtCollection)
        If pflag = True Then
            ' This blank row lands at index 2 only if dtMain already holds two rows, a heading row
            ' and the totals row 1. Detail rows therefore start at index 3.
            rowAdv = dtMain.NewRow
            dtMain.Rows.Add(rowAdv)
            dtCollection.Dispose()
            dtCollection = New DataTable
            If gsthsn.Tables.Contains("CDNR DETAIL") = True Then
                dtCollection = gsthsn.Tables("CDNR DETAIL")
                For rowcnt4 As Integer = 0 To dtCollection.Rows.Count - 1
                    rowAdv = dtMain.NewRow
                    dtMain.Rows.Add(rowAdv)
                    For colcnt4 As Integer = 0 To dtCollection.Columns.Count - 1
                        ' Columns are copied by position. dtMain must have at least as many
                        ' columns as the detail table.
                        dtMain.Rows(rowcnt4 + 3).Item(colcnt4) = dtCollection.Rows(rowcnt4).Item(colcnt4)
                        ' Positions 9, 11 and 12 are the note value, taxable value and integrated
                        ' tax. They are stored as text with two decimals, for example 1234.5
                        ' becomes "1234.50".
                        If colcnt4 = 9 Or colcnt4 = 11 Or colcnt4 = 12 Then
                            dtMain.Rows(rowcnt4 + 3).Item(colcnt4) = Format(Val(dtMain.Rows(rowcnt4 + 3).Item(colcnt4).ToString), "########0.00")
                        End If
                    Next colcnt4
                Next rowcnt4

                dtTPS.Dispose()
                dtTPS = New DataTable
                ' ToTable(True, ...) keeps distinct values only, so RowIndex4 counts suppliers and
                ' not rows.
                dtTPS = dtCollection.DefaultView.ToTable(True, "GSTIN of Supplier")
                RowIndex4 = dtTPS.Rows.Count
                dtTPS.Dispose()
                dtTPS = New DataTable
                dtTPS = dtCollection.DefaultView.ToTable(True, "Note/Refund Voucher Number")
                rowindex2 = dtTPS.Rows.Count
                dtTPS.Dispose()
                dtTPS = New DataTable
                dtTPS = dtCollection.DefaultView.ToTable(True, "Invoice/Advance Payment Voucher Number")
                rowindex3 = dtTPS.Rows.Count
                dtTPS.Dispose()
                dtTPS = New DataTable
                ' A note's value repeats on each of its rate rows. Summing over distinct note and
                ' value pairs counts each note once. For example, a note of 1180 split over 5% and
                ' 18% rows adds 1180, not 2360.
                dtTPS = dtCollection.DefaultView.ToTable(True, "Note/Refund Voucher Number", "Note/Refund Voucher Value")
                ' Compute returns DBNull on an empty table, and Val of its empty text gives 0.
                SalesTaxAmt = Val(dtTPS.Compute("sum([Note/Refund Voucher Value])", "").ToString)
                SalesTaxAmt2 = Val(dtCollection.Compute("sum([Taxable Value])", "").ToString)
                SalesTaxAmt3 = Val(dtCollection.Compute("sum([Integrated Tax Paid])", "").ToString)
                SalesTaxAmt4 = Val(dtCollection.Compute("sum([Central Tax Paid])", "").ToString)
                PurTaxAmt2 = Val(dtCollection.Compute("sum([State/UT Tax Paid])", "").ToString)
                PurTaxAmt3 = Val(dtCollection.Compute("sum([Cess Paid])", "").ToString)

                ' Row 1 receives the summary: the supplier, note and invoice counts, then the
                ' formatted sums. The tax sums are written a second time at positions 18 to 21 for
                ' the availed ITC columns.
                dtMain.Rows(1).Item(1) = RowIndex4
                dtMain.Rows(1).Item(2) = rowindex2
                dtMain.Rows(1).Item(4) = rowindex3
                dtMain.Rows(1).Item(10) = Format(SalesTaxAmt, "#########0.00")
                dtMain.Rows(1).Item(12) = Format(SalesTaxAmt2, "#########0.00")
                dtMain.Rows(1).Item(13) = Format(SalesTaxAmt3, "#########0.00")
                dtMain.Rows(1).Item(14) = Format(SalesTaxAmt4, "#########0.00")
                dtMain.Rows(1).Item(15) = Format(PurTaxAmt2, "#########0.00")
                dtMain.Rows(1).Item(16) = Format(PurTaxAmt3, "#########0.00")
                dtMain.Rows(1).Item(18) = Format(SalesTaxAmt3, "#########0.00")
                dtMain.Rows(1).Item(19) = Format(SalesTaxAmt4, "#########0.00")
                dtMain.Rows(1).Item(20) = Format(PurTaxAmt2, "#########0.00")
                dtMain.Rows(1).Item(21) = Format(PurTaxAmt3, "#########0.00")
                ' These accumulators are cleared after the totals row is written.
                SalesTaxAmt2 = 0
                PurTaxAmt = 0
                SalesTaxAmt3 = 0
                SalesTaxAmt4 = 0
                PurTaxAmt2 = 0
                PurTaxAmt3 = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds thirteen columns of type Object, a title column for the 6C summary and A1 to A12, so
    ''' any mix of text and numbers can share a column. Calling it twice on the same table fails on
    ''' the duplicate names, and On Error Resume Next skips those failures.
    ''' </summary>
    Private Sub MR_CDNRCOLUMNGST2(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For CDNR(6C)", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A1", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A2", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A3", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A4", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A5", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A6", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A7", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A8", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A9", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A10", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A11", (GetType(Object))))
        dtAdv.Columns.Add(New DataColumn("A12", (GetType(Object))))
    End Sub

End Module
