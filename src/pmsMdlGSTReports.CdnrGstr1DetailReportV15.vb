' Builds the GSTR-1 credit/debit-note (CDNR) detail report from an Access database over OleDb,
' using Access SQL (iif, FIRST, #date# literals). MR_CDNRGSTREPORT_Vr1_5 first reads the tax
' ledger accounts and turns them into SQL sum expressions, one per GST type plus a taxable-amount
' sum. It then runs a grouped credit-note query and stores the result as table "CDNR DETAIL" in
' gsthsn. When pflag is set it also copies the rows into dtMain below three header rows and fills
' in summary counts and totals. dtMain must first get its 14 columns from MR_CDNRCOLUMN1_Vr1_5 and
' its three header rows from MR_CDNRCOLUMN2_Vr1_5, because the report writes by column and row
' position.
Imports System.Data.OleDb
Imports brimeRa.JK_ModCommonForAll

Partial Module pmsMdlGSTReports
    Friend Sub MR_CDNRGSTREPORT_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal pflag As Boolean = False)
        ' A failing step, such as a failed query or malformed generated SQL, ends the method with
        ' its message.
        On Error GoTo DataFailed

        Dim dtSearched3 As New DataTable
        Dim Row_main As DataRow
        Dim xRCR As Integer
        Dim xRIR As Integer
        Dim xRVR As Integer
        Dim sqlstr As String
        Dim dtGSTTaxPlanStructure As New DataTable
        Dim dtGSTTaxPlanStructureStruct As New DataTable
        Dim ParylocalDt As New DataTable
        Dim CmplocalDt As DataTable = New DataTable
        Dim CGST As String
        Dim SGST As String
        Dim IGST As String
        Dim CESS As String
        Dim SumCGST As String
        Dim SumSGST As String
        Dim SumIGST As String
        Dim sumcess As String
        Dim M1Str As String
        Dim SumM1Str As String
        Dim SumM2Str As String
        Dim SumM3Str As String
        Dim CGSTSum As String
        Dim SGSTSum As String
        Dim IGSTSum As String
        Dim CESSSum As String
        Dim CNT As Integer = 0
        Dim CGSTCNT As Long
        Dim IGSTCNT As Long
        dtGSTTaxPlanStructure = pmsFillTable("Select * from taxplan", asCon)
        dtGSTTaxPlanStructureStruct = pmsFillTable("select * from taxplanstructure", asCon)
        ParylocalDt = pmsFillTable("select * from Party", asCon)
        CmplocalDt = pmsFillTable("select * from Company", asCon)
        Dim Rows() As DataRow
        Dim sqlstr1 As String = ""

        ' The report period is taken from P_Dt1 and P_Dt2, which replace the FromDate and ToDate
        ' arguments, and these values go into the date filter of the detail query.
        FromDate = P_Dt1
        ToDate = P_Dt2
        Dim objgsthsn1 As New DataTable
        CGST = "[CGST]"
        SGST = "[SGST]"
        IGST = "[IGST]"
        CESS = "[CESS]"
        CGSTCNT = 0
        IGSTCNT = 0
        ' Lists each account with accounttype 20, with its tax-plan rate and GST type. The left
        ' joins keep an account that has no taxplan or taxplanstructure row, with a null percent
        ' or gsttype. Sorting by pcode and then percent keeps rows of the same account next to
        ' each other.
        sqlstr = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
        dtGSTTaxPlanStructure = pmsFillTable(sqlstr, asCon)
        If dtGSTTaxPlanStructure.Rows.Count > 0 Then
            ' These counts are taken over rows, not accounts, so an account with two positive
            ' rates counts twice. Later code only tests CGSTCNT = 0 and IGSTCNT >= 1.
            Rows = dtGSTTaxPlanStructure.Select("gsttype=2 and percent>0")
            CGSTCNT = Rows.Length
            Rows = dtGSTTaxPlanStructure.Select("gsttype=0 and percent>0")
            IGSTCNT = Rows.Length

            CNT = 0
            While CNT <= dtGSTTaxPlanStructure.Rows.Count - 1
                ' A row that MR_SameLedgerAsRowBefore reports true for is skipped, so it adds no
                ' second term to any of the sum expressions.
                If MR_SameLedgerAsRowBefore(dtGSTTaxPlanStructure, CNT) Then
                    CNT = CNT + 1
                    Continue While
                End If
                ' Builds the column name that the credit-note tables are expected to carry for
                ' this account: pcode, an underscore, then pname with dots turned into @ and
                ' spaces removed. For example, pcode 501 with pname "Out. CGST 9" gives
                ' [501_Out@CGST9].
                Dim Tilde_colname As String = dtGSTTaxPlanStructure.Rows(CNT)("pname").ToString
                Tilde_colname = Tilde_colname.Replace(".", "@").Replace(" ", "")
                Dim Tildecode As Long = Val(dtGSTTaxPlanStructure.Rows(CNT)("pcode").ToString)

                If Not IsDBNull(dtGSTTaxPlanStructure.Rows(CNT)("gsttype")) Then
                    If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 0 Then
                        ' Each account whose gsttype is 0 adds one term. The iif turns an empty
                        ' SUM into 0, so one account with no amounts cannot make the whole "+"
                        ' chain null. An unassigned String compares equal to "" in VB, so the
                        ' first term gets no leading "+". Two accounts, 501 and 502, give
                        ' "iif(SUM([501_A]) is null,0,SUM([501_A]))+iif(SUM([502_B]) is
                        ' null,0,SUM([502_B]))".
                        If SumSGST = "" Then
                            SumSGST = "iif(SUM([" & Tildecode & "_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                        Else
                            SumSGST = SumSGST & "+" & "iif(SUM([" & Tildecode & "_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                        End If
                    End If

                    ' The same pattern applies here: gsttype 2 builds SumCGST, gsttype 1 builds
                    ' SumIGST and gsttype 4 builds sumcess.
                    If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 2 Then
                        If SumCGST = "" Then
                            SumCGST = "iif(SUM([" & Tildecode & "_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                        Else
                            SumCGST = SumCGST & "+" & "iif(SUM([" & Tildecode & "_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                        End If
                    End If

                    If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 1 Then
                        If SumIGST = "" Then
                            SumIGST = "iif(SUM([" & Tildecode & "_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                        Else
                            SumIGST = SumIGST & "+" & "iif(SUM([" & Tildecode & "_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                        End If
                    End If

                    If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 4 Then
                        If sumcess = "" Then
                            sumcess = "iif(SUM([" & Tildecode & "_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                        Else
                            sumcess = sumcess & "+" & "iif(SUM([" & Tildecode & "_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                        End If
                    End If
                End If

                ' SumM1Str is the alias under which the combined taxable amount appears in the
                ' inner query. The outer query sums it as the Taxable Value.
                SumM1Str = "[ON AMT(T)]"
                ' SumM3Str collects the accounts' _ON_AMT_ columns. While no account has qualified
                ' yet, it stays empty and each row comes back to this branch. This keeps the chain
                ' from starting with "+".
                If SumM3Str = "" Then
                    SumM2Str = "iif(SUM([" & Tildecode & "_" & Tilde_colname & "])is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                    If Not IsDBNull(dtGSTTaxPlanStructure.Rows(CNT)("gsttype")) Then
                        ' The test is: gsttype 2, or gsttype 1, or a gsttype-0 account when no
                        ' gsttype-2 account has a rate and at least one gsttype-0 account does. A
                        ' gsttype-0 account with a nonzero rate adds its ON_AMT column only in
                        ' that last case.
                        If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 2 Or dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 1 Or (dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 0 And CGSTCNT = 0 And IGSTCNT >= 1) Then

                            SumM3Str = "iif(SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]))"
                        Else
                            ' When the test above fails, a gsttype-0 account still adds its column
                            ' if its rate is zero. A gsttype-4 account never passes either test,
                            ' so cess bases are never added to the taxable amount.
                            If Val(dtGSTTaxPlanStructure.Rows(CNT)("gsttype").ToString) = 0 And Val(dtGSTTaxPlanStructure.Rows(CNT)("percent").ToString) = 0 Then
                                SumM3Str = "iif(SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]))"
                            End If
                        End If
                    Else
                        ' An account with no gsttype, for example one without a taxplanstructure
                        ' row, always adds its ON_AMT column.
                        SumM3Str = "iif(SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]))"
                    End If
                Else
                    ' Later rows append with "+", using the same rules as the first-row branch
                    ' above.
                    SumM2Str = SumM2Str & "+" & "iif(SUM([" & Tildecode & "_" & Tilde_colname & "])is null,0,SUM([" & Tildecode & "_" & Tilde_colname & "]))"
                    If Not IsDBNull(dtGSTTaxPlanStructure.Rows(CNT)("gsttype")) Then
                        If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 2 Or dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 1 Or (dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 0 And CGSTCNT = 0 And IGSTCNT >= 1) Then

                            SumM3Str = SumM3Str & "+" & "iif(SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]))"
                        Else
                            If Val(dtGSTTaxPlanStructure.Rows(CNT)("gsttype").ToString) = 0 And Val(dtGSTTaxPlanStructure.Rows(CNT)("percent").ToString) = 0 Then
                                SumM3Str = SumM3Str & "+" & "iif(SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]))"
                            End If
                        End If
                    Else
                        SumM3Str = SumM3Str & "+" & "iif(SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]) is null,0,SUM([" & Tildecode & "_ON_AMT_" & Tilde_colname & "]))"
                    End If
                End If

                CNT = CNT + 1
            End While

            ' Takes the column aliases for the four tax sums from the structure names. If several
            ' structures share a gsttype, the last row returned wins. A type with no structure
            ' keeps its default alias, such as [CGST].
            sqlstr = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            dtGSTTaxPlanStructure = pmsFillTable(sqlstr, asCon)
            If dtGSTTaxPlanStructure.Rows.Count > 0 Then
                CNT = 0
                While CNT <= dtGSTTaxPlanStructure.Rows.Count - 1
                    If Not IsDBNull(dtGSTTaxPlanStructure.Rows(CNT)("gsttype")) Then
                        If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 0 Then
                            SGST = "[" & dtGSTTaxPlanStructure.Rows(CNT)("StructureName").ToString & "]"
                        End If
                        If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 2 Then
                            CGST = "[" & dtGSTTaxPlanStructure.Rows(CNT)("StructureName").ToString & "]"
                        End If
                        If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 1 Then
                            IGST = "[" & dtGSTTaxPlanStructure.Rows(CNT)("StructureName").ToString & "]"
                        End If
                        If dtGSTTaxPlanStructure.Rows(CNT)("gsttype") = 4 Then
                            CESS = "[" & dtGSTTaxPlanStructure.Rows(CNT)("StructureName").ToString & "]"
                        End If
                    End If
                    CNT = CNT + 1
                End While
            End If

            ' A tax type with no accounts still gets a column: "0 AS alias". This keeps the inner
            ' select list the same shape. Assigning the integer 0 to the String stores "0".
            If SumCGST = "" Then
                SumCGST = "0" & " AS " & CGST
                CGSTSum = 0
            Else
                SumCGST = "(" & SumCGST & ")" & " AS " & CGST
                CGSTSum = "SUM(" & CGST & ")"
            End If
            If SumSGST = "" Then
                SumSGST = "0" & " AS " & SGST
                SGSTSum = 0
            Else
                SumSGST = "(" & SumSGST & ")" & " AS " & SGST
                SGSTSum = "SUM(" & SGST & ")"
            End If

            If SumIGST = "" Then
                SumIGST = "0" & " AS " & IGST
                IGSTSum = 0
            Else
                SumIGST = "(" & SumIGST & ")" & " AS " & IGST
                IGSTSum = "SUM(" & IGST & ")"
            End If

            ' CESSSum becomes the Cess Amount expression in the outer query. It is "0" when there
            ' are no gsttype-4 accounts, and otherwise sums the cess alias.
            If sumcess = "" Then
                sumcess = "0" & " AS " & CESS
                CESSSum = 0
            Else
                sumcess = "(" & sumcess & ")" & " AS " & CESS
                CESSSum = "SUM(" & CESS & ")"
            End If
            ' Wraps the taxable chain as "(...) AS [ON AMT(T)]". M1Str then sums that alias per
            ' output row.
            SumM3Str = "(" & SumM3Str & ")" & " AS " & SumM1Str
            M1Str = "SUM(" & SumM1Str & ")"
        End If

        ' The inner query mrsql3 gives one grouped row per credit-note detail line. It keeps only
        ' recipients with a nonempty bstno, notes dated in the period, products in gstProdCategory
        ' 0, 1 or null, and positive quantities. Null prodpos and productpos are matched as 0.
        ' mrsql4 gives, per tax plan, its first LessPerOnAmt and its summed percent over gsttypes
        ' 0–2 only. The outer query groups by note, original invoice and rate. It strips a leading
        ' "SALE-" or "TOUT-" ("SALE-1023" becomes "1023") and shows 100 minus a positive
        ' LessPerOnAmt (35 gives 65).
        sqlstr1 = "Select bstno AS [GSTIN/UIN of Recipient] ,PARTYNAME AS [Receiver Name],IIF(Mid(RetInvno, 1, 5) = 'SALE-' OR Mid(RetInvno, 1, 5) = 'TOUT-',Mid(RetInvno, 6, Len(RetInvno)),RetInvno) AS [Invoice/Advance Receipt Number],Format(RetInvDate,'dd-MMM-yy') AS [Invoice/Advance Receipt date],crdno as [Note/Refund Voucher Number],Format(crddate,'dd-MMM-yy') as [Note/Refund Voucher date],doctype as [Document Type],STATECODE & ' - ' & StateName as [Place Of Supply],gross as [Note/Refund Voucher Value],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate],mrsql4.taxwprcnt as [Rate]," & M1Str & " as [Taxable Value], " & CESSSum & " as [Cess Amount],iif(PREGST=0,'N','Y') as [Pre GST] from( " & _
                     "Select distinct 'C' as doctype ,Credit.creditno as crdno,'' as seriesname,credit.csno ,Credit.creditdate as crddate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
                     " StateMaster.StateName, Credit.gross,credit.PREGST,creditdetail.RetInvno, creditdetail.RetInvDate,product.pno1 as ProductCode, " & _
                     " product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE, " & _
                     " CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, " & _
                     " '' as StateType, Creditdetail.quantity ,   Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " & SumM3Str & "," & SumCGST & "," & SumSGST & "," & SumIGST & "," & sumcess & " " & _
                     "from ((((( Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                     " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))   " & _
                     "left join product On Creditdetail.pno1=product.pno1)left join [unit] on product.unit=[unit].unitno where party.bstno <> '' AND Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) AND Creditdetail.quantity>0 " & _
                     " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE, " & _
                     " StateMaster.StateName, Credit.gross,creditdetail.RetInvno, creditdetail.RetInvDate ,credit.PREGST,product.pno1, " & _
                     " Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, " & _
                     "Creditdetail.taxamount , Creditdetail.discount ) As mrsql3 " & _
                     "left join (Select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) As taxwprcnt  from (  Select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx, " & _
                     " taxplanstructure.GSTTYPE from ( " & _
                     " taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby) " & _
                     " group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname " & _
                     "group by bstno  ,PARTYNAME ,RetInvno ,RetInvDate,crdno ,crddate,doctype ,STATECODE , StateName ,gross,mrsql4.taxwprcnt,PREGST order by crddate,crdno"
        objgsthsn1.Clear()
        objgsthsn1.Columns.Clear()
        objgsthsn1.Dispose()
        objgsthsn1 = New DataTable
        objgsthsn1 = pmsFillTable(sqlstr1, asCon)
        ' Null text cells become "" and null Double cells become 0. Cells of other types, such as
        ' dates or decimals, keep their nulls.
        For Each objRowNew1 As DataRow In objgsthsn1.Rows
            For Each objColumnNew1 As DataColumn In objgsthsn1.Columns
                If objColumnNew1.DataType Is GetType(String) AndAlso IsDBNull(objRowNew1(objColumnNew1)) Then
                    objRowNew1(objColumnNew1) = String.Empty
                ElseIf objColumnNew1.DataType Is GetType(Double) AndAlso IsDBNull(objRowNew1(objColumnNew1)) Then
                    objRowNew1(objColumnNew1) = 0
                End If
            Next
        Next
        objgsthsn1.TableName = "CDNR DETAIL"
        ' A table of this name from an earlier run is replaced, since DataSet table names are
        ' unique.
        If gsthsn.Tables.Contains("CDNR DETAIL") Then gsthsn.Tables.Remove("CDNR DETAIL")
        gsthsn.Tables.Add(objgsthsn1)
        ' Without pflag, the result is only kept in gsthsn and dtMain is left untouched.
        If pflag = True Then
            ' With the three header rows from MR_CDNRCOLUMN2_Vr1_5 in place, this added row
            ' becomes row 3, the first data row.
            Row_main = dtMain.NewRow
            dtMain.Rows.Add(Row_main)
            objgsthsn1.Dispose()
            objgsthsn1 = New DataTable
            If gsthsn.Tables.Contains("CDNR DETAIL") Then
                objgsthsn1 = gsthsn.Tables("CDNR DETAIL")
                For Cnt3 As Integer = 0 To objgsthsn1.Rows.Count - 1
                    ' Pads dtMain until row Cnt3 + 3 exists, so detail row n lands at dtMain row n
                    ' + 3.
                    While dtMain.Rows.Count <= Cnt3 + 3
                        Row_main = dtMain.NewRow
                        dtMain.Rows.Add(Row_main)
                    End While
                    For Cnt4 As Integer = 0 To objgsthsn1.Columns.Count - 1
                        ' Copies cells by position. dtMain must have at least as many columns as
                        ' the query returns (14). Otherwise Item throws and the handler ends the
                        ' method partway through the copy.
                        dtMain.Rows(Cnt3 + 3).Item(Cnt4) = objgsthsn1.Rows(Cnt3).Item(Cnt4)
                        ' Columns 8, 11 and 12 hold the voucher value, taxable value and cess.
                        ' They are rewritten as two-decimal text with at least one integer digit:
                        ' 1234.5 becomes "1234.50" and 0.5 becomes "0.50".
                        If Cnt4 = 8 Or Cnt4 = 11 Or Cnt4 = 12 Then

                            dtMain.Rows(Cnt3 + 3).Item(Cnt4) = Format(Val(dtMain.Rows(Cnt3 + 3).Item(Cnt4).ToString), "########0.00")
                        End If

                    Next
                Next
                dtSearched3.Dispose()
                dtSearched3 = New DataTable
                ' Each count is the number of distinct values in one column. The invoice count
                ' uses the invoice numbers after the SALE-/TOUT- prefix is stripped.
                dtSearched3 = objgsthsn1.DefaultView.ToTable(True, "GSTIN/UIN of Recipient")
                xRCR = dtSearched3.Rows.Count


                dtSearched3.Dispose()
                dtSearched3 = New DataTable
                dtSearched3 = objgsthsn1.DefaultView.ToTable(True, "Invoice/Advance Receipt Number")
                xRIR = dtSearched3.Rows.Count

                dtSearched3.Dispose()
                dtSearched3 = New DataTable
                dtSearched3 = objgsthsn1.DefaultView.ToTable(True, "Note/Refund Voucher Number")
                xRVR = dtSearched3.Rows.Count

                Dim CDNRAmount As Double = 0
                Dim taxablevalue As Double = 0
                Dim ccess As Double = 0


                dtSearched3.Dispose()
                dtSearched3 = New DataTable
                ' A note split over several rate rows repeats its gross value on each row. Summing
                ' the distinct (note, value) pairs counts that value once: note 17 with 1180 on
                ' two rows adds 1180, not 2360.
                dtSearched3 = objgsthsn1.DefaultView.ToTable(True, "Note/Refund Voucher Number", "Note/Refund Voucher Value")
                CDNRAmount = Val(dtSearched3.Compute("sum([Note/Refund Voucher Value])", "").ToString)
                ' Compute returns DBNull on an empty table. Its ToString is "", and Val turns that
                ' into 0.
                taxablevalue = Val(objgsthsn1.Compute("sum([Taxable Value])", "").ToString)
                ccess = Val(objgsthsn1.Compute("sum([Cess Amount])", "").ToString)


                ' Row 1 holds the summary values, under the labels that MR_CDNRCOLUMN2_Vr1_5 puts
                ' in row 0 of columns 0, 2, 4, 8, 11 and 12.
                dtMain.Rows(1).Item(0) = xRCR
                dtMain.Rows(1).Item(2) = xRIR
                dtMain.Rows(1).Item(4) = xRVR
                dtMain.Rows(1).Item(8) = Format(CDNRAmount, "#########0.00")
                dtMain.Rows(1).Item(11) = Format(taxablevalue, "#########0.00")
                dtMain.Rows(1).Item(12) = Format(ccess, "#########0.00")
            End If
        End If
        Exit Sub
