' Builds a summary of sales to parties whose bstno (for TRA, faxno) is empty, with one report row
' per state and tax rate, adding up gross value and cess and writing grand totals to row 1. The
' method first rebuilds the temp table as a rate lookup from taxplan and taxplanstructure.
' Depending on prjname and the document kinds picked in the customer-party form, it then queries
' sales and transfers, bills and chalans, or checkouts and restaurant and food-and-service bills,
' each joined to that lookup. Each result row is priced by mdlCommon.pmsCalTaxAmt, whose returned
' tax string supplies gross, tax and cess amounts. For PMS and JMS with b2cscdnr set, matching
' credit note lines reduce the gross and cess of the sale row they match.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data.OleDb
Imports System.Threading.Thread
Imports System.Globalization.CultureInfo
Imports System.Security.Cryptography
Imports GeneralClassLibrary
Partial Module pmsMdlGSTReports
    ''' <summary>
    ''' Writes into dtMain, which must already hold at least three rows. Rows from index 3 on get
    ''' one state-and-rate group each, and row 1 gets the totals in columns 4 and 5. The result rows
    ''' must arrive sorted by state and rate, because both passes below start a new group only when
    ''' that pair changes from the row before. If the selection form reports JK_Close, the method
    ''' ends before temp or dtMain is touched.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryGSTR3_ChangeForCess_12062019(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, Optional b2cscdnr As Boolean = False)
        ' A failing step, such as a failed query, ends the preparation with its message; the rows
        ' written before it stay in dtMain.
        On Error GoTo DataFailed
        Dim dt As New DataTable
        Dim dtTaxForB2B As New DataTable
        Dim dtColl As New DataTable
        Dim dtgstunregstrate As New DataTable
        Dim adrow As DataRow
        Dim dblOuwardGross As Double
        Dim dblTotalCess As Double
        Dim dblTotalGross As Double
        Dim dblOutwardTax As Double
        Dim dblRetCess As Double
        Dim dblStateGross As Double
        Dim dblStateCess As Double
        Dim dblStateRetCess As Double
        ' Passed to pmsCalTaxAmt. For TRA it carries gtotal on the first row of each document and
        ' 0 on that document's later rows; for the other projects it stays 0.
        Dim dblInvoiceTotal As Double
        Dim dblTaxAmt As Double
        ' Upper gross limit for sales into another state. It is read from parameter2 key
        ' GSTUNREGINVOICEVALUE when that value is positive, otherwise it is 250000.
        Dim gstunregstrate As Double
        ' 1 picks the first document kind of the project, 2 the second and 3 both; it is used by
        ' PMS, JMS and TRA.
        Dim ctrlsale As Integer
        ' Bit set for HMS: 4 adds checkouts, 2 restaurant bills and 1 food-and-service bills. So 7
        ' takes all three and 5 takes checkouts with food and service.
        Dim ctrlHms As Integer
        Dim intTaxAmtForGst As Integer
        Dim intTaxPerForB2B As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i As Integer
        ' Index into dtMain of the group being written. It starts at 2 and is raised before the
        ' first row is handled, so the first group lands in row 3.
        Dim currentRow As Integer
        Dim i4 As Integer
        Dim strQuery As String
        Dim str1 As String
        Dim str2 As String
        Dim str3 As String
        Dim str4 As String
        Dim salequerystr As String
        Dim salequerystr2 As String
        Dim mainquery2 As String
        Dim restaurentquery2 As String
        Dim restaurentquery3 As String
        Dim mainchalan2Taxquerystr As String
        Dim salequerystr11 As String
        Dim restaurentquery31 As String
        Dim ThisKeyuniquestring As String
        Dim prvKeyuniquestring As String
        Dim ColData1 As String
        Dim ColData2 As String
        Dim stradinno As String
        Dim strfirstadinno As String
        Dim strdoctype As String
        Dim strfirstdoctype As String
        Dim gstcompare As String
        Dim gstcustomer As String
        Dim salequerystrCredit1 As String
        Dim dtTaxplan As New DataTable
        Dim taxPlanGst As New DataTable
        Dim dtparty As New DataTable
        Dim dtcompany As New DataTable
        Dim dtTaxMasterName As New DataTable
        Dim dvCredit As New DataView
        Dim dtCreditMain As New DataTable
        Dim gs1 As String
        Dim gs2 As String
        Dim gs3 As String
        Dim pvIn4 As Integer = 0
        Dim ctrlb2CSreply As Integer = 0
        ' True only for the first sale row of a key that has matching credit lines. One credit
        ' line is therefore subtracted once, even when several consecutive sale rows share that
        ' key.
        Dim blnCreditFound As Boolean = False

        ' Only ctrlb2CSreply = 1 loads the credit lines further down. Otherwise dtCredit stays
        ' empty and the credit lookup in the main loop never runs.
        If b2cscdnr Then
            ctrlb2CSreply = 1
        End If
        ' Tax plans and their structures are read once here and handed to every pmsCalTaxAmt call.
        dtTaxplan = mdlCommon.pmsFillTable("Select * from taxplan", asCon)
        strQuery = "Select FieldValue1 as ugross from parameter2 where ucase(FieldName1)='GSTUNREGINVOICEVALUE'"
        dtgstunregstrate = mdlCommon.pmsFillTable(strQuery, asCon)
        ' A missing row, a zero, a negative or a non-numeric value all leave the limit at 250000.
        ' Val gives 0 for text that does not start with a number.
        If dtgstunregstrate.Rows.Count > 0 Then
            If Val(dtgstunregstrate.Rows(0)("ugross")) > 0 Then
                gstunregstrate = CDbl(dtgstunregstrate.Rows(0)("ugross"))
                dtgstunregstrate.Dispose()
            Else
                gstunregstrate = 250000
            End If
        Else
            gstunregstrate = 250000
        End If
        ' Party and company tables are read whole. Company row 0 supplies the home state code used
        ' in every gross test of the queries below.
        taxPlanGst = mdlCommon.pmsFillTable("select * from taxplanstructure", asCon)
        dtparty = mdlCommon.pmsFillTable("select * from Party", asCon)
        dtcompany = mdlCommon.pmsFillTable("select * from Company", asCon)
        Dim strTotalSaleqry As String = ""
        ' The report period always comes from P_Dt1 and P_Dt2, whatever dates the caller passed
        ' in.
        FromDate = CDate(JK_ModCommonForAll.P_Dt1)
        ToDate = CDate(JK_ModCommonForAll.P_Dt2)
        ctrlsale = 1
        salequerystr2 = ""
        ctrlHms = 0
        ' The customer-party form lists the document kinds named after '|SL|' in str1. The first
        ' cell of each grid row holds that kind's tick.
        If useCusParty Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                str1 = "|SL|SALE,TRANSFEROUT"
                str2 = "Select All"
                str3 = "1000"
                str4 = "1"
                ' Row 0 of the grid maps to the sale query and row 1 to the transfer-out query,
                ' matching the queries chosen further down.
                JK_ModCusparty.JK_LoadCusparty(str1, 1, str2, str3, str4, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If My.Forms.JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                ' Both ticked gives 3, only row 0 gives 1 and only row 1 gives 2. With neither
                ' ticked, ctrlsale keeps its starting value of 1.
                If My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    ctrlsale = 3
                ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    ctrlsale = 1
                ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    ctrlsale = 2
                End If
                My.Forms.JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "TRA" Then
                ' For TRA, row 0 maps to the sale bill queries and row 1 to the chalan queries,
                ' under the same 1, 2 and 3 codes.
                str1 = "|SL|BILL,CONSIGNMENT"
                str2 = "Select All"
                str3 = "1000"
                str4 = "1"
                JK_ModCusparty.JK_LoadCusparty(str1, 1, str2, str3, str4, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If My.Forms.JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                If My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    ctrlsale = 3
                ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    ctrlsale = 1
                ElseIf My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    ctrlsale = 2
                End If
                My.Forms.JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then
                str1 = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                str2 = "Select All"
                str3 = "1000"
                str4 = "1"
                JK_ModCusparty.JK_LoadCusparty(str1, 1, str2, str3, str4, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If My.Forms.JK_FrmCusparty.JK_Close Then
                    Exit Sub
                End If
                ' Row 0 adds 4, row 1 adds 2 and row 2 adds 1; nothing ticked is treated as all
                ' three, giving 7. For example, ticking rows 0 and 2 gives 5, which is checkouts
                ' plus food and service.
                If My.Forms.JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    If My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If My.Forms.JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            ctrlHms = 7
                        Else
                            ctrlHms = 6
                        End If
                    Else
                        If My.Forms.JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            ctrlHms = 5
                        Else
                            ctrlHms = 4
                        End If
                    End If
                Else
                    If My.Forms.JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If My.Forms.JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            ctrlHms = 3
                        Else
                            ctrlHms = 2
                        End If
                    Else
                        If My.Forms.JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            ctrlHms = 1
                        Else
                            ctrlHms = 7
                        End If
                    End If
                End If
                My.Forms.JK_FrmCusparty.Close()
            End If
        Else
            ' Without the form, PMS, JMS and TRA report their first document kind only, and HMS
            ' reports all three of its kinds.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Or UCase(prjname) = "TRA" Then
                ctrlsale = 1
            ElseIf UCase(prjname) = "HMS" Then
                ctrlHms = 7
            End If
        End If
        Dim pvIn As Integer = 0
        Dim dtSale As New DataTable
        Dim dtCredit As New DataTable
        Dim dtTemp As New DataTable
        Dim dtTemp1 As New DataTable
        ' temp is emptied and refilled on every run as the rate lookup that the document queries
        ' join on taxper = temp.dstring, so it must be rebuilt before any of them runs.
        ' pmsFillTable is also what executes this delete and the inserts below.
        strQuery = "delete * from temp"
        dtTemp = mdlCommon.pmsFillTable(strQuery, asCon)
        Dim Dp() As String
        ' Plans whose account has a GSTTYPE 1 structure row get half their percent; others get
        ' their full percent. For example, an 18 percent plan on a GSTTYPE 1 account is stored as
        ' 9. In the first part, structure rows with gsttype 0 are dropped. Distinct runs over
        ' name, rate and gsttype, so one plan can give several temp rows.
        strQuery = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        str1 = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"
        dtTemp = mdlCommon.pmsFillTable(strQuery & " union all " & str1, asCon)
        For pvIn = 0 To dtTemp.Rows.Count - 1
            ' Names have their quotes doubled for the SQL literal. The rate is written in the
            ' invariant culture, so 2.5 reaches the statement as 2.5 and never with a decimal
            ' comma.
            strQuery = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dtTemp.Rows(pvIn)(0).ToString(), "'", "''") & "'," & Convert.ToString(dtTemp.Rows(pvIn)(1), System.Globalization.CultureInfo.InvariantCulture) & "," & dtTemp.Rows(pvIn)(2) & ")"
            dtTemp1 = mdlCommon.pmsFillTable(strQuery, asCon)
        Next
        ' Adds each lookup entry's taxplan account. The result is passed only to the pmsCalTaxAmt
        ' call for credit lines.
        strQuery = "Select temp.*,Taxplan.account from temp left join Taxplan on temp.dstring=Taxplan.taxname"
        dtTaxMasterName = mdlCommon.pmsFillTable(strQuery, asCon)
        dtTemp.Dispose()
        dtTemp1.Dispose()
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' PMS/JMS sale lines to parties with an empty bstno, summed per invoice, product,
            ' batch and rate. Inside the company's state any positive gross counts; in another
            ' state only gross up to gstunregstrate counts. For example, with a limit of 250000, a
            ' 300000 bill to another state is left out. Lines also need a quantity above 0, a
            ' product category of 0, 1 or null, and a lookup gsttype other than 4.
            salequerystr = "SELECT  'S' as doctype,sale.invno,sale.seriesname,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, sale.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, sum(saledetail.quantity) as quantity ,  sum(saledetail.freequantity) as freequantity , sum(saledetail.repqty) as repqty , saledetail.taxper, sum(saledetail.tax) as tax,  sale.orderno, sale.orderdate, saledetail.discountper, sum(saledetail.discountrs) as discountrs, sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble, temp.dinteger FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON saledetail.taxper = temp.dstring where (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" &
                Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),sale.gross > 0,sale.gross <= " & gstunregstrate & ") and saledetail.quantity > 0  and sale.invdate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null) and temp.dinteger <> 4 " &
                " group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper, " &
                " sale.orderno, sale.orderdate, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype, temp.ddouble , temp.dinteger"
            ' Transfer-out lines use the same columns, with an empty series name and doc type 'T',
            ' and only transfers whose postinginaccount is -1, which is Jet's True. The
            ' backslashes in 'MM\/dd\/yyyy' keep '/' literal, so the #date# literal never takes
            ' the culture's date separator.
            salequerystr2 = " SELECT  'T' as doctype,transferout.invno,'' as seriesname,transferout.csno , transferout.invdate, transferout.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, transferout.gross, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferoutdetail.batchno, sum(transferoutdetail.quantity) as quantity,  sum(transferoutdetail.freequantity) as freequantity, sum(transferoutdetail.repqty) as repqty, transferoutdetail.taxper, sum(transferoutdetail.tax) as tax,  transferout.orderno, transferout.orderdate, transferoutdetail.discountper, sum(transferoutdetail.discountrs) as discountrs, sum(transferoutdetail.DisForNet) as DisForNet, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype as StateType, '' as RetInvno, Null as RetInvDate,0 as  ReverseChargeBasis, temp.ddouble, temp.dinteger FROM ((((transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1)  LEFT JOIN party ON transferout.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferoutdetail.taxper = temp.dstring where (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" &
                Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),transferout.gross > 0,transferout.gross <= " & gstunregstrate & ") and transferoutdetail.quantity > 0 and transferout.postinginaccount=-1 and transferoutdetail.quantity > 0 and transferout.invdate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   and (product.gstProdCategory=1 or product.gstProdCategory=0 or product.gstProdCategory is null) and temp.dinteger <> 4 " &
                " group by transferout.invno,transferout.csno , transferout.invdate, transferout.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, transferout.gross, product.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferoutdetail.batchno, transferoutdetail.taxper, " &
                " transferout.orderno, transferout.orderdate, transferoutdetail.discountper, transferoutdetail.rate, transferoutdetail.mrp,transferout.invtype, temp.ddouble , temp.dinteger"
            If ctrlb2CSreply = 1 Then
                ' Credit note lines for parties with an empty bstno. A 'SALE-' or 'TOUT-' prefix
                ' is cut from RetInvno so that it compares equal to a sale's invno. The gross rule
                ' is tested on the joined sale's gross, not the credit's. discountrs and DisForNet
                ' are returned as the constant 0.
                salequerystrCredit1 = " SELECT product.ITC AS ITC, credit.CSNO as no1, 1 as tp, 'CREDIT' AS DocType,credit.INVMODE, credit.creditno as invno, credit.creditdate as invdate, credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE,  StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, sum(creditdetail.quantity) as quantity,  sum(creditdetail.quantityfree) as freequantity, sum(creditdetail.qtyrepl) as repqty, creditdetail.taxtype as taxper, sum(creditdetail.taxamount) as tax,  '' as orderno, Null as orderdate, creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate1,creditdetail.rate2, creditdetail.mrp,0 as StateType, iif(mid(creditdetail.RetInvno, 1, 5)='SALE-' OR mid(creditdetail.RetInvno, 1, 5)='TOUT-',Mid(creditdetail.RetInvno, 6, Len(creditdetail.RetInvno)),creditdetail.RetInvno) AS RetInvno, creditdetail.RetInvDate,  creditdetail.MRP, 0 as NetRate,sum(((creditdetail.quantity*creditdetail.rate1)-creditdetail.discount)+creditdetail.taxamount) as NetAmount,party.partytype as partytaxnature,party.pancardno,party.Aadhaarno,unit.unitname  FROM ((((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1)  LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN UNIT ON product.unit=unit.unitno)  left join sale on (((ucase(left(creditdetail.retinvno,5))='SALE-' or ucase(left(creditdetail.retinvno,5))='TOUT-') and mid(creditdetail.retinvno,6,len(creditdetail.retinvno))=sale.invno) or creditdetail.retinvno=sale.invno)) LEFT JOIN temp ON creditdetail.taxtype = temp.dstring where (party.bstno IS NULL OR  party.bstno = '') and iif((Party.STATECODE = '" &
                    Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),sale.gross > 0,sale.gross <= " & gstunregstrate & ") and creditdetail.quantity > 0  and credit.creditdate between #" &
                    Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (product.gstProdCategory=1 or product.gstProdCategory=0 " & gs1 & " " & gs2 & " " & gs3 & "   or product.gstProdCategory is null ) " &
                    " group by product.ITC, credit.CSNO,credit.INVMODE, credit.creditno , credit.creditdate, credit.pcode , party.pname,  party.bstno, party.STATECODE, " &
                    " StateMaster.StateName, credit.gross, creditdetail.pno1 , product.pname , product.ProdPack , product.producttype,product.gstProdCategory, creditdetail.batchno, " &
                    "  creditdetail.taxtype , creditdetail.discountper, creditdetail.rate1 , creditdetail.orgrate, creditdetail.status, creditdetail.scheme,creditdetail.rate2, creditdetail.mrp,creditdetail.RetInvno, creditdetail.RetInvDate,party.partytype,party.pancardno,party.Aadhaarno,unit.unitname, temp.ddouble"
                ' Only the RowFilter in the main loop decides which credit line matches a sale
                ' row; this sort order just fixes which matching line comes first.
                dtCredit = mdlCommon.pmsFillTable(salequerystrCredit1 & " order by  party.STATECODE,StateName, temp.ddouble,creditdetail.taxtype", asCon)
            End If
            ' The sale and transfer parts return the same columns in the same order, which union
            ' all requires.
            If ctrlsale = 3 Then
                strTotalSaleqry = salequerystr & " union all " & salequerystr2
            ElseIf ctrlsale = 2 Then
                strTotalSaleqry = salequerystr2
            ElseIf ctrlsale = 1 Then
                strTotalSaleqry = salequerystr
            End If
            ' Ordering by state code, state name, rate and taxper keeps each state-and-rate group
            ' contiguous for the two passes below.
            dtSale = mdlCommon.pmsFillTable(strTotalSaleqry & " order by party.STATECODE,StateName, ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "TRA" Then
            intTaxAmtForGst = 0
            ' TAXAMTFORGST sets a gross floor for TRA documents: only gross above it counts, both
            ' inside and outside the company's state. A missing or blank value gives 0.
            dt = mdlCommon.pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXAMTFORGST' AND FieldValue1 IS NOT NULL", asCon)
            If dt.Rows.Count > 0 Then
                If dt.Rows(0)("FieldValue1").ToString() <> "" Then
                    intTaxAmtForGst = CInt(Val(dt.Rows(0)("FieldValue1").ToString()))
                End If
            Else
                intTaxAmtForGst = 0
            End If
            dt.Dispose()
            intTaxPerForB2B = 5
            ' TAXPERCENTFORB2B decides the rate under which zero-tax bills and chalans are
            ' reported. It defaults to 5 when it is missing or blank.
            dt = mdlCommon.pmsFillTable("select FieldValue1 from parameter2 where ucase(FieldName1)='TAXPERCENTFORB2B' AND FieldValue1 IS NOT NULL", asCon)
            If dt.Rows.Count > 0 Then
                If dt.Rows(0)("FieldValue1").ToString() <> "" Then
                    intTaxPerForB2B = CInt(Val(dt.Rows(0)("FieldValue1").ToString()))
                End If
            Else
                intTaxPerForB2B = 5
            End If
            dt.Dispose()
            ' TRA bills with a nonzero taxper. The plan comes from sale.TAXPLAN and the quantity
            ' from TotalPks, with rate and mrp set to 0. The party's faxno serves as bstno and
            ' address3 as the name. gtotal is TaxAmountOn when it is set and positive, otherwise
            ' total. Distinct drops identical rows produced by the detail and chalan joins.
            salequerystr = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, sale.TAXPLAN AS TAXPER, saledetail.tax,  saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, temp.ddouble , temp.dinteger FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON sale.TAXPLAN = temp.dstring where (party.faxno IS NULL OR  party.faxno = '') and iif((Party.STATECODE = '" &
                Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),sale.gross > " & intTaxAmtForGst & ", sale.gross > " & intTaxAmtForGst & " and sale.gross <= " & gstunregstrate & ") and sale.taxper<>0  and sale.invdate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
            ' Half of TAXPERCENTFORB2B selects the plan name under which bills with taxper=0 are
            ' reported, or no name when there is none. With the default 5, that is a plan with
            ' percent 2.5.
            strQuery = " select distinct taxname from taxplan where percent=" & CStr(Val(intTaxPerForB2B / 2)) & " order by taxname"
            dtTaxForB2B = mdlCommon.pmsFillTable(strQuery, asCon)
            Dim halfTaxName As String = ""
            ' With no plan at half the rate, the name stays empty. Quotes are doubled because the
            ' name is placed into the SELECT list as a literal.
            If dtTaxForB2B.Rows.Count > 0 Then halfTaxName = Replace(dtTaxForB2B.Rows(0)("taxname").ToString(), "'", "''")
            ' Zero-tax bills get their ddouble from half of TAXPERCENTFORB2B and a dinteger of 0
            ' as constants, rather than through a temp join. Because of this, the gsttype 4 filter
            ' does not apply to them.
            salequerystr11 = "SELECT distinct  'S' as doctype,sale.invno,sale.SeriesName,val(sale.invno) AS csno , sale.invdate, sale.pcode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName, sale.gross, sale.TotalPks AS QUANTITY, saledetail.freequantity, saledetail.repqty, '" & halfTaxName & "'  AS TAXPER, saledetail.tax, " &
                " saledetail.discountper, saledetail.discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,iif((isnull(sale.TaxAmountOn)=false and sale.TaxAmountOn>0),sale.TaxAmountOn,sale.total) as gtotal, " & Val(intTaxPerForB2B / 2) & " as ddouble , 0 as dinteger" &
                " FROM (((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN chalan ON saledetail.cnno = chalan.cno)left join chalandetail on chalan.cno=chalandetail.cno)  " &
                " LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                " where (party.faxno IS NULL OR  party.faxno = '') and iif((Party.STATECODE = '" & Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),sale.gross > " & intTaxAmtForGst & ",sale.gross > " & intTaxAmtForGst & " and sale.gross <= " & gstunregstrate & ") and sale.taxper=0  and sale.invdate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "
            ' Chalans with billno '0' and a nonzero taxper, typed 'U'. Their gross is rtotal and
            ' their quantity is Pks, under the same floor and limit as bills.
            mainquery2 = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, chalan.TAXPLAN AS TAXPER, 0 as tax,  0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, temp.ddouble , temp.dinteger FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)   LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON chalan.TAXPLAN = temp.dstring where (party.faxno IS NULL OR  party.faxno = '') and iif((Party.STATECODE = '" &
                Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),chalan.rtotal > " & intTaxAmtForGst & ", chalan.rtotal > " & intTaxAmtForGst & " and chalan.rtotal <= " & gstunregstrate & ") and chalan.billno='0' and chalan.taxper<>0  and chalan.cdate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and temp.dinteger <> 4 "
            ' Zero-tax chalans, reported under the half-rate plan in the same way as zero-tax
            ' bills.
            mainchalan2Taxquerystr = "SELECT distinct 'U' as doctype,chalan.cno as invno,'' as SeriesName,0 AS csno , chalan.cdate as invdate, chalan.ccode as PartyCode, party.address3 as PartyName, party.faxno as bstno, Party.STATECODE,  StateMaster.StateName,chalan.rtotal as gross, chalan.Pks AS QUANTITY, 0 as freequantity, 0 as repqty, '" & halfTaxName & "'  AS TAXPER, 0 as tax, " &
                " 0 as discountper, 0 as discountrs, 0 AS DisForNet, 0 as rate, 0 as mrp,chalan.gtotal, " & Val(intTaxPerForB2B / 2) & " as ddouble , 0 as dinteger" &
                " FROM (((chalan LEFT JOIN chalandetail ON chalan.cno = chalandetail.cno)  " &
                " LEFT JOIN party ON chalan.ccode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " &
                " where (party.faxno IS NULL OR  party.faxno = '') and iif((Party.STATECODE = '" & Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),chalan.rtotal > " & intTaxAmtForGst & ", chalan.rtotal > " & intTaxAmtForGst & " and chalan.rtotal <= " & gstunregstrate & ") and chalan.billno='0' and chalan.taxper=0 and chalan.cdate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#   "
            ' 1 takes both bill queries, 2 both chalan queries and 3 all four. Each pair covers
            ' both nonzero and zero taxper.
            If ctrlsale = 3 Then
                strTotalSaleqry = salequerystr & " union all " & salequerystr11 & " union all " & mainquery2 & " union all " & mainchalan2Taxquerystr
            ElseIf ctrlsale = 2 Then
                strTotalSaleqry = mainquery2 & " union all " & mainchalan2Taxquerystr
            ElseIf ctrlsale = 1 Then
                strTotalSaleqry = salequerystr & " union all " & salequerystr11
            End If
            dtSale = mdlCommon.pmsFillTable(strTotalSaleqry & " order by party.STATECODE,StateName, ddouble,taxper", asCon)
        ElseIf UCase(prjname) = "HMS" Then
            ' HMS checkouts, keyed 'CHKOUT-' plus the checkout number. The guest's state and bstno
            ' come from the check-in, days count as the quantity, and the line rate serves as both
            ' rate and mrp. These rows carry no product or batch columns; the credit lookup that
            ' would need them runs only for PMS and JMS.
            mainquery2 = "SELECT  'C' as doctype,'CHKOUT-' & Checkout.CheckOutNo as invno , Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, checkin.statecode AS STATECODE,  StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity,  0 as freequantity, checkoutdetail.TaxPer,  checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,temp.ddouble , temp.dinteger FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo) LEFT JOIN room ON checkoutdetail.roomno = room.roomno)  LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring where (checkin.bstno IS NULL OR checkin.bstno='') and iif((checkin.STATECODE = '" &
                Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),Checkout.gross > 0,Checkout.gross <= " & gstunregstrate & ") and Checkout.CheckOutDate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' Restaurant bills, keyed 'RES-' plus the bill number, with state and bstno stored on
            ' the bill itself. Only items of category 0, 1 or null are included.
            restaurentquery2 = " SELECT  'R' as doctype,'RES-' & restaurentbill.Billno as invno , restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE,  StateMaster.StateName, RestaurentBill.gross, RestaurentBilldetail.qty as quantity,   0  as freequantity, RestaurentBilldetail.taxper,  RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, temp.ddouble , temp.dinteger FROM (((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno) LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno)  left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring where (restaurentbill.bstno IS NULL OR restaurentbill.bstno='') and iif((restaurentbill.STATECODE = '" &
                Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),RestaurentBill.gross > 0,RestaurentBill.gross <= " & gstunregstrate & ")  AND restaurentbill.Billdate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' Food lines of food-and-service bills, as doc type 'F1' and keyed 'F&S-' plus the
            ' bill number, filtered by the item's category.
            restaurentquery3 = " SELECT  'F1' as doctype,'F&S-' & FoodNServiceBill.Billno as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, Foodbilldetail.qty as quantity,   0  as freequantity, FoodBilldetail.taxper,  Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, temp.ddouble , temp.dinteger FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno) LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno)  left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" &
                Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & gstunregstrate & ")  AND FoodNServiceBill.Billdate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' Service lines of the same bills, as doc type 'F2', filtered by the service's
            ' category. They share the 'F&S-' key with the food lines.
            restaurentquery31 = " SELECT  'F2' as doctype,'F&S-' & FoodNServiceBill.Billno as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE,  StateMaster.StateName, FoodNServiceBill.gross, ServiceBilldetail.qty as quantity,   0  as freequantity, ServiceBilldetail.taxper,  ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, temp.ddouble , temp.dinteger FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno) LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno)  left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring where (FoodNServiceBill.bstno IS NULL OR FoodNServiceBill.bstno='') and iif((FoodNServiceBill.STATECODE = '" &
                Replace(dtcompany.Rows(0)("STATECODE").ToString(), "'", "''") & "'),FoodNServiceBill.gross > 0,FoodNServiceBill.gross <= " & gstunregstrate & ")  AND FoodNServiceBill.Billdate between #" &
                Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' union all keeps identical rows within the food part and within the service part.
            ' The F1 and F2 doc types keep the two parts apart.
            restaurentquery3 = restaurentquery3 & " union all " & restaurentquery31
            strQuery = ""
            ' A union sorts by the bare column names, while a single query sorts by its
            ' table-qualified names.
            If ctrlHms = 7 Then
                If restaurentquery2 <> "" And restaurentquery3 <> "" Then
                    strQuery = mainquery2 & " union all " & restaurentquery2 & " union all " & restaurentquery3 & " order by  statecode,StateName,ddouble,taxper"
                Else
                    strQuery = mainquery2 & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf ctrlHms = 6 Then
                If restaurentquery2 <> "" Then
                    strQuery = mainquery2 & " union all " & restaurentquery2 & " order by  statecode,StateName,ddouble,taxper"
                Else
                    strQuery = mainquery2 & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf ctrlHms = 5 Then
                If restaurentquery3 <> "" Then
                    strQuery = mainquery2 & " union all " & restaurentquery3 & " order by  statecode,StateName,ddouble,taxper"
                Else
                    strQuery = mainquery2 & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
                End If
            ElseIf ctrlHms = 4 Then
                strQuery = mainquery2 & " order by  checkin.statecode,StateName,ddouble,checkoutdetail.taxper"
            ElseIf ctrlHms = 3 Then
                If restaurentquery2 <> "" And restaurentquery3 <> "" Then
                    strQuery = restaurentquery2 & " union all " & restaurentquery3 & " order by  statecode,StateName,ddouble,taxper"
                End If
            ElseIf ctrlHms = 2 Then
                If restaurentquery2 <> "" Then
                    strQuery = restaurentquery2 & " order by  restaurentbill.statecode,StateName,ddouble,RestaurentBilldetail.taxper"
                End If
            ElseIf ctrlHms = 1 Then
                If restaurentquery3 <> "" Then
                    strQuery = restaurentquery3 & " order by  FoodNServiceBill.statecode,StateName,ddouble,taxper"
                End If
            End If
            dtSale = mdlCommon.pmsFillTable(strQuery, asCon)
        End If
        ' The dblState sums restart for each group, while the dblTotal sums run across the whole
        ' result.
        ColData1 = ""
        ColData2 = ""
        stradinno = ""
        strfirstadinno = ""
        strdoctype = ""
        strfirstdoctype = ""
        gstcompare = ""
        gstcustomer = ""
        i4 = 0
        i2 = 0
        i3 = 0
        dblOuwardGross = 0
        dblTotalCess = 0
        dblTotalGross = 0
        i = 0
        dblStateGross = 0
        dblStateCess = 0
        dblRetCess = 0
        dblOutwardTax = 0
        ThisKeyuniquestring = ""
        prvKeyuniquestring = ""
        ' The first pass adds one dtMain row each time the state-name-and-rate key differs from
        ' the row before, ignoring case. For example, keys 'A 2.5', 'A 2.5', 'A 9', 'B 9' add
        ' three rows.
        For i = 0 To dtSale.Rows.Count - 1
            gstcompare = dtSale.Rows(i)("StateName").ToString() & " " & dtSale.Rows(i)("ddouble")
            If UCase(gstcompare) <> UCase(gstcustomer) Then
                adrow = dtMain.NewRow()
                dtMain.Rows.Add(adrow)
            End If
            gstcustomer = dtSale.Rows(i)("StateName").ToString() & " " & dtSale.Rows(i)("ddouble")
        Next
        ' The second pass walks the same rows and moves currentRow on at each key change. For
        ' those four keys it writes to dtMain rows 3, 3, 4 and 5, which exist only if rows 0 to 2
        ' were there before the first pass.
        gstcompare = ""
        gstcustomer = ""
        currentRow = 2
        stradinno = ""
        strfirstadinno = ""
        strdoctype = ""
        strfirstdoctype = ""
        For i = 0 To dtSale.Rows.Count - 1
            gstcompare = dtSale.Rows(i)("StateName").ToString() & " " & dtSale.Rows(i)("ddouble")
            If UCase(gstcompare) <> UCase(gstcustomer) Then
                ' A new group restarts the state sums. Columns 4 and 5 are rewritten with running
                ' sums, so the group's last row leaves its totals there.
                currentRow = currentRow + 1
                dblStateCess = 0
                dblStateGross = 0
                dblStateRetCess = 0
            End If
            gstcustomer = dtSale.Rows(i)("StateName").ToString() & " " & dtSale.Rows(i)("ddouble")
            dblTaxAmt = 0
            ' Column 0 is always 'OE'. Column 1 gets 'code-name' only when both the state code and
            ' the state name are present.
            dtMain.Rows(currentRow)(0) = "OE"
            If Not IsDBNull(dtSale.Rows(i)("StateCode")) And dtSale.Rows(i)("StateCode").ToString() <> "" And (Not IsDBNull(dtSale.Rows(i)("StateName")) And dtSale.Rows(i)("StateName").ToString() <> "") Then
                dtMain.Rows(currentRow)(1) = dtSale.Rows(i)("StateCode") & "-" & dtSale.Rows(i)("StateName")
            End If
            stradinno = CStr(dtSale.Rows(i)("InvNo"))
            strdoctype = CStr(dtSale.Rows(i)("doctype"))
            dblInvoiceTotal = 0
            ' TRA passes gtotal only on the first row of each document, detected by a change of
            ' invoice number or doc type, so a bill's total reaches pmsCalTaxAmt once. A bill and
            ' a chalan with the same number still differ by doc type.
            If UCase(prjname) = "TRA" Then
                If stradinno <> strfirstadinno Or strdoctype <> strfirstdoctype Then
                    dblInvoiceTotal = Val(dtSale.Rows(i)("gtotal").ToString())
                End If
            End If
            strfirstdoctype = CStr(dtSale.Rows(i)("doctype"))
            strfirstadinno = CStr(dtSale.Rows(i)("InvNo"))
            If dtCredit.Rows.Count > 0 Then
                dvCredit.RowFilter = ""
                dvCredit = dtCredit.DefaultView
                ' Matches credit lines on returned invoice, taxper, product, batch and state.
                ' ProductCode is compared as a number, or with IS NULL when the sale row has none.
                ' Text values have their quotes doubled for the filter expression.
                dvCredit.RowFilter = "RetInvno='" & Replace(dtSale.Rows(i)("InvNo").ToString(), "'", "''") & "' and taxper='" & Replace(dtSale.Rows(i)("taxper").ToString(), "'", "''") & "' and " & If(IsDBNull(dtSale.Rows(i)("ProductCode")), "ProductCode IS NULL", "ProductCode=" & dtSale.Rows(i)("ProductCode").ToString()) & " and batchno='" & Replace(dtSale.Rows(i)("batchno").ToString(), "'", "''") & "' and StateCode='" & Replace(dtSale.Rows(i)("StateCode").ToString(), "'", "''") & "' and StateName='" & Replace(dtSale.Rows(i)("StateName").ToString(), "'", "''") & "' and taxper='" & Replace(dtSale.Rows(i)("taxper").ToString(), "'", "''") & "'"
                ' ToTable copies the filtered rows into a new table, so dtCreditMain does not
                ' follow later changes to the view's filter.
                dtCreditMain = dvCredit.ToTable("kDp")
                ThisKeyuniquestring = dtSale.Rows(i)("InvNo") & " " & dtSale.Rows(i)("taxper") & " " & dtSale.Rows(i)("ProductCode") & " " & dtSale.Rows(i)("batchno") & " " & dtSale.Rows(i)("StateCode") & " " & dtSale.Rows(i)("StateName")
                ' When a row repeats the previous row's key, blnCreditFound is set to False, so
                ' the credit is not subtracted a second time.
                If ThisKeyuniquestring <> prvKeyuniquestring Then
                    If dtCreditMain.Rows.Count > 0 Then
                        blnCreditFound = True
                    Else
                        blnCreditFound = False
                    End If
                Else
                    blnCreditFound = False
                End If
                prvKeyuniquestring = dtSale.Rows(i)("InvNo") & " " & dtSale.Rows(i)("taxper") & " " & dtSale.Rows(i)("ProductCode") & " " & dtSale.Rows(i)("batchno") & " " & dtSale.Rows(i)("StateCode") & " " & dtSale.Rows(i)("StateName")
            End If
            Dim strTaxString As String = ""
            Dim dblDiscount As Double = 0
            ' The amount discount handed to pmsCalTaxAmt is the sum of discountrs and DisForNet.
            dblDiscount = txcNum(dtSale.Rows(i)("discountrs")) + txcNum(dtSale.Rows(i)("DisForNet"))
            ' pmsCalTaxAmt fills strTaxString through its by-reference argument, and the loop
            ' below reads that string.
            Dim dblTaxAmount As Double = mdlCommon.pmsCalTaxAmt(asCon, CStr(dtSale.Rows(i)("taxper")), CDbl(dtSale.Rows(i)("quantity")), CDbl(dtSale.Rows(i)("rate")), CDbl(dtSale.Rows(i)("mrp")), CDbl(dtSale.Rows(i)("freequantity")), CDbl(dtSale.Rows(i)("discountper")), 0, 0, 0, dblDiscount, strTaxString, dtTaxplan, taxPlanGst, prjname, dblInvoiceTotal, Nothing)
            Dim dblTaxable As Double = 0
            Dim dblGrossValue As Double = 0
            dblTaxAmt = 0
            ' Parts are split on '|PMS|' and fields on ';'. Field 0 feeds the gross, field 1 feeds
            ' column 3, field 2 feeds the cess when field 5 is 4, field 3 goes to asFilterParty,
            ' and field 6 feeds column 2.
            If strTaxString <> "" Then
                Dim strTaxParts() As String = Split(strTaxString, "|PMS|")
                For intPart As Integer = 0 To strTaxParts.Length - 1
                    Dp = Split(strTaxParts(intPart), ";")
                    Dim strPartyFilter As String = ""
                    strPartyFilter = mdlCommon.asFilterParty(dtparty, CLng(Val(Dp(3))))
                    dblTaxable += Val(Dp(1))
                    ' Only the first part with a nonzero field 0 sets the line's gross; later
                    ' parts do not add to it.
                    If dblGrossValue = 0 Then
                        dblGrossValue = Val(Dp(0))
                    End If
                    ' Column 2 gets 100 minus field 6; for example, 35 gives '65.00'. A zero or
                    ' blank field 6 leaves column 2 unchanged.
                    If Val(Dp(6)) > 0 Then
                        dtMain.Rows(currentRow)(2) = Format(100 - Val(Dp(6)), "#######0.00")
                    End If
                    ' Types 0 and 2 add their field 1 to this row's running amount, while type 1
                    ' writes its own field 1 alone. A blank type, which Val would read as 0, is
                    ' skipped. dblTaxAmt restarts for every sale row, so column 3 ends holding the
                    ' value from the group's last row.
                    If (Val(Dp(5)) = 0 Or Val(Dp(5)) = 2) And Dp(5) <> "" Then
                        dblTaxAmt += Val(Dp(1))
                        dtMain.Rows(currentRow)(3) = Format(dblTaxAmt, "#######0.00")
                    ElseIf Val(Dp(5)) = 1 Then
                        dtMain.Rows(currentRow)(3) = Format(Val(Dp(1)), "#######0.00")
                    End If
                    If Dp(5) <> "" Then
                        ' Type 4 parts add field 2 to the group's cess in column 5 and to the
                        ' grand cess total.
                        If Val(Dp(5)) = 4 Then
                            dblStateCess += Val(Dp(2))
                            dtMain.Rows(currentRow)(5) = Format(dblStateCess, "#######0.00")
                            dblTotalCess += Val(Dp(2))
                        End If
                    End If
                Next
            End If
            ' Prices the first matching credit line the same way as the sale, then takes its gross
            ' and cess off this sale row's amounts.
            If blnCreditFound Then
                Dim strCreditTaxString As String = ""
                Dim dblCreditDiscount As Double = 0
                ' Both fields are the constant 0 returned by the credit query.
                dblCreditDiscount = CDbl(dtCreditMain.Rows(0)("discountrs") + dtCreditMain.Rows(0)("DisForNet"))
                dblTaxAmount = 0
                ' Unlike the sale call, this call also receives dtTaxMasterName, and it reuses the
                ' current sale row's dblInvoiceTotal.
                dblTaxAmount = mdlCommon.pmsCalTaxAmt(asCon, CStr(dtCreditMain.Rows(0)("taxper")), CDbl(dtCreditMain.Rows(0)("quantity")), CDbl(dtCreditMain.Rows(0)("rate")), CDbl(dtCreditMain.Rows(0)("mrp")), CDbl(dtCreditMain.Rows(0)("freequantity")), CDbl(dtCreditMain.Rows(0)("discountper")), 0, 0, 0, dblCreditDiscount, strCreditTaxString, dtTaxplan, taxPlanGst, prjname, dblInvoiceTotal, dtTaxMasterName)
                Dim dblCreditTaxable As Double = 0
                Dim dblCreditGross As Double = 0
                dblTaxAmt = 0
                dblRetCess = 0
                If strCreditTaxString <> "" Then
                    Dim strCreditParts() As String = Split(strCreditTaxString, "|PMS|")
                    For intCreditPart As Integer = 0 To strCreditParts.Length - 1
                        Dp = Split(strCreditParts(intCreditPart), ";")
                        Dim strCreditPartyFilter As String = ""
                        strCreditPartyFilter = mdlCommon.asFilterParty(dtparty, CLng(Val(Dp(3))))
                        dblCreditTaxable += Val(Dp(1))
                        If dblCreditGross = 0 Then
                            dblCreditGross = Val(Dp(0))
                        End If
                        If Dp(5) <> "" Then
                            ' Credit cess lowers the grand total in row 1 through dblRetCess. It
                            ' does not reduce column 5 of the group.
                            If Val(Dp(5)) = 4 Then
                                dblStateRetCess += Val(Dp(2))
                                dblRetCess += Val(Dp(2))
                            End If
                        End If
                    Next
                End If
                dblOuwardGross -= Val(dtCreditMain.Rows(0)("Gross").ToString())
                ' The credit's gross is taken off this row's gross before it enters the state and
                ' grand sums. For example, a sale of 1000 with a credit of 200 adds 800.
                dblGrossValue -= dblCreditGross
                dblTotalCess -= dblRetCess
                ' Reset so the next sale row must find its own match.
                blnCreditFound = False
            End If
            ' Column 4 is rewritten after every row with the group's running gross.
            dblStateGross += dblGrossValue
            dtMain.Rows(currentRow)(4) = Format(dblStateGross, "#######0.00")
            dblTotalGross += Val(dblGrossValue)
        Next
        ' Row 1 receives the grand gross and cess after all groups are written, so row 1 must
        ' exist beforehand.
        dtMain.Rows(1)(4) = Format(dblTotalGross, "#######0.00")
        dtMain.Rows(1)(5) = Format(dblTotalCess, "#######0.00")
        Exit Sub
DataFailed:
        ' Shows the error text. dtMain keeps the rows already written, and temp keeps whatever
        ' this run had inserted.
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub


End Module
