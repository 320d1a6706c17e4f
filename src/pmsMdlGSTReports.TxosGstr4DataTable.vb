' Builds the rows of a B2B summary sheet in a caller-supplied DataTable from billing data read
' over an OLE DB connection. The project name picks the document sources (sales and credit notes
' for PMS or JMS; checkouts, restaurant bills and food or service bills for HMS), and an optional
' dialog can narrow the HMS sources. First the shared temp table is refilled with tax names and
' percentages, which the HMS queries join on. One union query then yields line rows sorted by
' date. Two passes follow: the first appends one blank output row per document key, and the second
' fills those rows and splits each line's tax through pmsCalTaxAmt. Finally row 1 receives counts
' and totals.
Imports brimeRa.mdlCommon
Imports System.Data.OleDb
Imports Newtonsoft.Json.JsonConvert
Imports Microsoft.VisualBasic.PowerPacks.Printing.Compatibility.VB6
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' dtMain is filled in place and must arrive holding its three leading rows, because document
    ''' rows are written from index 3 and row 1 takes the totals. The FromDate and ToDate arguments
    ''' are replaced by P_Dt1 and P_Dt2 before use. When flagg is True, dtmain2 must already
    ''' reference a table: it is cleared here, and at the end it is replaced by a copy of dtMain.
    ''' </summary>
    Private Sub MR_PrepairDataTableTXOSGSTR4(ByVal dtMain As DataTable, ByVal FromDate As Date, ByVal ToDate As Date, _
                                        ByVal prjname As String, ByVal asCon As OleDbConnection, Optional ByVal useCusParty As Boolean = True, _
                                        Optional ByRef dtmain2 As DataTable = Nothing, Optional flagg As Boolean = False)
        ' A failing statement, such as a failed query, a missing column or a bad cast, ends the
        ' preparation with its message; the rows written before it stay in dtMain.
        On Error GoTo DataFailed
        Dim dtreport As New DataTable
        Dim dtdata7 As New DataTable
        Dim dtswppp As New DataTable
        Dim dtTaxPlan As New DataTable
        Dim dtTaxPlanStructure As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        Dim daA As New OleDbDataAdapter
        Dim dts As New DataTable
        Dim dtRep As New DataTable
        Dim ds As New DataSet
        Dim drReport As DataRow
        Dim dtgross, dttax, dtcessAmount, dtmoneyDt As Double
        Dim sale As String
        Dim saleR As String
        Dim ssr2 As String
        Dim prods As String
        Dim prodf As String
        Dim moneyDt As String
        Dim totamt As String = ""
        Dim timelimit As String = ""
        Dim fmslimit As Integer = 0
        Dim timefmslimit As Long = 0
        Dim discountrs As Integer = 0
        Dim flagsurch As String = ""
        Dim flag1surch As Boolean = False
        Dim flag1 As Boolean = False


        Dim st1 As Boolean = False
        Dim st2 As Boolean = False
        Dim st3 As Boolean = False

        Dim i, j As Integer
        Dim dblAmount1, dblQty, dblDisRs, dblDisForNet As Double
        Dim strsql As String

        ' Clearing the columns as well as the rows leaves dtmain2 empty until the final Copy
        ' replaces it. A Nothing dtmain2 raises an error here, which jumps straight to the message
        ' box.
        If flagg Then
            dtmain2.Clear()
            dtmain2.Columns.Clear()
        End If

        ' Grand totals for the summary row. dttax sums column 9 over doctype C rows, and
        ' dtcessAmount sums the type-4 tax amounts over every line.
        dtgross = 0
        dttax = 0
        dtcessAmount = 0

        ' The tax tables are read once and passed to pmsCalTaxAmt for every line. dtParty is
        ' looked up per tax entry, and dtCompany supplies partytype.
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)     '* Tax
        dtTaxPlanStructure = pmsFillTable("select * from taxplanstructure", asCon)  '* TaxStructure
        dtParty = pmsFillTable("select * from Party", asCon)         '* Party
        dtCompany = pmsFillTable("select * from Company", asCon)     '* Company
        Dim mstrsql As String = ""
        Dim sr As Integer
        Dim strHsnCode As String

        ' Both dates are overwritten here, so every date filter below uses P_Dt1 and P_Dt2,
        ' whatever the caller passed.
        FromDate = CDate(P_Dt1)
        ToDate = CDate(P_Dt2)

        Dim opt As Integer = 1
        Dim sqltraderfilt As String = ""

        Dim strB2B As String = ""
        Dim strCredit As String = ""
        Dim strAdv As String = ""
        Dim strPRODtype As String = ""
        Dim intoption As Integer = 0
        Dim intoptionCSR As Integer = 0

        Dim prod As String = ""
        Dim strOPType As String = ""
        ' With useCusParty the user picks the document sources in the party dialog. Without it,
        ' the defaults below apply.
        If useCusParty = True Then


            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then

                Dim P_Str As String = "|SL|SALE,TRANSFEROUT"
                Dim caption As String = "Select All"
                Dim width As String = "1000"
                Dim Ptabs As String = "1"
                ' The option string lists the choices the dialog shows as check rows. Rows 0 and 1
                ' are read back after the call returns.
                JK_LoadCusparty(P_Str, 1, caption, width, Ptabs, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' Closing the dialog leaves the sub before anything is queried or written, so
                ' dtMain is left as it came in.
                If JK_FrmCusparty.JK_Close = True Then Exit Sub
                ' Both rows ticked gives 3, only row 0 gives 1, and only row 1 gives 2. With
                ' neither ticked, intoption stays 0.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    intoption = 3
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        intoption = 1
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            intoption = 2
                        End If
                    End If
                End If

                ' The form is closed only after its grid cells have been read, because the choices
                ' live in DataGridView1.
                JK_FrmCusparty.Close()

            Else
                If UCase(prjname) = "HMS" Then

                    ' Three check rows are offered for HMS, in the order the option string lists
                    ' them: checkout, restaurant, food and service.
                    Dim P_Str As String = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                    Dim caption As String = "Select All"
                    Dim width As String = "1000"
                    Dim Ptabs As String = "1"
                    JK_LoadCusparty(P_Str, 1, caption, width, Ptabs, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                    If JK_FrmCusparty.JK_Close = True Then Exit Sub
                    ' The ticks act as a bit mask: row 0 is worth 4, row 1 is worth 2 and row 2 is
                    ' worth 1. Ticking rows 0 and 2 gives 4 + 1 = 5, which later selects checkouts
                    ' plus food and service bills.
                    If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                intoptionCSR = 7
                            Else
                                intoptionCSR = 6
                            End If
                        Else
                            If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                intoptionCSR = 5
                            Else
                                intoptionCSR = 4
                            End If
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                            If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                intoptionCSR = 3
                            Else
                                intoptionCSR = 2
                            End If
                        Else
                            If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                                intoptionCSR = 1
                            Else
                                ' No row ticked is treated like all three ticked, so intoptionCSR
                                ' becomes 7 rather than 0.
                                intoptionCSR = 7
                            End If
                        End If
                    End If

                    JK_FrmCusparty.Close()

                End If
            End If

        Else
            ' Without the dialog, PMS and JMS start from the sales-only option and HMS takes all
            ' three sources.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                intoption = 1
            Else
                If UCase(prjname) = "HMS" Then
                    intoptionCSR = 7
                End If
            End If
        End If

        Dim dtTaxPer As New DataTable
        Dim dtcteper As New DataTable
        Dim dtWS As New DataTable
        Dim sqlTaxPer As String
        Dim strTaxper As String
        ' The temp table is emptied first. A second run would otherwise add duplicate tax-name
        ' rows, and each duplicate would repeat every HMS line that joins to it.
        sqlTaxPer = "delete * from temp"
        dtTaxPer = pmsFillTable(sqlTaxPer, asCon)

        ' Account numbers whose structure has GSTTYPE 1 are joined into an unquoted comma list for
        ' the IN clauses below.
        dtWS = pmsFillTable("select AccountNo from taxplanstructure where GSTTYPE=1", asCon)

        Dim strAccNo As String = ""
        For j = 0 To dtWS.Rows.Count - 1
            If strAccNo = "" Then
                strAccNo = dtWS.Rows(j).Item("AccountNo").ToString
            Else
                strAccNo = strAccNo & "," & dtWS.Rows(j).Item("AccountNo").ToString
            End If
        Next

        ' Accounts outside the GSTTYPE 1 list keep their full percent, while accounts in the list
        ' get percent/2. For example, a plan at 18 is stored as 9.
        sqlTaxPer = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (" & strAccNo & ") and gsttype<>0"
        strTaxper = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (" & strAccNo & ") order by per1,taxname"
        ' An empty list would produce "in ()", which is invalid SQL. So the plain query over every
        ' gsttype other than 0 is used instead.
        If strAccNo = "" Then
            dtTaxPer = pmsFillTable("select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where gsttype<>0", asCon)
        Else
            dtTaxPer = pmsFillTable(sqlTaxPer & " union all " & strTaxper, asCon)
        End If

        For i = 0 To dtTaxPer.Rows.Count - 1
            ' Each row becomes one temp row: dstring holds the tax name, ddouble the percent and
            ' dinteger the gsttype. Quotes in the name are doubled, and the two numbers are
            ' concatenated as text.
            sqlTaxPer = "insert into temp(dstring,ddouble,dinteger) values ('" & dtTaxPer.Rows(i).Item(0).ToString.Replace("'", "''") & "'," & dtTaxPer.Rows(i).Item(1) & "," & dtTaxPer.Rows(i).Item(2) & ")"
            dtcteper = pmsFillTable(sqlTaxPer, asCon)
        Next
        dtTaxPer.Dispose()
        dtcteper.Dispose()

        Dim st2ssr1 As String
        Dim stmtssr1 As String


        st2ssr1 = Format(cdt1, "MM\/dd\/yyyy")
        stmtssr1 = Format(cdt2, "MM\/dd\/yyyy")

        sqlTaxPer = "select distinct adjustvalue.tono from adjustvalue left join sale on (adjustvalue.fromno=sale.invno and adjustvalue.type=11) where SALE.INVDATE between #" & st2ssr1 & "# and #" & stmtssr1 & "#"
        strTaxper = "select distinct  adjustvalue.fromno as tono from adjustvalue left join sale on (adjustvalue.tono = sale.invno and adjustvalue.type=15) where SALE.INVDATE between #" & st2ssr1 & "# and #" & stmtssr1 & "#"

        sqlTaxPer = "select distinct tono from (" & sqlTaxPer & " union all " & strTaxper & ")"
        dts = pmsFillTable(sqlTaxPer, asCon)

        strAccNo = ""
        For j = 0 To dts.Rows.Count - 1
            If strAccNo = "" Then
                strAccNo = "'" & dts.Rows(j).Item("tono").ToString.Replace("'", "''") & "'"
            Else
                strAccNo = strAccNo & ",'" & dts.Rows(j).Item("tono").ToString.Replace("'", "''") & "'"
            End If
        Next

        Dim partytype As Integer = 0
        ' The first Company row must exist; an empty table raises an error that ends the run. The
        ' value is pasted into each PMS and JMS query as a literal test. With partytype 1 the
        ' condition reads "1=1", while any other value, such as "0=1", makes those queries return
        ' no rows.
        partytype = Val(dtCompany.Rows(0).Item("partytype").ToString)

        If IsDBNull(partytype) Then
            partytype = 0
        Else
            partytype = Val(dtCompany.Rows(0).Item("partytype").ToString)
        End If

        ' PMS and JMS report sales lines (doctype S) and credit-note lines (doctype C) with one
        ' common column list, so the two can be combined with union all.
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' Sale lines are summed per invoice, product, batch, tax, discount, rate and MRP. This
            ' yields one row per distinct combination rather than per detail record. Only products
            ' whose gstProdCategory is 0, 1 or null are kept. RetInvno and RetInvDate are blank,
            ' and ReverseChargeBasis is 0.
            sale = "SELECT distinct 'S' as doctype,sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE, " & _
" StateMaster.StateName, sale.gross, product.pno1 as ProductCode, " & _
" product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, saledetail.batchno, sum(saledetail.quantity) as quantity, " & _
" sum(saledetail.freequantity) as freequantity, sum(saledetail.repqty) as repqty, saledetail.taxper, sum(saledetail.tax) as tax,  " & _
" saledetail.discountper, sum(saledetail.discountrs)as discountrs , sum(saledetail.DisForNet) as DisForNet, saledetail.rate, saledetail.mrp,sale.invtype as StateType, '' as RetInvno, '' as RetInvDate,0 as  ReverseChargeBasis" & _
" FROM ((((sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1) " & _
" LEFT JOIN party ON sale.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
" where sale.invdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND " & CStr(partytype) & "=1 " & _
" and (product.gstProdCategory=1 or product.gstProdCategory=0 " & _
" or product.gstProdCategory is null )  " & _
" group by sale.invno,sale.SeriesName,sale.csno , sale.invdate, sale.pcode , party.pname , party.bstno, Party.STATECODE, StateMaster.StateName, sale.gross, product.pno1 , product.pname , product.ProdPack ," & _
" product.producttype,product.gstProdCategory, saledetail.batchno, saledetail.taxper, saledetail.discountper, saledetail.rate, saledetail.mrp,sale.invtype"


            ' Credit notes use the same column order. Here creditno serves as invno, taxtype as
            ' taxper and rate1 as rate. discountrs and DisForNet are 0, so no rupee discount
            ' reaches pmsCalTaxAmt for these lines. Unlike sales, no product category filter
            ' applies.
            ssr2 = " SELECT  distinct 'C' as doctype,credit.creditno as invno,'' as seriesname,credit.csno , credit.creditdate as invdate  , credit.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
" StateMaster.StateName, credit.gross, creditdetail.pno1 as ProductCode, " & _
 " product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, creditdetail.batchno, sum(creditdetail.quantity) as quantity, " & _
" sum(creditdetail.quantityfree) as freequantity, sum(creditdetail.qtyrepl) as repqty, creditdetail.taxtype as taxper, sum(creditdetail.taxamount) as tax,  " & _
" creditdetail.discountper, 0 as discountrs, 0 as DisForNet, creditdetail.rate1 as rate, creditdetail.mrp,0 as StateType, creditdetail.RetInvno, creditdetail.RetInvDate,0 as  ReverseChargeBasis" & _
" FROM ((((credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1) " & _
" LEFT JOIN party ON credit.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) " & _
" where credit.creditdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND " & CStr(partytype) & "=1  " & _
" group by credit.creditno ,credit.csno , credit.creditdate   , credit.pcode , party.pname , party.bstno, party.STATECODE, StateMaster.StateName, credit.gross, creditdetail.pno1 , product.pname , product.ProdPack ," & _
" product.producttype,product.gstProdCategory, creditdetail.batchno, creditdetail.taxtype,creditdetail.discountper, creditdetail.rate1 , creditdetail.mrp,creditdetail.RetInvno, creditdetail.RetInvDate "

            If strAccNo = "" Then
                strAccNo = "'0'"
            End If

            moneyDt = "SELECT distinct 'Adv' as doctype,[money].mno as invno,'' as seriesname,[money].csno ," & _
" [money].mdate as invdate  , " & _
" moneydetail.pcode as PartyCode, party.pname as PartyName, party.bstno, party.STATECODE, " & _
" StateMaster.StateName, [money].AdvanceAmount as gross, [money].ProductCode as ProductCode, " & _
" product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory,'' as batchno,1 AS QUANTITY, " & _
" 0 as freequantity,0 as repqty, [money].TaxPlanAdvance as taxper, " & _
" [money].AdvanceTaxAmount as tax,    0 as discountper, 0 as discountrs, 0 as DisForNet ,[money].AdvanceTaxOnAmount AS RATE,[money].AdvanceTaxOnAmount AS MRP,0 as StateType,'' as RetInvno, '' as RetInvDate,0 as  ReverseChargeBasis " & _
" FROM (((([money] LEFT JOIN moneydetail ON [money].mno = moneydetail.mno) LEFT JOIN product ON [money].ProductCode = product.pno1) " & _
" LEFT JOIN party ON moneydetail.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode)  " & _
" where [money].AdvanceTaxAmount=0 and [money].isAdvancePayment=1 and moneydetail.acctype='Cr' AND " & CStr(partytype) & "=1 " & _
" AND [money].mno not in (" & strAccNo & ")  and  [money].mdate between #" & st2ssr1 & "# and #" & stmtssr1 & "# "

            ' Setting intoption to 3 here means the union of sales and credit notes is what gets
            ' queried.
            intoption = 3

            If intoption = 3 Then
                totamt = sale & " union all " & ssr2
            ElseIf intoption = 2 Then
                totamt = ssr2
            ElseIf intoption = 1 Then
                totamt = sale
            End If


            ' The union is sorted by date, series and number. The two passes below start a new
            ' output row whenever the key changes from the previous line, so lines of one document
            ' have to arrive next to each other.
            dts = pmsFillTable(totamt & " order by  invdate,seriesname,csno", asCon)
        ElseIf UCase(prjname) = "HMS" Then
            Dim ssr1 As String
            Dim R As String
            Dim fstr, sstr As String

            fstr = ""
            sstr = ""

            ' Checkout lines (doctype C) are kept only when the check-in carries a non-empty
            ' bstno. The LEFT JOIN to temp followed by "temp.dinteger <> 4" also drops lines whose
            ' taxper matches no temp row, because a null dinteger fails the comparison.
            ssr1 = "SELECT  'C' as doctype, Checkout.CheckOutNo as invno , Checkout.CheckOutDate AS invdate, checkin.bstno AS bstno, " & _
            "checkin.statecode AS STATECODE,  StateMaster.StateName, Checkout.gross,checkoutdetail.Days AS quantity,  0 as freequantity, checkoutdetail.TaxPer, " & _
            " checkoutdetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, checkoutdetail.Rate, checkoutdetail.Rate as mrp,temp.ddouble , temp.dinteger,0 as ReverseChargeBasis" & _
            " FROM ((((checkout LEFT JOIN checkoutdetail ON checkout.CheckOutNo = checkoutdetail.CheckOutNo)" & _
            " LEFT JOIN room ON checkoutdetail.roomno = room.roomno) " & _
            " LEFT JOIN checkin  ON checkout.checkinno = checkin.checkinno) left JOIN StateMaster ON checkin.STATECODE = StateMaster.StateCode)" & _
            " LEFT JOIN temp ON checkoutdetail.TaxPer = temp.dstring" & _
            " where checkin.bstno <>'' and Checkout.CheckOutDate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
             " and (room.gstProdCategory=1 or room.gstProdCategory=0  or room.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' When BILLSERIES is null, BILLNO is used as it is. Otherwise the series prefix is cut
            ' off before Val. For example, series "RB" and bill "RB125" give MID("RB125", 3, 5) =
            ' "125", so invno is 125.
            R = " SELECT  'R' as doctype, val(IIF(ISNULL(BILLSERIES),RestaurentBill.BILLNO,MID(RestaurentBill.BILLNO,LEN(BILLSERIES)+1,LEN(RestaurentBill.BILLNO)))) as invno , restaurentbill.Billdate as invdate, restaurentbill.bstno, restaurentbill.STATECODE,  StateMaster.StateName, RestaurentBill.gross," & _
            " RestaurentBilldetail.qty as quantity,  " & _
            " 0  as freequantity, RestaurentBilldetail.taxper, " & _
            " RestaurentBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, RestaurentBilldetail.rate, RestaurentBilldetail.rate as mrp, " & _
            "temp.ddouble , temp.dinteger,0 as ReverseChargeBasis" & _
            " FROM ((((RestaurentBill LEFT JOIN RestaurentBilldetail ON RestaurentBill.Billno = RestaurentBilldetail.Billno)" & _
            " LEFT JOIN items ON RestaurentBilldetail.itemno = items.Itemno) " & _
            " left JOIN StateMaster ON restaurentbill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON RestaurentBilldetail.taxper = temp.dstring)" & _
            "LEFT JOIN RESTAURENT ON RestaurentBill.RestaurentNo=RESTAURENT.SNO " & _
            " where restaurentbill.bstno <>'' " & _
            " AND restaurentbill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
            "and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            ' The restaurant query is wrapped as a derived table, so the union sees its columns by
            ' their alias names only.
            prods = "SELECT  doctype, invno , invdate, bstno, STATECODE, StateName, gross, quantity, freequantity, taxper, " & _
                    " discountper, discountrs, DisForNet, rate, mrp, ddouble , dinteger, ReverseChargeBasis from (" & R & ")as mr"

            ' Food bill lines and, below, service bill lines both carry doctype F. They share one
            ' numbering, so in the output both get the F&S- prefix.
            fstr = " SELECT  'F' as doctype,val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE, " & _
            " StateMaster.StateName," & _
            " FoodNServiceBill.gross," & _
            " Foodbilldetail.qty as quantity,  " & _
            " 0  as freequantity, FoodBilldetail.taxper, " & _
            " Foodbilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, Foodbilldetail.Rate, Foodbilldetail.Rate as mrp, " & _
            "temp.ddouble , temp.dinteger,0 as ReverseChargeBasis FROM (((FoodNServiceBill LEFT JOIN FoodBilldetail ON FoodNServiceBill.Billno = FoodBilldetail.Billno)" & _
            " LEFT JOIN items ON FoodBilldetail.itemno = items.Itemno) " & _
            " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON FoodBilldetail.taxper = temp.dstring " & _
            "where FoodNServiceBill.bstno <>'' " & _
            " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
            "and (items.gstProdCategory=1 or items.gstProdCategory=0 or items.gstProdCategory is null ) and temp.dinteger <> 4 "

            sstr = " SELECT  'F' as doctype, val(FoodNServiceBill.Billno) as invno , FoodNServiceBill.Billdate as invdate, FoodNServiceBill.bstno, FoodNServiceBill.STATECODE, " & _
           " StateMaster.StateName," & _
           " FoodNServiceBill.gross," & _
           " ServiceBilldetail.qty as quantity,  " & _
           " 0  as freequantity, ServiceBilldetail.taxper, " & _
           " ServiceBilldetail.Disper as discountper, 0 as discountrs, 0 as DisForNet, ServiceBilldetail.Rate, ServiceBilldetail.Rate as mrp, " & _
           "temp.ddouble , temp.dinteger,0 as ReverseChargeBasis FROM (((FoodNServiceBill LEFT JOIN ServiceBilldetail ON FoodNServiceBill.Billno = ServiceBilldetail.Billno)" & _
           " LEFT JOIN services ON ServiceBilldetail.serviceno = services.serviceno) " & _
           " left JOIN StateMaster ON FoodNServiceBill.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON ServiceBilldetail.taxper = temp.dstring " & _
           "where FoodNServiceBill.bstno <>'' " & _
           " AND FoodNServiceBill.Billdate between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# " & _
           "and (services.gstProdCategory=1 or services.gstProdCategory=0 or services.gstProdCategory is null ) and temp.dinteger <> 4 "
            ' Union all keeps a food line and a service line that match in every column.
            prodf = fstr & " union all " & sstr

            strsql = ""
            ' 7 takes all three sources and 6 takes checkout with restaurant. 5 takes checkout
            ' with food and service, and 4 takes checkout alone. 3 takes restaurant with food and
            ' service, 2 restaurant alone and 1 food and service alone.
            If intoptionCSR = 7 Then
                '1 to 7
                If prods <> "" And prodf <> "" Then
                    strsql = ssr1 & " union all " & prods & " union all " & prodf & " order by  invdate,invno, ddouble,taxper"
                Else
                    strsql = ssr1 & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                End If

            Else
                If intoptionCSR = 6 Then
                    If prods <> "" Then
                        strsql = ssr1 & " union all " & prods & " order by  invdate,invno, temp.ddouble,taxper"
                    Else
                        strsql = ssr1 & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                    End If

                Else
                    If intoptionCSR = 5 Then
                        If prodf <> "" Then
                            strsql = ssr1 & " union all " & prodf & " order by  invdate,invno, temp.ddouble,taxper"
                        Else
                            strsql = ssr1 & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                        End If
                    Else
                        If intoptionCSR = 4 Then
                            strsql = ssr1 & " order by  Checkout.CheckOutDate,Checkout.CheckOutNo, temp.ddouble,checkoutdetail.taxper"
                        Else
                            If intoptionCSR = 3 Then
                                If prods <> "" And prodf <> "" Then
                                    strsql = prods & " union all " & prodf & " order by  invdate,invno, temp.ddouble,taxper"
                                End If
                            Else
                                If intoptionCSR = 2 Then
                                    If prods <> "" Then
                                        strsql = prods & " order by invdate,invno, ddouble,taxper"
                                    End If
                                Else
                                    If intoptionCSR = 1 Then
                                        If prodf <> "" Then
                                            strsql = prodf & " order by  invdate,invno, temp.ddouble,taxper"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' dts now holds one row per source line. Every column the passes below read (bstno,
            ' InvNo, gross, doctype, taxper and the rest) is aliased identically in each query.
            dts = pmsFillTable(strsql, asCon)

        End If


        Dim igst, cgst, sgst, Vat12, Vat14, Cess, TR500, TC500 As String

        igst = "": cgst = "": sgst = "": Vat12 = "": Vat14 = "": Cess = "": TR500 = "" : TC500 = ""

        ' tvalue1 totals column 9 over sale lines, and tvalue5 totals gross once per document.
        Dim tvalue1, tvalue2, tvalue3, tvalue4, tvalue5, tvalue6, tvalue7 As Double

        Dim resadvtaxAmount As Double


        i = 0
        j = 0
        dblAmount1 = 0
        dblQty = 0
        dblDisRs = 0
        dblDisForNet = 0

        tvalue1 = 0
        tvalue2 = 0
        tvalue3 = 0
        tvalue4 = 0
        tvalue5 = 0
        tvalue6 = 0
        tvalue7 = 0

        Dim cellValue = ""

        ' First pass: only counts the documents, adding one empty dtMain row each time the key
        ' differs from the previous line's key.
        For i = 0 To dts.Rows.Count - 1
            ' The key joins GSTIN, invoice number and gross with spaces. Three lines of invoice
            ' 101 for one GSTIN with gross 500 share the key "X 101 500" and so yield one row.
            strHsnCode = dts.Rows(i).Item("bstno").ToString & " " & dts.Rows(i).Item("InvNo").ToString & " " & dts.Rows(i).Item("gross").ToString

            If UCase(strHsnCode) <> UCase(cellValue) Then
                drReport = dtMain.NewRow()
                dtMain.Rows.Add(drReport)

            End If
            cellValue = dts.Rows(i).Item("bstno").ToString & " " & dts.Rows(i).Item("InvNo").ToString & " " & dts.Rows(i).Item("gross").ToString

        Next

        strHsnCode = ""
        cellValue = ""

        ' j1 starts at 2 and is raised before the first write, so the first document lands on row
        ' 3. This lines up with the appended rows only when dtMain arrived with exactly three
        ' rows.
        Dim j1 As Integer = 2
        Dim check As Boolean = False
        Dim j2 As Integer = 3
        j = 0

        Dim prevInvNo As String = ""
        Dim prevDocType As String = ""

        Dim rowCount As Integer = 0  'added to count the number of entry lines in the excel

        ' Second pass: the same key test moves j1 to the next appended row, and every line then
        ' rewrites that row's document fields.
        For j = 0 To dts.Rows.Count - 1

            strHsnCode = dts.Rows(j).Item("bstno").ToString & " " & dts.Rows(j).Item("InvNo").ToString & " " & dts.Rows(j).Item("gross").ToString

            ' The per-document sums for columns 9 and 10 restart at zero for each new document.
            If UCase(strHsnCode) <> UCase(cellValue) Then
                j1 = j1 + 1

                dblAmount1 = 0
                dblDisRs = 0
                dblDisForNet = 0
                resadvtaxAmount = 0
            End If

            cellValue = dts.Rows(j).Item("bstno").ToString & " " & dts.Rows(j).Item("InvNo").ToString & " " & dts.Rows(j).Item("gross").ToString

            dblQty = 0.0#
            ' The columns are filled as follows: 0 GSTIN, 1 invoice number, 2 date, 3 gross, 4
            ' state, 5 reverse charge, 6 type, 7 blank, 8 taxable value, 9 first tax-entry amount,
            ' 10 type-4 tax amount.
            dtMain.Rows(j1).Item(0) = dts.Rows(j).Item("bstno")   'GSTIN
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                dtMain.Rows(j1).Item(1) = dts.Rows(j).Item("InvNo")
            Else
                ' HMS numbers come from separate series, so the prefix keeps, for example,
                ' checkout 12 and restaurant bill 12 distinct in column 1.
                If UCase(prjname) = "HMS" Then
                    If UCase(dts.Rows(j).Item("doctype").ToString) = "C" Then
                        dtMain.Rows(j1).Item(1) = "CHKOUT-" & dts.Rows(j).Item("InvNo")
                    ElseIf UCase(dts.Rows(j).Item("doctype").ToString) = "R" Then
                        dtMain.Rows(j1).Item(1) = "RES-" & dts.Rows(j).Item("InvNo")
                    ElseIf UCase(dts.Rows(j).Item("doctype").ToString) = "F" Then
                        dtMain.Rows(j1).Item(1) = "F&S-" & dts.Rows(j).Item("InvNo")
                    End If
                End If
            End If

            ' The date becomes day-month-year text with a short month name, such as 03-Jun-2017.
            dtMain.Rows(j1).Item(2) = Format(dts.Rows(j).Item("InvDate"), "dd-MMM-yyyy")   '"03-JUN-2017" 
            dtMain.Rows(j1).Item(3) = Format(dts.Rows(j).Item("Gross"), "########0.00")
            sale = CType(dts.Rows(j).Item("InvNo"), String)
            saleR = CType(dts.Rows(j).Item("doctype"), String)
            ' Gross is added once per document, tested on invoice number and doctype. Invoice
            ' S/101 with gross 500 spread over three lines adds 500 once. A credit note with the
            ' same number still counts, because its doctype differs.
            If sale <> prevInvNo Or saleR <> prevDocType Then
                tvalue5 = tvalue5 + dts.Rows(j).Item("Gross")
            End If
            prevDocType = CType(dts.Rows(j).Item("doctype"), String)
            prevInvNo = CType(dts.Rows(j).Item("InvNo"), String)

            ' The state column is set only when both code and name are present, and is then
            ' written as "code-name". Otherwise it stays empty.
            If Not (IsDBNull(dts.Rows(j).Item("StateCode")) Or IsDBNull(dts.Rows(j).Item("StateName"))) Then
                dtMain.Rows(j1).Item(4) = dts.Rows(j).Item("StateCode") & "-" & dts.Rows(j).Item("StateName")
            End If
            ' Every query above selects 0 for ReverseChargeBasis, so this column reads "N".
            If (dts.Rows(j).Item("ReverseChargeBasis") = 0) Then
                dtMain.Rows(j1).Item(5) = "N"
            Else
                dtMain.Rows(j1).Item(5) = "Y"
            End If

            dtMain.Rows(j1).Item(6) = "Regular"

            dtMain.Rows(j1).Item(7) = ""
            Dim taxstr As String = ""
            Dim dtamt As Double = 0

            ' The rupee discounts for the line are combined into one amount before the tax
            ' calculation.
            dtamt = txcNum(dts.Rows(j).Item("discountrs")) + txcNum(dts.Rows(j).Item("DisForNet"))

            Dim sssbhag1 As Double = 0
            Dim taxp As Double = 0
            ' The line's tax plan, quantity, rate, MRP, free quantity, discount percent and rupee
            ' discount go to pmsCalTaxAmt, together with both tax tables. Only the breakdown it
            ' leaves in taxstr is used below.
            taxp = pmsCalTaxAmt(asCon, dts.Rows(j).Item("taxper"), dts.Rows(j).Item("quantity"),
                                                          dts.Rows(j).Item("rate"), dts.Rows(j).Item("mrp"),
                                                          dts.Rows(j).Item("freequantity"), dts.Rows(j).Item("discountper"), 0, 0, 0,
                                                          dtamt,
                                                          taxstr, dtTaxPlan, dtTaxPlanStructure, "PMS", 0, Nothing)
            Dim tcsper As Double = 0

            dtgross = 0
            If taxstr <> "" Then
                ' taxstr holds entries separated by "|PMS|", and each entry holds fields separated
                ' by ";". Fields 0, 1, 2, 3 and 5 are read. An entry with fewer than six fields
                ' raises an error that ends the run.
                Dim asplitArr() As String = Split(taxstr, "|PMS|", , CompareMethod.Binary) '* First Split
                For sr = 0 To asplitArr.Length - 1
                    Dim asplitArr1() As String = Split(asplitArr(sr), ";", , CompareMethod.Binary) '*Second Split
                    Dim P_PNm As String = ""
                    P_PNm = asFilterParty(dtParty, Val(asplitArr1(3)))

                    dtgross = dtgross + Val(asplitArr1(1))
                    ' tcsper keeps the first non-zero field 0 among the line's entries, and later
                    ' entries do not replace it.
                    If tcsper = 0 Then
                        tcsper = Val(asplitArr1(0))
                    End If

                    ' Val("") is 0, so the explicit empty test keeps entries without a type out of
                    ' this branch. sssbhag1 restarts at zero on each line. For example, two type-0
                    ' entries with field 1 values of 500 and 300 set column 8 to 800.00, and a
                    ' later line of the same document overwrites it.
                    If (Val(asplitArr1(5)) = 0 Or Val(asplitArr1(5)) = 2) And Not asplitArr1(5) = "" Then
                        sssbhag1 = sssbhag1 + Val(asplitArr1(1))
                        dtMain.Rows(j1).Item(8) = Format(sssbhag1, "#######0.00")    'total Value

                    ElseIf Val(asplitArr1(5)) = 1 Then
                        dtMain.Rows(j1).Item(8) = Format(Val(asplitArr1(1)), "#######0.00")    'total Value

                    End If

                    If Not asplitArr1(5) = "" Then
                        ' Type-4 amounts (field 2) accumulate per document in column 10 and across
                        ' all documents in dtcessAmount.
                        If Val(asplitArr1(5)) = 4 Then
                            dblAmount1 = dblAmount1 + Val(asplitArr1(2))
                            dtMain.Rows(j1).Item(10) = Format(dblAmount1, "#######0.00")
                            dtcessAmount = dtcessAmount + Val(asplitArr1(2))
                        End If
                    End If
                Next
            End If


            ' Column 9 adds tcsper per document, and the running total feeds a different grand
            ' total depending on doctype. Restaurant and F rows match no branch here, so their
            ' column 9 stays empty.
            If dts.Rows(j).Item("doctype").ToString = "S" Then
                dblDisRs = dblDisRs + Val(tcsper)
                dtMain.Rows(j1).Item(9) = Format(dblDisRs, "#######0.00")
                tvalue1 = tvalue1 + Val(tcsper)
            ElseIf dts.Rows(j).Item("doctype").ToString = "C" Then
                dblDisForNet = dblDisForNet + Val(tcsper)
                dtMain.Rows(j1).Item(9) = Format(dblDisForNet, "#######0.00")
                dttax = dttax + Val(tcsper)
            ElseIf dts.Rows(j).Item("doctype").ToString = "Adv" Then
                resadvtaxAmount = resadvtaxAmount + Val(tcsper)
                dtMain.Rows(j1).Item(9) = Format(resadvtaxAmount, "#######0.00")
                dtmoneyDt = dtmoneyDt + Val(tcsper)
            End If


        Next

        '//////added for count the no. of rows
        Dim rowCountS As Integer = 0
        Dim rowCountD As Integer = 0

        ' The distinct-value counts over these two named columns include whatever rows 0 to 2 hold
        ' there, and 3 is subtracted for them below.
        Dim dtrowS As DataTable = dtMain.DefaultView.ToTable(True, "Summary For B2B(4)")

        rowCountS = dtrowS.Rows.Count

        Dim dtrowD As DataTable = dtMain.DefaultView.ToTable(True, "A1")
        rowCountD = dtrowD.Rows.Count

        ' Row 1 is the summary row: its columns 0 and 1 get the counts of distinct values in the
        ' two named columns.
        dtMain.Rows(1).Item(0) = rowCountS - 3
        dtMain.Rows(1).Item(1) = rowCountD - 3
        ' Total gross, counting each document once, as gathered in the second pass.
        dtMain.Rows(1).Item(3) = Format(tvalue5, "#######0.00")
        ' Column 9 of the summary is the sale total minus the C total and dtmoneyDt. With sales of
        ' 180 and C rows of 30, it shows 150.00.
        dtMain.Rows(1).Item(9) = Format(Val(tvalue1 - (dttax + dtmoneyDt)), "#######0.00")
        dtMain.Rows(1).Item(10) = Format(dtcessAmount, "#######0.00")

        ' Only a successful run copies the finished table back to the caller through the ByRef
        ' dtmain2.
        If flagg Then dtmain2 = dtMain.Copy

        ' Exit Sub keeps a normal run from falling into the handler below.
        Exit Sub
DataFailed:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub

End Module