DataFailed:
        ' Shows the error text and ends the method. Anything already added to gsthsn or dtMain
        ' stays there.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
    ''' <summary>
    ''' Gives dtAdv the 14 Object-typed columns that the report fills by position: a titled first
    ''' column, then A1 to A13. Object typing lets one column hold both label text and numbers. If a
    ''' name already exists, Add throws and Resume Next skips it, so a second call leaves the table
    ''' unchanged.
    ''' </summary>
    Friend Sub MR_CDNRCOLUMN1_Vr1_5(ByVal dtAdv As DataTable)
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
        dtAdv.Columns.Add(New DataColumn("A13", GetType(Object)))
    End Sub

    ''' <summary>
    ''' Adds the three header rows the report expects before its data at row 3. Row 0 holds the
    ''' summary labels, row 1 is blank for the summary values, and row 2 holds the column headings.
    ''' The rows are addressed as 0 to 2, so dtMain is expected to start empty. If dtMain has fewer
    ''' than 14 columns, the Item assignments that fail are skipped under Resume Next.
    ''' </summary>
    Friend Sub MR_CDNRCOLUMN2_Vr1_5(ByVal dtMain As DataTable)
        On Error Resume Next
        Dim NewRowMain As DataRow
        For i As Integer = 0 To 2
            NewRowMain = dtMain.NewRow
            dtMain.Rows.Add(NewRowMain)
        Next
        For i As Integer = 0 To 2
            If i = 2 Then
                ' These headings follow the order of the detail query's column aliases, because
                ' the report copies its values into the same column positions below them.
                dtMain.Rows(i).Item(0) = "GSTIN/UIN of Recipient"
                dtMain.Rows(i).Item(1) = "Receiver Name"
                dtMain.Rows(i).Item(2) = "Invoice/Advance Receipt Number"
                dtMain.Rows(i).Item(3) = "Invoice/Advance Receipt date"
                dtMain.Rows(i).Item(4) = "Note/Refund Voucher Number"
                dtMain.Rows(i).Item(5) = "Note/Refund Voucher date"
                dtMain.Rows(i).Item(6) = "Document Type"
                dtMain.Rows(i).Item(7) = "Place Of Supply"
                dtMain.Rows(i).Item(8) = "Note/Refund Voucher Value"
                dtMain.Rows(i).Item(9) = "Applicable % of Tax Rate"
                dtMain.Rows(i).Item(10) = "Rate"
                dtMain.Rows(i).Item(11) = "Taxable Value"
                dtMain.Rows(i).Item(12) = "Cess Amount"
                dtMain.Rows(i).Item(13) = "Pre GST"



            ElseIf i = 0 Then
                ' The labels sit in the same columns where the report writes its counts and totals
                ' into row 1.
                dtMain.Rows(i).Item(0) = "No. of Recipients"
                dtMain.Rows(i).Item(1) = ""
                dtMain.Rows(i).Item(2) = "No. of Invoices"
                dtMain.Rows(i).Item(3) = ""
                dtMain.Rows(i).Item(4) = "No. of Notes/Vouchers"
                dtMain.Rows(i).Item(5) = ""
                dtMain.Rows(i).Item(6) = ""
                dtMain.Rows(i).Item(7) = ""
                dtMain.Rows(i).Item(8) = "Total Note/Refund Voucher Value"
                dtMain.Rows(i).Item(9) = ""
                dtMain.Rows(i).Item(10) = ""
                dtMain.Rows(i).Item(11) = "Total Taxable Value"
                dtMain.Rows(i).Item(12) = "Total Cess"
                dtMain.Rows(i).Item(13) = ""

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
                dtMain.Rows(i).Item(10) = ""
                dtMain.Rows(i).Item(11) = ""
                dtMain.Rows(i).Item(12) = ""
                dtMain.Rows(i).Item(13) = ""

            End If
        Next

        NewRowMain = Nothing
    End Sub
End Module
