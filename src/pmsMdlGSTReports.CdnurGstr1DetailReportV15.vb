' Builds the CDNUR detail table: credit notes issued to unregistered, out-of-state parties against
' sales above an invoice-value limit, with one row per note, original invoice and tax rate. First
' it reads the GST tax ledger accounts and turns them into per-type SUM expressions over columns
' named after each account. Those expressions are placed inside a single Access SQL query over the
' credit tables. The result is stored in the shared gsthsn DataSet as "CDNUR DETAIL". When pflag
' is set, the rows and their totals are also copied into dtMain by position.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports brimeRa.JK_ModCommonForAll

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' dtMain is written only when pflag is True, and its columns are addressed by index, so it
    ''' needs at least as many columns as the 13-column result.
    ''' </summary>
    Private Sub MR_CDNURGSTREPORT_Vr1_5(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal asCon As OleDbConnection, Optional ByVal pflag As Boolean = False)
        ' A failing step, such as a failed query, ends the method with its message.
        On Error GoTo DataFailed

        Dim dtSale As New DataTable
        Dim dtSaleRet As New DataTable
        Dim dtSaleRetFor132 As New DataTable
        Dim nr As DataRow
        Dim saleamtbeforedis As Double
        Dim TempField, TempField1, TempField2, TempField3, Tempfield4, TmepSum, TmepSum1, TmepSum2, TmepSum3, TmepSum4, TmepSum5, TempSum As String
        Dim CgstFld, SgstFld, IgstFld As String
        Dim cntr As Integer
        Dim Headertbl As New DataTable
        Headertbl = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        Dim taxplanstructure As New DataTable
        taxplanstructure = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        Dim Tx1 As String
        Dim ledgertbl As New DataTable
        ledgertbl = mdlCommon.pmsFillTable("select * from Party", asCon)
        Dim Companydetails As New DataTable
        ' Only the first Company row is used later: its STATECODE separates inter-state notes from
        ' local ones.
        Companydetails = mdlCommon.pmsFillTable("select * from Company", asCon)
        Dim Company() As DataRow
        Dim HSNtotb As New DataTable
        Dim HSNTotqty, HSNTotqty2 As Integer
        Dim TotalValue As Double = 0
        Dim Totaltaxable As Double = 0
        Dim TotalCESS As Double = 0

        ' The report period comes from P_Dt1 and P_Dt2, so whatever is passed as FromDate and
        ' ToDate does not reach the query.
        FromDate = P_Dt1
        ToDate = P_Dt2

        Dim rs As Object = 0

        Dim rate As Object = 0
        Dim dtp As New DataTable
        Dim dtp1 As New DataTable
        Dim dtp2 As New DataTable
        Dim dtp3 As New DataTable
        Dim dtp4 As New DataTable
        ' These bracketed names are the default output aliases for the four tax columns. The
        ' structure-name loop further down overrides them.
        TempField = "[CGST]"
        TempField1 = "[SGST]"
        TempField2 = "[IGST]"
        TempField3 = "[CESS]"
        Dim cgsts, igsts As Long
        cgsts = 0
        igsts = 0

        ' This lists the tax ledger accounts (accounttype 20) with their rates and GST type,
        ' sorted by pcode and then percent. An account linked to several rates therefore appears
        ' on adjacent rows.
        Tx1 = "select pname,pcode,percent,gsttype from(select distinct party.pname,party.pcode,taxplan.percent,taxplanstructure.StructureName,taxplanstructure.gsttype from ( party left join taxplan on party.pcode=taxplan.account) LEFT JOIN taxplanstructure ON party.pcode = taxplanstructure.AccountNo where accounttype=20) order by pcode,percent"
        Dim taxtbl As New DataTable
        taxtbl = mdlCommon.pmsFillTable(Tx1, asCon)
        If taxtbl.Rows.Count > 0 Then
            ' The gsttype 2 and gsttype 0 counts are taken before the loop because the
            ' taxable-value rule below depends on them.
            Company = taxtbl.Select("gsttype=2 and percent>0")
            cgsts = Company.Length
            Company = taxtbl.Select("gsttype=0 and percent>0")
            igsts = Company.Length
            Dim cntr1 As Integer = 0
            While (Not cntr1 > (taxtbl.Rows.Count - 1))
                ' Rows for which MR_SameLedgerAsRowBefore returns True are skipped, so they add no
                ' term to any sum.
                If MR_SameLedgerAsRowBefore(taxtbl, cntr1) Then
                    cntr1 = cntr1 + 1
                    Continue While
                End If
                ' The column name for an account is pcode, an underscore, then pname with dots
                ' turned into "@" and spaces removed. For example, pcode 12 with pname "Out. GST
                ' 9" gives [12_Out@GST9], and its base column is [12_ON_AMT_Out@GST9].
                Tx1 = taxtbl.Rows(cntr1).Item("pname").ToString
                Tx1 = Tx1.Replace(".", "@").Replace(" ", "")
                Dim py As Long
                py = Val(taxtbl.Rows(cntr1).Item("pcode").ToString)
                ' Each gsttype feeds one output column: 0 goes to SgstFld, 2 to CgstFld, 1 to
                ' IgstFld and 4 to Tempfield4. Every term is wrapped in iif(... is null,0,...) so
                ' that a missing sum adds zero rather than making the whole expression null.
                If Not IsDBNull(taxtbl.Rows(cntr1).Item("gsttype")) Then
                    If taxtbl.Rows(cntr1).Item("gsttype") = 0 Then
                        If SgstFld = "" Then
                            SgstFld = "iif(SUM([" & py & "_" & Tx1 & "]) is null,0,SUM([" & py & "_" & Tx1 & "]))"
                        Else
                            SgstFld = SgstFld & "+iif(SUM([" & py & "_" & Tx1 & "]) is null,0,SUM([" & py & "_" & Tx1 & "]))"
                        End If
                    End If
                    If taxtbl.Rows(cntr1).Item("gsttype") = 2 Then
                        If CgstFld = "" Then
                            CgstFld = "iif(SUM([" & py & "_" & Tx1 & "]) is null,0,SUM([" & py & "_" & Tx1 & "]))"
                        Else
                            CgstFld = CgstFld & "+iif(SUM([" & py & "_" & Tx1 & "]) is null,0,SUM([" & py & "_" & Tx1 & "]))"
                        End If
                    End If
                    If taxtbl.Rows(cntr1).Item("gsttype") = 1 Then
                        If IgstFld = "" Then
                            IgstFld = "iif(SUM([" & py & "_" & Tx1 & "]) is null,0,SUM([" & py & "_" & Tx1 & "]))"
                        Else
                            IgstFld = IgstFld & "+iif(SUM([" & py & "_" & Tx1 & "]) is null,0,SUM([" & py & "_" & Tx1 & "]))"
                        End If
                    End If
                    If taxtbl.Rows(cntr1).Item("gsttype") = 4 Then
                        If Tempfield4 = "" Then
                            Tempfield4 = "iif(SUM([" & py & "_" & Tx1 & "]) is null,0,SUM([" & py & "_" & Tx1 & "]))"
                        Else
                            Tempfield4 = Tempfield4 & "+iif(SUM([" & py & "_" & Tx1 & "]) is null,0,SUM([" & py & "_" & Tx1 & "]))"
                        End If
                    End If
                End If
                ' "[ON AMT(T)]" is the alias the inner query gives the combined taxable base. The
                ' outer query sums it again through TmepSum1.
                TmepSum1 = "[ON AMT(T)]"
                ' TmepSum is Nothing at first, which compares equal to "" in VB. So the first
                ' account that yields a base term starts the expression, and later accounts append
                ' "+" terms.
                If TmepSum = "" Then
                    TempSum = "iif(SUM([" & py & "_" & Tx1 & "])is null,0,SUM([" & py & "_" & Tx1 & "]))"
                    If Not IsDBNull(taxtbl.Rows(cntr1).Item("gsttype")) Then
                        ' The taxable sum takes the ON_AMT column of gsttype 1 and 2 accounts,
                        ' zero-rated gsttype 0 accounts and accounts with no gsttype. It takes
                        ' every gsttype 0 account when no positive gsttype 2 rate exists but a positive
                        ' gsttype 0 rate does. Positive-rate gsttype 0 accounts are otherwise left
                        ' out, so their bases are not added on top of the gsttype 2 ones.
                        If taxtbl.Rows(cntr1).Item("gsttype") = 2 Or taxtbl.Rows(cntr1).Item("gsttype") = 1 Or (taxtbl.Rows(cntr1).Item("gsttype") = 0 And cgsts = 0 And igsts >= 1) Then
                            TmepSum = "iif(SUM([" & py & "_ON_AMT_" & Tx1 & "]) is null,0,SUM([" & py & "_ON_AMT_" & Tx1 & "]))"
                        Else
                            If Val(taxtbl.Rows(cntr1).Item("gsttype").ToString) = 0 And Val(taxtbl.Rows(cntr1).Item("percent").ToString) = 0 Then
                                TmepSum = "iif(SUM([" & py & "_ON_AMT_" & Tx1 & "]) is null,0,SUM([" & py & "_ON_AMT_" & Tx1 & "]))"
                            End If
                        End If
                    Else
                        TmepSum = "iif(SUM([" & py & "_ON_AMT_" & Tx1 & "]) is null,0,SUM([" & py & "_ON_AMT_" & Tx1 & "]))"
                    End If
                Else
                    TempSum = TempSum & "+iif(SUM([" & py & "_" & Tx1 & "])is null,0,SUM([" & py & "_" & Tx1 & "]))"
                    If Not IsDBNull(taxtbl.Rows(cntr1).Item("gsttype")) Then
                        If taxtbl.Rows(cntr1).Item("gsttype") = 2 Or taxtbl.Rows(cntr1).Item("gsttype") = 1 Or (taxtbl.Rows(cntr1).Item("gsttype") = 0 And cgsts = 0 And igsts >= 1) Then
                            TmepSum = TmepSum & "+iif(SUM([" & py & "_ON_AMT_" & Tx1 & "]) is null,0,SUM([" & py & "_ON_AMT_" & Tx1 & "]))"
                        Else
                            If Val(taxtbl.Rows(cntr1).Item("gsttype").ToString) = 0 And Val(taxtbl.Rows(cntr1).Item("percent").ToString) = 0 Then
                                TmepSum = TmepSum & "+iif(SUM([" & py & "_ON_AMT_" & Tx1 & "]) is null,0,SUM([" & py & "_ON_AMT_" & Tx1 & "]))"
                            End If
                        End If
                    Else
                        TmepSum = TmepSum & "+iif(SUM([" & py & "_ON_AMT_" & Tx1 & "]) is null,0,SUM([" & py & "_ON_AMT_" & Tx1 & "]))"
                    End If
                End If
                cntr1 = cntr1 + 1
            End While
            ' Each GST type gets its output column named after a structure of that type. If
            ' several structures share a type, the last one read supplies the name.
            Tx1 = "select distinct taxplanstructure.StructureName,taxplanstructure.gsttype from taxplanstructure"
            taxtbl = mdlCommon.pmsFillTable(Tx1, asCon)
            If taxtbl.Rows.Count > 0 Then
                cntr1 = 0
                While (Not cntr1 > (taxtbl.Rows.Count - 1))
                    If Not IsDBNull(taxtbl.Rows(cntr1).Item("gsttype")) Then
                        If taxtbl.Rows(cntr1).Item("gsttype") = 0 Then
                            TempField1 = "[" & taxtbl.Rows(cntr1).Item("StructureName").ToString & "]"
                        End If
                        If taxtbl.Rows(cntr1).Item("gsttype") = 2 Then
                            TempField = "[" & taxtbl.Rows(cntr1).Item("StructureName").ToString & "]"
                        End If
                        If taxtbl.Rows(cntr1).Item("gsttype") = 1 Then
                            TempField2 = "[" & taxtbl.Rows(cntr1).Item("StructureName").ToString & "]"
                        End If
                        If taxtbl.Rows(cntr1).Item("gsttype") = 4 Then
                            TempField3 = "[" & taxtbl.Rows(cntr1).Item("StructureName").ToString & "]"
                        End If

                    End If
                    cntr1 = cntr1 + 1
                End While
            End If
            ' A type with no accounts becomes the constant "0 AS alias". Its outer total is then
            ' the literal 0 instead of a SUM over that alias.
            If CgstFld = "" Then
                CgstFld = "0 AS " & TempField
                TmepSum2 = 0
            Else
                CgstFld = "(" & CgstFld & ") AS " & TempField
                TmepSum2 = "SUM(" & TempField & ")"
            End If
            If SgstFld = "" Then
                SgstFld = "0 AS " & TempField1
                TmepSum3 = 0
            Else
                SgstFld = "(" & SgstFld & ") AS " & TempField1
                TmepSum3 = "SUM(" & TempField1 & ")"
            End If
            If IgstFld = "" Then
                IgstFld = "0 AS " & TempField2
                TmepSum4 = 0
            Else
                IgstFld = "(" & IgstFld & ") AS " & TempField2
                TmepSum4 = "SUM(" & TempField2 & ")"
            End If
            If Tempfield4 = "" Then
                Tempfield4 = "0 AS " & TempField3
                TmepSum5 = 0
            Else
                Tempfield4 = "(" & Tempfield4 & ") AS " & TempField3
                TmepSum5 = "SUM(" & TempField3 & ")"
            End If
            ' The combined base expression gets its alias here. TmepSum1 is then switched to the
            ' outer SUM over that alias, which becomes the Taxable Value column.
            TmepSum = "(" & TmepSum & ") AS " & TmepSum1
            TmepSum1 = "SUM(" & TmepSum1 & ")"
        End If

        ' A note counts only against a sale above the unregistered invoice limit, as in
        ' MR_CDNURGSTREPORT: parameter2's GSTUNREGINVOICEVALUE when above zero, else 250000.
        Dim dtUnreg As DataTable = mdlCommon.pmsFillTable("Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'", asCon)
        saleamtbeforedis = 250000
        If dtUnreg.Rows.Count > 0 AndAlso Val(dtUnreg.Rows(0).Item("ugross").ToString) > 0 Then saleamtbeforedis = Val(dtUnreg.Rows(0).Item("ugross").ToString)
        Dim Qr As String
        Qr = ""
        ' The UR Type is always B2CL. Invoice numbers that start with "SALE-" or "TOUT-" are shown
        ' without those five characters. Applicable % is 100 minus LessPerOnAmt when that is
        ' positive, so a LessPerOnAmt of 35 shows 65. Otherwise it is an empty string.
        Qr = "Select 'B2CL' AS [UR Type],crdno as [Note/Refund Voucher Number],Format(crddate,'dd-MMM-yy') as [Note/Refund Voucher date],doctype as [Document Type],IIF(Mid(RetInvno, 1, 5) = 'SALE-' OR Mid(RetInvno, 1, 5) = 'TOUT-',Mid(RetInvno, 6, Len(RetInvno)),RetInvno) AS [Invoice/Advance Receipt Number],Format(RetInvDate,'dd-MMM-yy') AS [Invoice/Advance Receipt date],STATECODE & ' - ' & StateName as [Place Of Supply],gross as [Note/Refund Voucher Value],iif(val(FIRST(lponamt))>0,(100-FIRST(lponamt)),'') as [Applicable % of Tax Rate],mrsql4.taxwprcnt as [Rate],"
        Qr = Qr & "" & TmepSum1 & " as [Taxable Value], " & TmepSum5 & " as [Cess Amount],iif(PREGST=0,'N','Y') as [Pre GST] from(   Select distinct 'C' as doctype ,Credit.creditno as crdno,'' as seriesname,credit.csno ,Credit.creditdate as crddate, Credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,credit.PREGST,creditdetail.RetInvno, creditdetail.RetInvDate,product.pno1 as ProductCode,  product.pname as ProductName,unit.unitname,  IIF(Product.prodpack is null or product.prodpack='','',product.prodpack) as HSNCODE,  CreditDETAIL.taxtype as TAXPER ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno,  '' as StateType, Creditdetail.quantity ,  "
        ' Dates are written as Access #MM/dd/yyyy# literals. The escaped slashes stay slashes
        ' whatever the system's date separator is.
        Qr = Qr & " Creditdetail.quantityfree as freequantity , Creditdetail.qtyrepl as repqty, Creditdetail.taxamount as tax , Creditdetail.discount as discountrs, '0.00' as DisForNet, " & TmepSum & "," & CgstFld & "," & SgstFld & "," & IgstFld & "," & Tempfield4 & " from (((((( (Select * from Credit WHERE Credit.Creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# ) as Credit left join Credit_TaxAc On Credit.Creditno=Credit_TaxAc.invno )left join party On Credit.pcode=party.pcode)left JOIN StateMaster On party.STATECODE = StateMaster.StateCode) " & _
                " left JOIN CreditDETAIL On (Credit_TAXaC.INVNO=CreditDETAIL.CreditNO And Credit_TAXaC.PNO1=CreditDETAIL.PNO1 And Credit_TAXaC.BATCHNO=CreditDETAIL.BATCHNO And iif(Credit_taxac.prodpos Is null,0,Credit_taxac.prodpos)=iif(Creditdetail.productpos Is null,0,Creditdetail.productpos)))  " & _
                " left join product On Creditdetail.pno1=product.pno1) left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno))left join [unit] on product.unit=[unit].unitno where (party.bstno IS NULL OR  party.bstno = '') and Party.STATECODE <> '" & Companydetails.Rows(0).Item("STATECODE").ToString.Replace("'", "''") & "' and sale.gross > " & saleamtbeforedis & "  and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null ) AND Creditdetail.quantity>0 " & _
                " group by Credit.creditno,Credit.csno ,Credit.creditdate, Credit.pcode , party.pname , party.bstno, party.STATECODE,  StateMaster.StateName, Credit.gross,creditdetail.RetInvno, creditdetail.RetInvDate ,credit.PREGST,product.pno1,  Product.pname,unit.unitname,product.prodpack ,CreditDETAIL.TAXTYPE ,Credit_taxac.prodpos,Creditdetail.productpos, product.producttype,product.gstProdCategory, Creditdetail.batchno, Creditdetail.quantity ,  Creditdetail.quantityfree , Creditdetail.qtyrepl, Creditdetail.taxamount , Creditdetail.discount ) As mrsql3 left join (Select taxname,first(LessPerOnAmt) as lponamt, sum(txpercnt) As taxwprcnt " & _
            " from (  Select distinct  taxplan.taxname,taxplan.LessPerOnAmt,taxplan.orderby,iif((taxplanstructure.GSTTYPE=0 Or taxplanstructure.GSTTYPE=1 Or taxplanstructure.GSTTYPE=2),taxplan.percent,0) As txpercnt  ,party.pname As tx,  taxplanstructure.GSTTYPE from (  taxplan inner join party On taxplan.account=party.pcode) LEFT JOIN taxplanstructure On party.pcode = taxplanstructure.AccountNo where applicablefor=1 order by orderby)  group by taxname) As mrsql4 On mrsql3.taxper=mrsql4.taxname group by RetInvno ,RetInvDate,crdno ,crddate,doctype ,STATECODE , StateName ,gross,mrsql4.taxwprcnt,PREGST order by crddate,crdno"
        dtp1.Clear()
        dtp1.Columns.Clear()
        dtp1.Dispose()
        dtp1 = New DataTable
        dtp1 = mdlCommon.pmsFillTable(Qr, asCon)
        Dim dr1 As DataRow
        Dim dc1 As DataColumn
        ' Null text cells become empty strings and null Double cells become 0. Nulls in columns of
        ' any other type are left as they are.
        For Each dr1 In dtp1.Rows
            For Each dc1 In dtp1.Columns
                If dc1.DataType Is GetType(String) AndAlso IsDBNull(dr1(dc1)) Then
                    dr1(dc1) = String.Empty
                ElseIf dc1.DataType Is GetType(Double) AndAlso IsDBNull(dr1(dc1)) Then
                    dr1(dc1) = 0
                End If
            Next
        Next
        dtp1.TableName = "CDNUR DETAIL"
        ' gsthsn must already exist; a table of this name from an earlier run is replaced, since
        ' DataSet table names are unique.
        If gsthsn.Tables.Contains("CDNUR DETAIL") Then gsthsn.Tables.Remove("CDNUR DETAIL")
        gsthsn.Tables.Add(dtp1)

        ' In this layout, rows 0 to 2 of dtMain are reserved. Row 1 holds the totals and detail
        ' rows start at index 3.
        If pflag = True Then

            nr = dtMain.NewRow()
            dtMain.Rows.Add(nr)

            dtp1.Dispose()
            dtp1 = New DataTable

            ' The rows are read back from gsthsn's "CDNUR DETAIL" entry, which is the table just
            ' added above.
            If gsthsn.Tables.Contains("CDNUR DETAIL") Then
                dtp1 = gsthsn.Tables("CDNUR DETAIL")
                For cntr = 0 To dtp1.Rows.Count - 1

                    ' dtMain is grown so that row cntr+3 exists before it is written. For the
                    ' first detail row, rows 0 to 3 are guaranteed.
                    While dtMain.Rows.Count <= cntr + 3
                        nr = dtMain.NewRow
                        dtMain.Rows.Add(nr)
                    End While
                    For Cntr2 As Integer = 0 To dtp1.Columns.Count - 1
                        dtMain.Rows(cntr + 3).Item(Cntr2) = dtp1.Rows(cntr).Item(Cntr2)

                        ' Columns 7, 10 and 11 are the note value, Taxable Value and Cess Amount.
                        ' They are rewritten as text with two decimals, so 1234.5 becomes
                        ' "1234.50".
                        If Cntr2 = 7 Or Cntr2 = 10 Or Cntr2 = 11 Then
                            dtMain.Rows(cntr + 3).Item(Cntr2) = Format(Val(dtMain.Rows(cntr + 3).Item(Cntr2).ToString), "########0.00")
                        End If

                    Next
                Next
                HSNtotb.Dispose()
                HSNtotb = New DataTable
                ' The count of distinct invoice numbers goes into column 4 of the totals row.
                HSNtotb = dtp1.DefaultView.ToTable(True, "Invoice/Advance Receipt Number")

                HSNTotqty = HSNtotb.Rows.Count

                HSNtotb.Dispose()
                HSNtotb = New DataTable
                HSNtotb = dtp1.DefaultView.ToTable(True, "Note/Refund Voucher Number")

                HSNTotqty2 = HSNtotb.Rows.Count

                HSNtotb.Dispose()
                HSNtotb = New DataTable
                ' The note value is summed over distinct (note number, value) pairs because a note
                ' repeats its gross on each rate row. For example, note CN1 with gross 1000 on
                ' rates 5 and 12 gives two rows but adds 1000 once.
                HSNtotb = dtp1.DefaultView.ToTable(True, "Note/Refund Voucher Number", "Note/Refund Voucher Value")

                TotalValue = Val(HSNtotb.Compute("sum([Note/Refund Voucher Value])", "").ToString)
                ' The taxable and cess totals are summed over every row, since those values differ
                ' from one rate row to the next.
                Totaltaxable = Val(dtp1.Compute("sum([Taxable Value])", "").ToString)
                TotalCESS = Val(dtp1.Compute("sum([Cess Amount])", "").ToString)


                ' Row 1 must already exist here. The loop above creates it only when there is at
                ' least one detail row, unless dtMain already had it.
                dtMain.Rows(1).Item(1) = HSNTotqty2
                dtMain.Rows(1).Item(4) = HSNTotqty

                dtMain.Rows(1).Item(7) = Format(TotalValue, "#########0.00")
                dtMain.Rows(1).Item(10) = Format(Totaltaxable, "#########0.00")
                dtMain.Rows(1).Item(11) = Format(TotalCESS, "#########0.00")
            End If

        End If
        ' Exit Sub keeps a normal run from falling into the handler.
        Exit Sub
DataFailed:
        ' The error is only shown to the user. The caller gets no signal that the table was not
        ' built or that dtMain is incomplete.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub


End Module
