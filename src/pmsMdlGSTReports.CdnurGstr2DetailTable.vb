' Builds the GSTR-2 detail table of debit notes issued to unregistered parties, labelled as sales
' returns and stored as "CDNUR DETAIL", and can also copy it into a summary grid with totals.
' MR_CDNURGST2 first reads the tax ledger accounts to build SQL expressions that sum per-ledger
' tax and taxable-amount columns. It names those expressions after the tax structures and nests
' them in an Access query over the debit note tables. The filled table is added to gsthsn, and the
' copy into dtMain is read back from there. MR_CDNURCOLUMNGST2 adds the columns of a grid for this
' summary.
Imports System.Data.OleDb
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' When pflag is True, dtMain must hold two rows on entry. Row 1 receives the totals, one blank
    ''' row is appended, and detail row i goes to index i + 3. The FromDate and ToDate arguments are
    ''' overwritten below before they are used.
    ''' </summary>
    Private Sub MR_CDNURGST2(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal pflag As Boolean = False)
        ' A failing statement is skipped and the next one runs, so a failed fill or lookup leaves
        ' earlier values in place and the report does not stop.
        On Error Resume Next
        Dim dtproduct As New DataTable
        Dim dtTaxScheme As New DataTable
        Dim dtType As New DataTable
        Dim dtTransport As New DataTable
        Dim strsql As String
        Dim drMain As DataRow
        Dim F21, F31 As Integer
        Dim query As String
        Dim TaxplanDt As New DataTable
        Dim TaxplanstructureDt As New DataTable
        Dim PartyDt As New DataTable
        Dim CompDt As New DataTable
        Dim csgsttype, sgsttype, igsttype, cesstype As String
        Dim sumcsgstamount1, igstcheck, cesscheck As String
        Dim sumonamount As String
        Dim acheck2 As String
        Dim sumcsgstamount2 As String
        Dim sumsgstamount As String
        Dim sumigstamount As String
        Dim sumcessamount As String
        Dim pdifff As Integer = 0
        Dim k, y As Long
        Dim ch1, asql, ch2, acheck1 As String
        Dim dtpur As New DataTable
        Dim F11 As Double = 0
        Dim F12 As Double = 0
        Dim F13 As Double = 0
        Dim F23 As Double = 0
        Dim F33 As Double = 0
        Dim F43 As Double = 0
        Dim F53 As Double = 0
        ' Of these four tables, only CompDt is read further down, for the company's state code
        ' that decides Intra State versus Inter State.
        TaxplanDt = pmsFillTable("Select * from taxplan", asCon)
        TaxplanstructureDt = pmsFillTable("select * from taxplanstructure", asCon)
        PartyDt = pmsFillTable("select * from Party", asCon)
        CompDt = pmsFillTable("select * from Company", asCon)
        Dim partycode As String = ""
        ' The dates are written into the query as #MM/dd/yyyy# Access literals, which are read
        ' month first whatever the locale.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)
        Dim displayflag As Object = 0
        Dim igstamount As Object = 0
        Dim pdt1 As New DataTable
        Dim pdt2 As New DataTable
        Dim pdt3 As New DataTable
        Dim pdt4 As New DataTable
        Dim pdt5 As New DataTable
        csgsttype = "[CGST]"
        sgsttype = "[SGST]"
        igsttype = "[IGST]"
        cesstype = "[CESS]"
        Dim rowoursCGST As DataRow()
        Dim rowoursSGST As DataRow()
        k = 0 : y = 0
        ' Tax ledger accounts are party rows with accounttype 20, listed with their tax plan
        ' percent and GST type and sorted by pcode and percent. The loop below skips a row when
        ' MR_SameLedgerAsRowBefore returns True for it, so only the remaining rows add terms.
        query = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
        dtpur = pmsFillTable(query, asCon)
        If dtpur.Rows.Count > 0 Then
            ' k counts type 2 rows with a nonzero percent and y counts type 0 rows with a nonzero
            ' percent. Together they decide whether type 0 ledgers feed the taxable amount.
            rowoursCGST = dtpur.Select("gsttype=2 and percent>0")
            k = rowoursCGST.Length
            rowoursSGST = dtpur.Select("gsttype=0 and percent>0")
            y = rowoursSGST.Length
            pdifff = 0
            Do While pdifff <= (dtpur.Rows.Count - 1)
                If MR_SameLedgerAsRowBefore(dtpur, pdifff) Then
                    pdifff = pdifff + 1
                    Continue Do
                End If
                ch1 = dtpur.Rows(pdifff)("pname").ToString
                ' Column names in the debit tax data are built as pcode, underscore, then the
                ' ledger name with dots turned into @ and spaces dropped. For example, pcode 101
                ' and name "Out C.GST" give [101_Out@CGST] and [101_ON_AMT_Out@CGST].
                ch1 = ch1.Replace(".", "@").Replace(" ", "")
                ' Despite its name, this holds Val of the ledger's pcode, which is the numeric
                ' prefix of the column names, not a percent.
                Dim taxpercent As Long = Val(dtpur.Rows(pdifff)("pcode").ToString)
                ' Each GST type collects its own sum: type 0 into acheck1, type 2 into
                ' sumcsgstamount1, type 1 into igstcheck and type 4 into cesscheck. The iif
                ' wrapper turns a null SUM into 0, so adding terms in Access never yields null.
                If IsDBNull(dtpur.Rows(pdifff)("gsttype")) = False Then
                    If dtpur.Rows(pdifff)("gsttype") = 0 Then
                        If acheck1 = "" Then
                            acheck1 = "iif(SUM([" & taxpercent & "_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                        Else
                            acheck1 = acheck1 & "+iif(SUM([" & taxpercent & "_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                        End If
                    End If
                    If dtpur.Rows(pdifff)("gsttype") = 2 Then
                        If sumcsgstamount1 = "" Then
                            sumcsgstamount1 = "iif(SUM([" & taxpercent & "_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                        Else
                            sumcsgstamount1 = sumcsgstamount1 & "+iif(SUM([" & taxpercent & "_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                        End If
                    End If
                    If dtpur.Rows(pdifff)("gsttype") = 1 Then
                        If igstcheck = "" Then
                            igstcheck = "iif(SUM([" & taxpercent & "_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                        Else
                            igstcheck = igstcheck & "+iif(SUM([" & taxpercent & "_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                        End If
                    End If
                    If dtpur.Rows(pdifff)("gsttype") = 4 Then
                        If cesscheck = "" Then
                            cesscheck = "iif(SUM([" & taxpercent & "_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                        Else
                            cesscheck = cesscheck & "+iif(SUM([" & taxpercent & "_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                        End If
                    End If
                End If
                ch2 = "[ON AMT(T)]"
                ' The taxable amount takes the ON_AMT column of a ledger whose GST type is null, 1
                ' or 2. A type 0 ledger counts only when no nonzero type 2 ledger exists and at
                ' least one nonzero type 0 does, or when its own percent is 0. Type 4 never adds.
                ' For example, with a 9% type 2 ledger and a 9% type 0 ledger, k is 1, so only the
                ' type 2 ledger's base is added. While asql is still empty, a qualifying row
                ' starts the expression instead of appending to it.
                If asql = "" Then
                    acheck2 = "iif(SUM([" & taxpercent & "_" & ch1 & "])is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                    If IsDBNull(dtpur.Rows(pdifff)("gsttype")) = False Then       ' Purchase of non-GST product
                        If (dtpur.Rows(pdifff)("gsttype") = 2 Or dtpur.Rows(pdifff)("gsttype") = 1 Or (dtpur.Rows(pdifff)("gsttype") = 0 And k = 0 And y >= 1)) Then
                            asql = "iif(SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]))"
                        ElseIf Val(dtpur.Rows(pdifff)("gsttype").ToString) = 0 And Val(dtpur.Rows(pdifff)("percent").ToString) = 0 Then
                            asql = "iif(SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]))"
                        End If

                    Else
                        asql = "iif(SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]))"
                    End If
                Else
                    acheck2 = acheck2 & "+iif(SUM([" & taxpercent & "_" & ch1 & "])is null,0,SUM([" & taxpercent & "_" & ch1 & "]))"
                    If IsDBNull(dtpur.Rows(pdifff)("gsttype")) = False Then       ' Purchase of non-GST product
                        If (dtpur.Rows(pdifff)("gsttype") = 2 Or dtpur.Rows(pdifff)("gsttype") = 1 Or (dtpur.Rows(pdifff)("gsttype") = 0 And k = 0 And y >= 1)) Then
                            asql = asql & "+iif(SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]))"
                        ElseIf Val(dtpur.Rows(pdifff)("gsttype").ToString) = 0 And Val(dtpur.Rows(pdifff)("percent").ToString) = 0 Then
                            asql = asql & "+iif(SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]))"
                        End If
                    Else
                        asql = asql & "+iif(SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]) is null,0,SUM([" & taxpercent & "_ON_AMT_" & ch1 & "]))"
                    End If
                End If
                pdifff = pdifff + 1
            Loop
            ' Each GST type's structure name becomes the alias of its tax column. If several
            ' structures share a type, the last row read wins; a type with no structure keeps the
            ' bracketed default set above.
            query = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            dtpur = pmsFillTable(query, asCon)
            If dtpur.Rows.Count > 0 Then
                pdifff = 0
                Do While pdifff <= (dtpur.Rows.Count - 1)
                    If IsDBNull(dtpur.Rows(pdifff)("gsttype")) = False Then
                        If dtpur.Rows(pdifff)("gsttype") = 0 Then
                            sgsttype = "[" & dtpur.Rows(pdifff)("StructureName").ToString & "]"
                        End If
                        If dtpur.Rows(pdifff)("gsttype") = 2 Then
                            csgsttype = "[" & dtpur.Rows(pdifff)("StructureName").ToString & "]"
                        End If
                        If dtpur.Rows(pdifff)("gsttype") = 1 Then
                            igsttype = "[" & dtpur.Rows(pdifff)("StructureName").ToString & "]"
                        End If
                        If dtpur.Rows(pdifff)("gsttype") = 4 Then
                            cesstype = "[" & dtpur.Rows(pdifff)("StructureName").ToString & "]"
                        End If
                    End If
                    pdifff = pdifff + 1
                Loop
            End If
            ' A type with no ledgers becomes a literal 0 column with an outer total of plain 0, so
            ' the query still has every column. Otherwise the inner expression is aliased with the
            ' structure name and the outer level sums that alias. For example, structure "CGST"
            ' for type 2 yields "(...) AS [CGST]" and "SUM([CGST])".
            If sumcsgstamount1 = "" Then
                sumcsgstamount1 = "0 AS " & csgsttype & ""
                sumcsgstamount2 = 0
            Else
                sumcsgstamount1 = "(" & sumcsgstamount1 & ") AS " & csgsttype & ""
                sumcsgstamount2 = "SUM(" & csgsttype & ")"
            End If
            If acheck1 = "" Then
                acheck1 = "0 AS " & sgsttype & ""
                sumsgstamount = 0
            Else
                acheck1 = "(" & acheck1 & ") AS " & sgsttype & ""
                sumsgstamount = "SUM(" & sgsttype & ")"
            End If
            If igstcheck = "" Then
                igstcheck = "0 AS " & igsttype & ""
                sumigstamount = 0
            Else
                igstcheck = "(" & igstcheck & ") AS " & igsttype & ""
                sumigstamount = "SUM(" & igsttype & ")"
            End If
            If cesscheck = "" Then
                cesscheck = "0 AS " & cesstype & ""
                sumcessamount = 0
            Else
                cesscheck = "(" & cesscheck & ") AS " & cesstype & ""
                sumcessamount = "SUM(" & cesstype & ")"
            End If
            ' The summed taxable amount is exposed as [ON AMT(T)] so the next level can total it.
            asql = "(" & asql & ") AS " & ch2 & ""
            sumonamount = "SUM(" & ch2 & ")"
        End If
        ' mrsql3 takes debit notes in the date range whose party has no bstno. It skips products
        ' with itc 2, a GST category other than 0, 1 or null, or zero quantity. Detail rows match
        ' on note, product, batch and position, with null positions treated as 0, and the purchase
        ' is found by joining return invoice number and date into one string. mrsql4 gives [Rate]
        ' as the summed percent of type 0, 1 and 2 tax plans per tax name, leaving cess out. This
        ' level sums per note, purchase, product type, ITC flag and rate; the Availed ITC columns
        ' repeat the Paid sums.
        strsql = "Select invno as [Note/Voucher Number],invdate,RetInvno as [Invoice/Advance Payment Voucher Number],RetInvDate, gross as [Note/Voucher Value],[Supply Type],mrsql4.taxwprcnt as [Rate], " _
            & sumonamount & " as [Taxable Value2]," & sumigstamount & " as [Integrated Tax Paid2], " _
            & sumcsgstamount2 & " as [Central Tax Paid2], " & sumsgstamount & " as [State/UT Tax Paid2], " _
            & sumcessamount & " as [Cess Paid2]," _
            & "iif(itc=0 or itc=1,iif(producttype='G','Inputs',iif(producttype='S','Input services','Inputs')),'Ineligible') as [Eligibility For ITC]," _
            & sumigstamount & " as [Availed ITC Integrated Tax2], " _
            & sumcsgstamount2 & " as [Availed ITC Central Tax2], " _
            & sumsgstamount & " as [Availed ITC State/UT Tax2], " _
            & sumcessamount & " as [Availed ITC Cess2],csno " _
            & " from( " _
            & " Select distinct 'S' as doctype, Debit.creditno as invno,'' as seriesname,Debit.csno ,Debit.creditdate as invdate, Debit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, Debit.gross,product.pno1 as ProductCode, " _
            & " product.pname as ProductName,product.producttype,product.itc,unit.unitname,iif((Party.STATECODE = '" & CompDt.Rows(0)("STATECODE") & "'),'Intra State','Inter State') as [Supply Type], " _
            & " IIF(Product.prodpack is null or product.prodpack='','BLANK',product.prodpack) as HSNCODE, " _
            & " DebitDETAIL.taxtype as TAXPER ,Debit_taxac.prodpos,Debitdetail.productpos, product.producttype,product.gstProdCategory, Debitdetail.batchno, " _
            & " '' as StateType, Debitdetail.quantity ,  " _
            & " Debitdetail.quantityfree as freequantity , 0 as repqty, Debitdetail.taxamount as tax , Debitdetail.discount as discountrs,purchase.sno as RetInvno,purchase.sdate as RetInvDate, '0.00' as DisForNet, " _
            & asql & "," & sumcsgstamount1 & "," & acheck1 & "," & igstcheck & "," & cesscheck _
            & " from (((((( " _
            & "(Select * from Debit WHERE Debit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#) as Debit left join Debit_TaxAc On Debit.Creditno=Debit_TaxAc.invno )left join party On Debit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " _
            & " left JOIN DebitDETAIL On (Debit_TAXaC.INVNO=DebitDETAIL.CreditNO And Debit_TAXaC.PNO1=DebitDETAIL.PNO1 And Debit_TAXaC.BATCHNO=DebitDETAIL.BATCHNO And iif(Debit_taxac.prodpos Is null,0,Debit_taxac.prodpos)=iif(Debitdetail.productpos Is null,0,Debitdetail.productpos)))  " _
            & " left join product On Debitdetail.pno1=product.pno1) left join PURCHASE on (Debitdetail.retinvno & Debitdetail.retinvdate=purchase.invno & purchase.invdate))left join [unit]" _
            & " on product.unit=[unit].unitno where (party.bstno IS NULL OR " _
            & " party.bstno = '')  and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) " _
            & " and Product.itc<>2 AND Debitdetail.quantity>0 " _
            & " group by Debit.creditno,Debit.csno ,Debit.creditdate, Debit.pcode , party.pname , party.bstno, party.STATECODE, " _
            & " StateMaster.StateName, Debit.gross,product.pno1, " _
            & " Product.pname,product.producttype,product.itc,unit.unitname,product.prodpack ,DebitDETAIL.TAXTYPE ,Debit_taxac.prodpos,Debitdetail.productpos,purchase.sno,purchase.sdate, product.producttype,product.gstProdCategory, Debitdetail.batchno, Debitdetail.quantity , " _
            & " Debitdetail.quantityfree , Debitdetail.taxamount , Debitdetail.discount ) As mrsql3 left join (Select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) As taxwprcnt " _
            & " from ( " _
            & " Select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt " _
            & " ,party.pname As tx, " _
            & " taxplanstructure.GSTTYPE from ( " _
            & " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=2 order by orderby) " _
            & " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " _
            & " group by invno,invdate,RetInvno,RetInvdate, gross,csno,producttype,itc,[Supply Type],mrsql4.taxwprcnt"
        ' The outer level formats dates as dd-MMM-yy and adds the fixed columns 'N', 'D',
        ' '01-Sales Return' and 'B2BUR'. It groups again without product type, so lines of goods
        ' and of untyped products, both labelled Inputs, merge into one row. A note with lines at
        ' 5% and 12% still gives two rows.
        Dim sql As String = "Select [Note/Voucher Number],Format(invdate,'dd-MMM-yy') as [Note/Voucher date],[Invoice/Advance Payment Voucher Number],iif(RetInvDate is not null,Format(RetInvDate,'dd-MMM-yy'),'') as [Invoice/Advance Payment Voucher date], " _
            & "'N' as [Pre GST],'D' as [Document Type],'01-Sales Return' as [Reason For Issuing document],[Supply Type],'B2BUR' as [Invoice Type], [Note/Voucher Value], " _
            & "[Rate], sum([Taxable Value2]) as [Taxable Value],sum([Integrated Tax Paid2]) as [Integrated Tax Paid], sum([Central Tax Paid2]) as [Central Tax Paid], sum([State/UT Tax Paid2]) as [State/UT Tax Paid], " _
            & " sum([Cess Paid2]) as [Cess Paid],[Eligibility For ITC],sum([Availed ITC Integrated Tax2]) as [Availed ITC Integrated Tax], sum([Availed ITC Central Tax2]) as [Availed ITC Central Tax], " _
            & " sum([Availed ITC State/UT Tax2]) as [Availed ITC State/UT Tax], sum([Availed ITC Cess2]) as [Availed ITC Cess],csno from( " & strsql & ") " _
            & " group by [Note/Voucher Number],invdate,[Invoice/Advance Payment Voucher Number],RetInvDate, [Note/Voucher Value],[Supply Type], " _
            & "[Rate],[Eligibility For ITC],csno order by invdate,csno,[Rate],RetInvDate,[Invoice/Advance Payment Voucher Number]"

        pdt3.Clear()
        pdt3.Columns.Clear()
        pdt3.Dispose()
        pdt3 = New DataTable
        pdt3 = pmsFillTable(sql, asCon)
        ' csno is needed only for the ordering, so the last column, which is csno, is dropped
        ' after the fill.
        pdt3.Columns.RemoveAt(pdt3.Columns.Count - 1)

        ' Null text becomes an empty string and a null Double becomes 0, so the grid and the
        ' Compute sums below see values instead of DBNull. Columns of other types keep their
        ' nulls.
        For Each dr As DataRow In pdt3.Rows
            For Each col As DataColumn In pdt3.Columns
                If col.DataType = GetType(System.String) AndAlso IsDBNull(dr(col)) Then
                    dr(col) = String.Empty
                ElseIf col.DataType = GetType(System.Double) AndAlso IsDBNull(dr(col)) Then
                    dr(col) = 0
                End If
            Next
        Next

        pdt3.TableName = "CDNUR DETAIL"
        ' The table is stored under this name, and the pflag branch reads it back by that name, so
        ' the copy in dtMain comes from gsthsn.
        gsthsn.Tables.Add(pdt3)
        If pflag = True Then
            ' The summary copy starts with one blank separator row before the detail rows.
            drMain = dtMain.NewRow
            dtMain.Rows.Add(drMain)
            pdt3.Dispose()
            pdt3 = New DataTable
            If gsthsn.Tables.Contains("CDNUR DETAIL") Then
                pdt3 = gsthsn.Tables("CDNUR DETAIL")

                ' Each detail row gets a new dtMain row and is copied cell by cell by position, so
                ' dtMain's column order must follow the outer query's. Index i + 3 addresses the
                ' row just added only if dtMain held two rows before the separator.
                For i As Integer = 0 To pdt3.Rows.Count - 1
                    drMain = dtMain.NewRow
                    dtMain.Rows.Add(drMain)
                    For cols As Integer = 0 To pdt3.Columns.Count - 1
                        dtMain.Rows(i + 3)(cols) = pdt3.Rows(i)(cols)
                        ' Columns 9, 11 and 12 are Note/Voucher Value, Taxable Value and
                        ' Integrated Tax Paid. They are rewritten as text with two decimals, so
                        ' 1180 becomes "1180.00".
                        If cols = 9 Or cols = 11 Or cols = 12 Then
                            dtMain.Rows(i + 3)(cols) = Format(Val(dtMain.Rows(i + 3)(cols).ToString), "########0.00")
                        End If
                    Next
                Next
                dtpur.Dispose()
                dtpur = New DataTable
                ' Counting distinct note numbers and distinct invoice numbers gives the two counts
                ' for the summary row.
                dtpur = pdt3.DefaultView.ToTable(True, "Note/Voucher Number")
                F21 = dtpur.Rows.Count
                dtpur.Dispose()
                dtpur = New DataTable
                dtpur = pdt3.DefaultView.ToTable(True, "Invoice/Advance Payment Voucher Number")
                F31 = dtpur.Rows.Count
                dtpur.Dispose()
                dtpur = New DataTable
                ' The note value repeats on every rate row of a note, so it is summed over
                ' distinct number and value pairs. A note of 1180 split into 5% and 12% rows
                ' counts 1180 once, not 2360.
                dtpur = pdt3.DefaultView.ToTable(True, "Note/Voucher Number", "Note/Voucher Value")
                F12 = Val(dtpur.Compute("sum([Note/Voucher Value])", "").ToString)
                F13 = Val(pdt3.Compute("sum([Taxable Value])", "").ToString)
                F23 = Val(pdt3.Compute("sum([Integrated Tax Paid])", "").ToString)
                F33 = Val(pdt3.Compute("sum([Central Tax Paid])", "").ToString)
                F43 = Val(pdt3.Compute("sum([State/UT Tax Paid])", "").ToString)
                F53 = Val(pdt3.Compute("sum([Cess Paid])", "").ToString)
                ' Row 1 carries the totals: counts in columns 1 and 3, note value in 10, taxable
                ' value in 12, and integrated, central, state and cess tax in 13 to 16. The same
                ' four tax totals are repeated in 18 to 21 as availed ITC.
                dtMain.Rows(1)(1) = F21
                dtMain.Rows(1)(3) = F31
                dtMain.Rows(1)(10) = Format(F12, "#########0.00")
                dtMain.Rows(1)(12) = Format(F13, "#########0.00")
                dtMain.Rows(1)(13) = Format(F23, "#########0.00")
                dtMain.Rows(1)(14) = Format(F33, "#########0.00")
                dtMain.Rows(1)(15) = Format(F43, "#########0.00")
                dtMain.Rows(1)(16) = Format(F53, "#########0.00")
                dtMain.Rows(1)(18) = Format(F23, "#########0.00")
                dtMain.Rows(1)(19) = Format(F33, "#########0.00")
                dtMain.Rows(1)(20) = Format(F43, "#########0.00")
                dtMain.Rows(1)(21) = Format(F53, "#########0.00")
                F13 = 0
                F11 = 0
                F23 = 0
                F33 = 0
                F43 = 0
                F53 = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Prepares an empty grid with one title column and twelve generic columns, A1 to A12. All
    ''' columns are typed Object, so each cell can take text or numbers.
    ''' </summary>
    Private Sub MR_CDNURCOLUMNGST2(ByVal dtAdv As DataTable)
        On Error Resume Next
        dtAdv.Columns.Add(New DataColumn("Summary For CDNR(6C)", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A1", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A2", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A3", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A4", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A5", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A6", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A7", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A8", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A9", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A10", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A11", GetType(System.Object)))
        dtAdv.Columns.Add(New DataColumn("A12", GetType(System.Object)))
    End Sub
End Module
