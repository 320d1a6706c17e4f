' Builds the unregistered-supplier purchase summary rows of a GST report inside a DataTable that
' the caller supplies. It first rebuilds the shared temp table with one row per GST tax name,
' percent and type. It then queries purchase and/or transfer-in lines for parties that have no
' bstno, joining each line's taxper to that temp table. The ordered result is walked twice: the
' first pass appends one output row per party, invoice, gross and tax-percent key, and the second
' fills those rows with invoice details and with per-type tax and ITC amounts parsed from what
' pmsCalTaxAmt returns. Report totals go into row 1, eligibility labels are reapplied at the end,
' and when flag is set the finished table is copied into dtmain2.
Imports System.Data.OleDb

Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Math
Imports System.IO.Compression
Imports System.Web.Script.Serialization

Partial Module pmsMdlGSTReports

    ''' <summary>
    ''' Preconditions follow from the code. dtMain must already have at least 18 columns, including
    ''' ones named "Summary Of Supplies From Unregistered Suppliers B2BUR(4B)" and "A1". It also
    ''' needs three leading rows, because data rows are written from index 3 and totals to index 1.
    ''' FromDate and ToDate are overwritten before use, so the caller's values have no effect. When
    ''' useCusParty is true the selection dialog replaces ssno1–ssno3.
    ''' </summary>
    Private Sub MR_PrepairDataTableWithqueryPURGSTR4(dtMain As DataTable, FromDate As Date, ToDate As Date, prjname As String, asCon As OleDbConnection, Optional useCusParty As Boolean = True, Optional ssno1 As Integer = 0, Optional ssno2 As Integer = 0, Optional ssno3 As Integer = 0, Optional ByRef dtmain2 As DataTable = Nothing, Optional flag As Boolean = False)
        ' With On Error Resume Next, any failing statement (a query error, a missing column, a bad
        ' conversion) is skipped and execution continues at the next line, so the method can
        ' return with partially filled rows instead of raising.
        On Error Resume Next

        Dim dtreport As New DataTable
        Dim dtsrno As New DataTable
        Dim dtitem_search As New DataTable
        Dim dtpartyname_search As New DataTable
        Dim DR As DataRow
        Dim dt1 As New DataTable
        Dim dttemp As New DataTable
        Dim dttemp2 As New DataTable
        Dim dttempPUR As New DataTable
        Dim dttempPUR2 As New DataTable

        Dim dbltotalvalue As Double
        Dim dblTotalTax4 As Double
        Dim dblToTaxableValue As Double

        Dim SSQL3 As String
        Dim sql4 As String
        Dim sql5 As String

        Dim dtTaxPlan As New DataTable
        Dim dtTaxStr As New DataTable
        Dim dtParty As New DataTable
        Dim dtCompany As New DataTable
        Dim dt As New DataTable

        dbltotalvalue = 0
        dblTotalTax4 = 0
        dblToTaxableValue = 0
        ' With flag set, dtmain2 is emptied of both rows and columns up front, and it is refilled
        ' only by the copy at the very end. A caller passing flag must therefore also pass a
        ' table.
        If (flag = True) Then

            dtmain2.Clear()
            dtmain2.Columns.Clear()

        End If

        ' The lookup tables are loaded once and passed to pmsCalTaxAmt and asFilterParty for every
        ' line instead of being queried per detail row. dtCompany row 0 also supplies the
        ' partytype gate and the home state code used below.
        dtTaxPlan = pmsFillTable("Select * from taxplan", asCon)
        dtTaxStr = pmsFillTable("select * from taxplanstructure", asCon)
        dtParty = pmsFillTable("select * from Party", asCon)
        dtCompany = pmsFillTable("select * from Company", asCon)

        ' The report period always comes from the shared P_Dt1/P_Dt2 values, whatever dates were
        ' passed in.
        FromDate = JK_ModCommonForAll.P_Dt1
        ToDate = JK_ModCommonForAll.P_Dt2

        ' pur_c selects the source documents: 1 is purchase only, 2 is transfer-in only, 3 is both
        ' combined by a union.
        Dim pur_c As Integer = 1
        sql5 = ""
        sql4 = ""
        Dim tin_itc As Integer = 0
        Dim tin_c As Integer = 0
        Dim pur_tin As String = ""
        Dim pur_tin_gross_disc_detail_qty1 As String = ""
        Dim pur_msme As String = ""
        Dim tin_msme As String = ""
        Dim cuspartyno As String = ""

        ' With useCusParty the JK_FrmCusparty dialog decides which documents and which numbering
        ' mode are used. Without it, PMS/JMS fall back to purchases only with the ssno values as
        ' passed, and HMS to tin_c 7.
        If useCusParty Then
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then '' || PMS
                Dim SLsql As String = "|SL|PURCHASE,TRANSFERIN"
                Dim bilsno As String = "Select All"
                Dim maxbilsno As String = "1000"
                Dim minbilsno As String = "1"
                Dim purtype As String = "BY RECEIVING NO AND RECEIVING DATE,BY INVOICE NO AND INVOICE DATE,BY RECEIVING NO AND INVOICE DATE"
                Dim salestype As String = "Select All"
                Dim maxsalestype As String = "2500"
                Dim minsalestype As String = "1"
                ' JK_LoadCusparty shows the selection form configured by these strings. The code
                ' below reads the user's ticks from DataGridView1 and DataGridView2 on that same
                ' form instance, so it must run before the form is closed.
                Call JK_LoadCusparty(SLsql, 1, bilsno, maxbilsno, minbilsno, 1, asCon, 0, "", "", purtype, 1, salestype, maxsalestype, minsalestype, 2, asCon, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                ' If the user closed the form instead of confirming, JK_Close is set and the
                ' method returns without producing any rows.
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' As used below, row 0 means purchase and row 1 means transfer-in. Both ticked
                ' gives pur_c 3, only row 0 gives 1 and only row 1 gives 2. With neither ticked,
                ' pur_c keeps its default of 1.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True And JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    pur_c = 3
                ElseIf JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    pur_c = 1
                ElseIf JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                    pur_c = 2
                End If
                ' Each tick in DataGridView2 sets one ssno flag. Several may be set, but the later
                ' If/ElseIf chains give ssno1 priority, then ssno2, then ssno3.
                If JK_FrmCusparty.DataGridView2.Rows(0).Cells(0).Value = True Then
                    ssno1 = 1
                Else
                    ssno1 = 0
                End If
                If JK_FrmCusparty.DataGridView2.Rows(1).Cells(0).Value = True Then
                    ssno2 = 1
                Else
                    ssno2 = 0
                End If
                If JK_FrmCusparty.DataGridView2.Rows(2).Cells(0).Value = True Then
                    ssno3 = 1
                Else
                    ssno3 = 0
                End If
                ' The form is closed only after all its grid values have been read.
                JK_FrmCusparty.Close()
            ElseIf UCase(prjname) = "HMS" Then ''|| HMS
                Dim SLsql As String = "|SL|CHECKOUT,RESTAURENT,FOOD&SERVICE"
                Dim bilsno As String = "Select All"
                Dim maxbilsno As String = "1000"
                Dim minbilsno As String = "1"
                Call JK_LoadCusparty(SLsql, 1, bilsno, maxbilsno, minbilsno, 1, asCon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0)
                If JK_FrmCusparty.JK_Close Then Exit Sub
                ' The three ticks act like bits worth 4, 2 and 1 for rows 0, 1 and 2, so rows 0
                ' and 2 ticked gives 5. Nothing ticked is treated the same as all three ticked and
                ' gives 7.
                If JK_FrmCusparty.DataGridView1.Rows(0).Cells(0).Value = True Then
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            tin_c = 7
                        Else
                            tin_c = 6
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            tin_c = 5
                        Else
                            tin_c = 4
                        End If
                    End If
                Else
                    If JK_FrmCusparty.DataGridView1.Rows(1).Cells(0).Value = True Then
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            tin_c = 3
                        Else
                            tin_c = 2
                        End If
                    Else
                        If JK_FrmCusparty.DataGridView1.Rows(2).Cells(0).Value = True Then
                            tin_c = 1
                        Else
                            tin_c = 7
                        End If
                    End If
                End If
                JK_FrmCusparty.Close()
            End If
        Else
            ' Without the dialog, PMS/JMS keep purchase-only output and the ssno values passed in
            ' by the caller.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                pur_c = 1
            ElseIf UCase(prjname) = "HMS" Then
                tin_c = 7
            End If
        End If
        Dim s As String
        ' The temp table is shared scratch storage. Clearing it first means the joins below see
        ' only the tax rows inserted in this run. pmsFillTable is used here to run non-query
        ' statements as well.
        s = "delete * from temp"
        dttemp = pmsFillTable(s, asCon)
        Dim intI As Integer

        ' Accounts without any GST type 1 structure line are listed with their full percent,
        ' skipping their type 0 lines.
        s = "select distinct taxname,percent as per1,taxplanstructure.gsttype from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account not in (select AccountNo from taxplanstructure where GSTTYPE=1) and gsttype<>0"
        ' Accounts that do have a type 1 structure line are listed with half their percent for
        ' every structure type under them. For example, a plan percent of 18 becomes 9.
        pur_msme = "select distinct taxname,percent/2 as per1,taxplanstructure.gsttype  from taxplan inner join taxplanstructure on taxplan.account=taxplanstructure.AccountNo where account in (select AccountNo from taxplanstructure where GSTTYPE=1) order by per1,taxname"

        ' UNION ALL keeps both halves even where a tax name appears in each.
        dttemp = pmsFillTable((s & " union all " & pur_msme), asCon)

        For intI = 0 To dttemp.Rows.Count - 1
            ' Each tax row becomes temp(dstring = tax name, ddouble = percent, dinteger = GST
            ' type). Single quotes in names are doubled so the literal stays valid, while the two
            ' numeric fields are inserted unquoted.
            s = "insert into temp(dstring,ddouble,dinteger) values ('" & Replace(dttemp.Rows(intI).Item(0).ToString, "'", "''") & "'," & (dttemp.Rows(intI).Item(1)) & "," & (dttemp.Rows(intI).Item(2)) & ")"
            dttemp2 = pmsFillTable(s, asCon)
        Next

        dttemp.Dispose()
        dttemp2.Dispose()

        Dim readrecords As Integer = 0

        ' readrecords is inlined into the WHERE clauses as "N=1". The detail queries therefore
        ' return rows only when the company's partytype evaluates to 1; any other value leaves dt1
        ' empty and the method exits at the row-count check.
        readrecords = Val(dtCompany.Rows(0).Item("partytype").ToString)
        If IsDBNull(readrecords) Then
            readrecords = 0
        Else
            readrecords = Val(dtCompany.Rows(0).Item("partytype").ToString)
        End If

        Dim pur_Invno As String = ""
        Dim tin_Invno As String = ""
        Dim pur_InvDate As String = ""
        Dim tin_InvDate As String = ""
        Dim pur_groupby As String = ""
        Dim tin_groupby As String = ""

        ' Numbering modes, checked in this priority: ssno1 uses sno as the invoice number with
        ' sdate; ssno2 uses invno with invdate; ssno3 uses sno with invdate; otherwise invno with
        ' sdate. pur_InvDate/tin_InvDate name the column that the period filter applies to.
        If ssno1 = 1 Then
            pur_Invno = "purchase.sno AS invno, purchase.sdate AS invdate,"
            tin_Invno = "transferin.sno AS invno, transferin.sdate AS invdate,"
            pur_InvDate = "purchase.sdate"
            tin_InvDate = "transferin.sdate"

        ElseIf ssno2 = 1 Then
            pur_Invno = "purchase.invno, purchase.invdate,purchase.sno,"
            tin_Invno = "transferin.Invno, transferin.invdate,transferin.sno,"
            pur_InvDate = "purchase.invdate"
            tin_InvDate = "transferin.invdate"
        ElseIf ssno3 = 1 Then
            pur_Invno = "purchase.sno AS invno, purchase.invdate,"
            tin_Invno = "transferin.sno AS invno, transferin.invdate,"
            pur_InvDate = "purchase.invdate"
            tin_InvDate = "transferin.invdate"
        Else
            pur_Invno = "purchase.invno, purchase.sdate AS invdate,purchase.sno,"
            tin_Invno = "transferin.Invno, transferin.sdate AS invdate,transferin.sno,"
            pur_InvDate = "purchase.sdate"
            tin_InvDate = "transferin.sdate"
        End If

        ' GROUP BY text is built only for the combined pur_c 3 case, where each half of the union
        ' needs its own clause. For pur_c 1 or 2 the clause is appended when SSQL3 is assembled,
        ' so sql4 and sql5 end without one. Each clause lists every non-aggregated column,
        ' including that mode's number and date columns.
        If pur_c = 3 Then


            If ssno1 = 1 Then
                pur_groupby = "group by purchase.sno, purchase.sdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"
                tin_groupby = "group by transferin.sno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"

            ElseIf ssno2 = 1 Then
                pur_groupby = "group by purchase.invno, purchase.invdate,purchase.sno, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"
                tin_groupby = "group by transferin.invno, transferin.invdate,transferin.sno, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"
            ElseIf ssno3 = 1 Then
                pur_groupby = "group by purchase.sno, purchase.invdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"
                tin_groupby = "group by transferin.sno, transferin.invdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"
            Else
                pur_groupby = "group by purchase.invno, purchase.sdate,purchase.sno, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger"
                tin_groupby = "group by transferin.invno, transferin.sdate,transferin.sno, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger"

            End If
        End If
        If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
            ' Selects purchase lines whose party is not partytype 1 and has no bstno, dated within
            ' the period, with gstProdCategory 0, 1 or empty, and whose tax's temp.dinteger is not
            ' 4. Quantities and gross are summed per group, and discountrs/DisForNet are fixed at
            ' 0. Because the WHERE tests temp.dinteger, lines whose taxper matches no temp row are
            ' excluded too.
            sql4 = "SELECT 'P' as doctype," & pur_Invno & " purchase.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, SUM(purchase.gross) AS GROSS, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, purchasedetail.batchno, sum(purchasedetail.qtybilled) as quantity,  sum(purchasedetail.qtyfree) as freequantity, sum(purchasedetail.qtyrepl) as replqty, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, 0 as discountrs, 0 as DisForNet, purchasedetail.purchaserate as rate, purchasedetail.mrp, '' as RetInvno, Null as RetInvDate,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger FROM ((((purchase LEFT JOIN purchasedetail ON purchase.sno = purchasedetail.sno) LEFT JOIN product ON purchasedetail.pno1 = product.pno1)  LEFT JOIN party ON purchase.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON purchasedetail.taxper = temp.dstring where party.partytype <> 1 and (party.bstno IS NULL OR  party.bstno = '') and " & pur_InvDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "# AND " & readrecords & "=1  and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 " & pur_groupby & ""
            ' Transfer-in lines use the same filters. They carry doctype 'TIN' and a constant
            ' ReverseChargeBasis of 0, so both selects line up column for column in the union.
            sql5 = "SELECT  'TIN' as doctype," & tin_Invno & "  transferin.pcode as PartyCode, party.pname as PartyName, party.bstno, Party.STATECODE,  StateMaster.StateName, SUM(transferin.gross) AS GROSS, product.pno1 as ProductCode,  product.pname as ProductName, product.ProdPack as HSNCode, product.producttype,product.gstProdCategory, transferindetail.batchno, sum(transferindetail.qtybilled) as quantity,  sum(transferindetail.qtyfree) as freequantity, sum(transferindetail.qtyrepl) as replqty, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, 0 as discountrs, 0 as DisForNet, transferindetail.purchaserate as rate, transferindetail.mrp, '' as RetInvno, Null as RetInvDate,0 as ReverseChargeBasis,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger FROM ((((transferin LEFT JOIN transferindetail ON transferin.sno = transferindetail.sno) LEFT JOIN product ON transferindetail.pno1 = product.pno1)  LEFT JOIN party ON transferin.pcode = party.pcode) left JOIN StateMaster ON party.STATECODE = StateMaster.StateCode) LEFT JOIN temp ON transferindetail.taxper = temp.dstring where party.partytype <> 1 and (party.bstno IS NULL OR  party.bstno = '') and " & tin_InvDate & " between #" & Format(FromDate, "MM\/dd\/yyyy") & "# and #" & Format(ToDate, "MM\/dd\/yyyy") & "#  AND " & readrecords & "=1  and (product.gstProdCategory=1 or product.gstProdCategory=0  or product.gstProdCategory is null ) and temp.dinteger <> 4 " & tin_groupby & ""
            If pur_c = 3 Then

                If ssno1 = 1 Then

                    ' For sno-based numbering the union is wrapped in an outer select so
                    ' val(invno) sorts numerically: 10 then follows 9 instead of 1. In the
                    ' invno-based modes the union is sorted directly with invno compared as text.
                    SSQL3 = "SELECT doctype,val(invno) as invno, invdate, PartyCode, PartyName,bstno,STATECODE, StateName, GROSS, ProductCode,ProductName,HSNCode, producttype,gstProdCategory, batchno, quantity,  freequantity, replqty, taxper, tax,  discountper, discountrs, DisForNet, rate, mrp, RetInvno,RetInvDate,ReverseChargeBasis,producttype,itc,ProductPos, ddouble, dinteger  from (" & sql4 & " union all " & sql5 & ")  order by  invdate,val(invno),gross, temp.ddouble,taxper"
                ElseIf ssno2 = 1 Then
                    SSQL3 = "" & sql4 & " union all " & sql5 & "  order by  invdate,invno,gross, temp.ddouble,taxper"
                ElseIf ssno3 = 1 Then
                    SSQL3 = "SELECT doctype,val(invno) as invno, invdate, PartyCode, PartyName,bstno,STATECODE, StateName, GROSS, ProductCode,ProductName,HSNCode, producttype,gstProdCategory, batchno, quantity,  freequantity, replqty, taxper, tax,  discountper, discountrs, DisForNet, rate, mrp, RetInvno,RetInvDate,ReverseChargeBasis,producttype,itc,ProductPos, ddouble, dinteger  from (" & sql4 & " union all " & sql5 & ")  order by  invdate,val(invno),gross, temp.ddouble,taxper"

                Else
                    SSQL3 = "" & sql4 & " union all " & sql5 & "  order by  invdate,invno,gross, temp.ddouble,taxper"
                End If


            ElseIf pur_c = 2 Then
                If ssno1 = 1 Then
                    ' For transfer-in only, the GROUP BY matching the numbering mode is appended
                    ' here. Ordering is by date, then number (val(sno) in sno-based modes), then
                    ' summed gross, tax percent and taxper.
                    SSQL3 = "" & sql5 & " group by transferin.sno, transferin.sdate, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.sdate,val(transferin.sno),sum(transferin.gross), temp.ddouble,taxper"
                ElseIf ssno2 = 1 Then
                    SSQL3 = "" & sql5 & " group by transferin.invno, transferin.invdate,transferin.sno, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.invdate,transferin.invno,sum(transferin.gross), temp.ddouble,taxper"
                ElseIf ssno3 = 1 Then
                    SSQL3 = "" & sql5 & " group by transferin.sno, transferin.invdate,transferin.sno, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.invdate,val(transferin.sno),sum(transferin.gross), temp.ddouble,taxper"
                Else
                    SSQL3 = "" & sql5 & " group by transferin.invno, transferin.sdate,transferin.sno, transferin.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, transferindetail.batchno, transferindetail.taxper, transferindetail.tax,  transferindetail.discountper, transferindetail.purchaserate , transferindetail.mrp,product.producttype,product.itc,transferindetail.ProductPos, temp.ddouble, temp.dinteger order by  transferin.sdate,transferin.invno,sum(transferin.gross), temp.ddouble,taxper"
                End If

            ElseIf pur_c = 1 Then

                If ssno1 = 1 Then
                    ' For purchase only, the same pattern applies to sql4, with ReverseChargeBasis
                    ' also in the GROUP BY because the purchase select returns it as a column.
                    SSQL3 = "" & sql4 & " group by purchase.sno, purchase.sdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger order by  purchase.sdate,val(purchase.sno),sum(purchase.gross), temp.ddouble,taxper"
                ElseIf ssno2 = 1 Then
                    SSQL3 = "" & sql4 & " group by purchase.invno, purchase.invdate,purchase.sno, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger order by  purchase.invdate,purchase.invno,sum(purchase.gross), temp.ddouble,taxper"

                ElseIf ssno3 = 1 Then
                    SSQL3 = "" & sql4 & " group by purchase.sno, purchase.invdate, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger order by  purchase.invdate,val(purchase.sno),sum(purchase.gross), temp.ddouble,taxper"

                Else
                    SSQL3 = "" & sql4 & " group by purchase.invno, purchase.sdate,purchase.sno, purchase.pcode , party.pname , party.bstno, Party.STATECODE,  StateMaster.StateName, product.pno1 ,  product.pname , product.ProdPack , product.producttype,product.gstProdCategory, purchasedetail.batchno, purchasedetail.taxper, purchasedetail.tax,  purchasedetail.discountper, purchasedetail.purchaserate , purchasedetail.mrp,purchase.ReverseChargeBasis,product.producttype,product.itc,purchasedetail.ProductPos, temp.ddouble, temp.dinteger order by  purchase.sdate,purchase.invno,sum(purchase.gross), temp.ddouble,taxper"

                End If
            End If


            ' dt1 is filled only for PMS or JMS. For any other project name it stays empty and the
            ' method leaves at the row-count check below.
            dt1 = pmsFillTable(SSQL3, asCon)

        End If
        Dim ColumnName As String = ""
        Dim newColName As String = ""
        Dim pur_total_gross_disc_detail_qty1 As String = ""
        Dim pur_total_gross_disc_detail_qty2 As String = ""
        Dim pur_doctype As String = ""
        Dim pur_doctype1 As String = ""
        Dim ARRpurpartyname As String = ""
        Dim ARRprvpurpartyname As String = ""
        Dim itcCount As Integer = 0
        Dim itcCount2 As Integer = 0
        Dim newtodka As Integer = 0
        Dim invTaxable As Double = 0
        Dim invTax4 As Double = 0
        Dim intOldRow As Integer = 0
        Dim itc_generate As Integer = 0
        intI = 0
        ' Per holds an ITC label string in the second pass and the split "row,label" array in the
        ' final loop.
        Dim Per As Object = ""
        Dim oldinvnoittc As Integer = 0
        Dim oldRCM As Integer = 0

        ' itc_per collects "rowIndex,label" strings; strTax holds the fields of the tax segment
        ' currently being read.
        Dim itc_per() As String
        Dim strTax() As String

        ' With no source lines, no rows are added, row 1 totals are left untouched and dtmain2 is
        ' not refreshed.
        If dt1.Rows.Count = 0 Then
            Exit Sub
        End If

        ' The first pass only creates output rows. A row is appended each time the grouping key
        ' changes, so the number of added rows equals the number of key changes the second pass
        ' will meet.
        For newtodka = 0 To dt1.Rows.Count - 1

            If ssno1 = 1 Or ssno3 = 1 Then

                ' The key is party name, invoice number, gross and tax percent (ddouble), compared
                ' case-insensitively. sno is included only in modes where invno is not already the
                ' sno. Consecutive lines of one invoice at 9 and at 6 percent therefore become two
                ' output rows.
                ARRpurpartyname = dt1.Rows(newtodka)("PartyName").ToString & " " & IIf(IsDBNull(dt1.Rows(newtodka)("InvNo").ToString) Or dt1.Rows(newtodka)("InvNo").ToString = "", "", dt1.Rows(newtodka)("InvNo").ToString) & " " & dt1.Rows(newtodka)("gross").ToString & " " & dt1.Rows(newtodka)("ddouble").ToString
            Else
                ARRpurpartyname = dt1.Rows(newtodka)("PartyName").ToString & " " & dt1.Rows(newtodka)("sno").ToString & " " & IIf(IsDBNull(dt1.Rows(newtodka)("InvNo").ToString) Or dt1.Rows(newtodka)("InvNo").ToString = "", "", dt1.Rows(newtodka)("InvNo").ToString) & " " & dt1.Rows(newtodka)("gross").ToString & " " & dt1.Rows(newtodka)("ddouble").ToString
            End If

            If UCase(ARRpurpartyname) <> UCase(ARRprvpurpartyname) Then
                DR = dtMain.NewRow()
                dtMain.Rows.Add(DR)
            End If

            If ssno1 = 1 Or ssno3 = 1 Then
                ARRprvpurpartyname = dt1.Rows(newtodka)("PartyName").ToString & " " & IIf(IsDBNull(dt1.Rows(newtodka)("InvNo").ToString) Or dt1.Rows(newtodka)("InvNo").ToString = "", "", dt1.Rows(newtodka)("InvNo").ToString) & " " & dt1.Rows(newtodka)("gross").ToString & " " & dt1.Rows(newtodka)("ddouble").ToString
            Else
                ARRprvpurpartyname = dt1.Rows(newtodka)("PartyName").ToString & " " & dt1.Rows(newtodka)("sno").ToString & " " & IIf(IsDBNull(dt1.Rows(newtodka)("InvNo").ToString) Or dt1.Rows(newtodka)("InvNo").ToString = "", "", dt1.Rows(newtodka)("InvNo").ToString) & " " & dt1.Rows(newtodka)("gross").ToString & " " & dt1.Rows(newtodka)("ddouble").ToString
            End If
        Next

        ARRpurpartyname = ""
        ARRprvpurpartyname = ""
        ' OldRow starts at 2 and is incremented before the first write, so the first data row is
        ' index 3, which lines up with the rows appended after the three leading rows.
        Dim OldRow As Integer = 2
        Dim NextRow As Integer = 3
        newtodka = 0
        Dim i As Integer = 0
        Dim totalT4 As Double = 0
        Dim totalT6 As Double = 0
        Dim dblTotalTax0 As Double = 0
        Dim dblTotalTax2 As Double = 0
        Dim dblTotalTax1 As Double = 0
        Dim totaltx7 As Double = 0
        Dim totaltx5 As Double = 0

        Dim invTax0 As Double = 0
        Dim invTax2 As Double = 0
        Dim invTax1 As Double = 0
        Dim invItc4 As Double = 0
        Dim invItc0 As Double = 0
        Dim invItc2 As Double = 0
        Dim invItc1 As Double = 0
        Dim invItc4Sum As Double = 0
        Dim dblTotalItc0 As Double = 0
        Dim dblTotalItc2 As Double = 0
        Dim dblTotalItc1 As Double = 0
        Dim dblTotalItc4 As Double = 0

        Dim rowRate As Double

        ' The second pass applies the same key logic, moving to the next output row on each change
        ' and accumulating that row's amounts across all its lines.
        For newtodka = 0 To dt1.Rows.Count - 1

            If ssno1 = 1 Or ssno3 = 1 Then
                ARRpurpartyname = dt1.Rows(newtodka)("PartyName").ToString & " " & IIf(IsDBNull(dt1.Rows(newtodka)("InvNo").ToString) Or dt1.Rows(newtodka)("InvNo").ToString = "", "", dt1.Rows(newtodka)("InvNo").ToString) & " " & dt1.Rows(newtodka)("gross").ToString & " " & dt1.Rows(newtodka)("ddouble").ToString
            Else
                ARRpurpartyname = dt1.Rows(newtodka)("PartyName").ToString & " " & dt1.Rows(newtodka)("sno").ToString & " " & IIf(IsDBNull(dt1.Rows(newtodka)("InvNo").ToString) Or dt1.Rows(newtodka)("InvNo").ToString = "", "", dt1.Rows(newtodka)("InvNo").ToString) & " " & dt1.Rows(newtodka)("gross").ToString & " " & dt1.Rows(newtodka)("ddouble").ToString
            End If

            ' On a key change, the previous row's accumulators are folded into the report totals
            ' and then reset. On the very first line they are still zero, so the fold adds
            ' nothing.
            If UCase(ARRpurpartyname) <> UCase(ARRprvpurpartyname) Then

                OldRow += 1      'COLUMN INDEXING
                dblTotalTax0 += invTax0
                dblTotalTax2 += invTax2
                dblTotalTax1 += invTax1
                dblTotalItc0 += invItc0
                dblTotalItc2 += invItc2
                dblTotalItc1 += invItc1
                dblTotalItc4 += invItc4Sum

                invTax4 = 0
                invTaxable = 0
                invTax0 = 0
                invTax2 = 0
                invTax1 = 0
                invItc4 = 0
                invItc0 = 0
                invItc2 = 0
                invItc1 = 0
                invItc4Sum = 0
            End If


            If ssno1 = 1 Or ssno3 = 1 Then
                ARRprvpurpartyname = dt1.Rows(newtodka)("PartyName").ToString & " " & IIf(IsDBNull(dt1.Rows(newtodka)("InvNo").ToString) Or dt1.Rows(newtodka)("InvNo").ToString = "", "", dt1.Rows(newtodka)("InvNo").ToString) & " " & dt1.Rows(newtodka)("gross").ToString & " " & dt1.Rows(newtodka)("ddouble").ToString
            Else
                ARRprvpurpartyname = dt1.Rows(newtodka)("PartyName").ToString & " " & dt1.Rows(newtodka)("sno").ToString & " " & IIf(IsDBNull(dt1.Rows(newtodka)("InvNo").ToString) Or dt1.Rows(newtodka)("InvNo").ToString = "", "", dt1.Rows(newtodka)("InvNo").ToString) & " " & dt1.Rows(newtodka)("gross").ToString & " " & dt1.Rows(newtodka)("ddouble").ToString
            End If

            ' rowRate is reset for every source line. The rate column therefore shows only the
            ' last line written to the row, while the taxable and tax columns accumulate over all
            ' of the row's lines.
            rowRate = 0

            '******************************** PARTY NAME PMS ********************************
            dtMain.Rows(OldRow)(0) = dt1.Rows(newtodka).Item("PartyName")
            ' Every line mapped to a row rewrites these fields; since those lines share the key
            ' values, the result does not change. The invoice number goes into column 1 only for
            ' PMS/JMS.
            If UCase(prjname) = "PMS" Or UCase(prjname) = "JMS" Then
                dtMain.Rows(OldRow)(1) = dt1.Rows(newtodka).Item("InvNo")
            End If
            ' Without flag the date uses an abbreviated month name (dd-MMM-yyyy). With flag, which
            ' produces the dtmain2 copy, it uses a two-digit month (dd-MM-yyyy).
            dtMain.Rows(OldRow)(2) = IIf(Not flag, Format(dt1.Rows(newtodka).Item("InvDate"), "dd-MMM-yyyy"), Format(dt1.Rows(newtodka).Item("InvDate"), "dd-MM-yyyy"))
            ' For example, a gross of 1234.5 is written as 1234.50.
            dtMain.Rows(OldRow)(3) = Format(dt1.Rows(newtodka).Item("Gross"), "########0.00")

            ' Invoice value is counted once per invoice. Gross is added only when the combined
            ' invno, party and gross, or the doctype, differ from the previous line, so a purchase
            ' and a transfer-in with the same number and gross are both counted.
            pur_total_gross_disc_detail_qty1 = dt1.Rows(newtodka).Item("InvNo") & " " & dt1.Rows(newtodka).Item("PartyName") & " " & dt1.Rows(newtodka).Item("Gross")
            pur_doctype = dt1.Rows(newtodka).Item("doctype")

            If pur_total_gross_disc_detail_qty1 <> pur_total_gross_disc_detail_qty2 Or pur_doctype <> pur_doctype1 Then
                dbltotalvalue = dbltotalvalue + dt1.Rows(newtodka).Item("Gross")
            End If

            pur_doctype1 = dt1.Rows(newtodka).Item("doctype")


            pur_total_gross_disc_detail_qty2 = dt1.Rows(newtodka).Item("InvNo") & " " & dt1.Rows(newtodka).Item("PartyName") & " " & dt1.Rows(newtodka).Item("Gross")

            '******************************** PARTY CODE PMS ********************************
            If (Not IsDBNull(dt1.Rows(newtodka).Item("StateCode")) And Not IsDBNull(dt1.Rows(newtodka).Item("StateName"))) Then
                ' The state text is written as "code-name" only when both parts are present;
                ' otherwise column 4 keeps whatever it held.
                dtMain.Rows(OldRow)(4) = dt1.Rows(newtodka).Item("StateCode") & "-" & dt1.Rows(newtodka).Item("StateName")
            End If

            ' The supply is Intra State when the party's trimmed state code equals the company's,
            ' and Inter State otherwise, including when the party has no state code.
            If LTrim(RTrim(dt1.Rows(newtodka).Item("StateCode").ToString)) = LTrim(RTrim(dtCompany.Rows(0).Item("STATECODE").ToString)) Then
                dtMain.Rows(OldRow)(5) = "Intra State"
            Else
                dtMain.Rows(OldRow)(5) = "Inter State"
            End If

            ' Eligibility label: itc 0 gives Ineligible. itc 1 gives Input services for
            ' producttype S and Inputs otherwise. Any other itc value also gives Inputs. Rows
            ' recorded in itc_per are overwritten at the end.
            If dt1.Rows(newtodka)("itc") = 0 Then
                dtMain.Rows(OldRow)(13) = "Ineligible"
            ElseIf dt1.Rows(newtodka)("itc") = 1 Then
                If UCase(LTrim(RTrim(dt1.Rows(newtodka)("producttype")))) = "G" Then
                    dtMain.Rows(OldRow)(13) = "Inputs"
                ElseIf UCase(LTrim(RTrim(dt1.Rows(newtodka)("producttype")))) = "S" Then
                    dtMain.Rows(OldRow)(13) = "Input services"
                Else
                    dtMain.Rows(OldRow)(13) = "Inputs"
                End If
            Else
                dtMain.Rows(OldRow)(13) = "Inputs"
            End If

            Dim itc_val As String = ""
            Dim rchargeval As String = ""
            Dim dblCalDiscount As Double = 0
            ' Both discount fields come from the query as constant 0, so the amount discount
            ' passed on is 0 and only discountper affects the calculation.
            dblCalDiscount = dt1.Rows(newtodka)("discountrs") + dt1.Rows(newtodka)("DisForNet")

            ' pmsCalTaxAmt receives the line's tax name, quantities, rates and discount plus the
            ' preloaded tax tables. The code below expects itc_val afterwards to hold
            ' "|PMS|"-separated segments, each a ";"-separated list whose fields 0, 1, 2, 3 and 5
            ' are read.
            Dim CalDisc As Double = pmsCalTaxAmt(asCon, dt1.Rows(newtodka)("taxper"), dt1.Rows(newtodka)("quantity"), dt1.Rows(newtodka)("rate"), dt1.Rows(newtodka)("mrp"), dt1.Rows(newtodka)("freequantity"), dt1.Rows(newtodka)("discountper"), 0, 0, 0, dblCalDiscount, itc_val, dtTaxPlan, dtTaxStr, "PMS", 0, Nothing)
            Dim Diff1_itcSTR As Double = 0
            Dim GST_rateNONITC As Double = 0
            rowRate = 0

            ' ITC amounts are filled only for lines whose itc is 1. They come from the same
            ' segments as the tax columns but go to columns 14–17 instead of 8–11.
            If Val(dt1.Rows(newtodka)("itc")) = 1 Then

                If dt1.Rows(newtodka)("itc") = 1 Then
                    If UCase(LTrim(RTrim(dt1.Rows(newtodka)("producttype")))) = "G" Then
                        Per = "Inputs"
                    ElseIf UCase(LTrim(RTrim(dt1.Rows(newtodka)("producttype")))) = "S" Then
                        Per = "Input services"
                    Else
                        Per = "Inputs"
                    End If
                End If

                ' itc_per records "row,label" once per output row, the first time an itc 1 line
                ' lands on it. oldRCM holds the last recorded row and starts at 0, below any data
                ' row. The array grows by one element with each ReDim Preserve.
                oldinvnoittc = OldRow
                If oldinvnoittc <> oldRCM Then
                    ReDim Preserve itc_per(itc_generate)
                    itc_per(itc_generate) = OldRow & "," & Per
                    itc_generate = itc_generate + 1
                End If
                oldRCM = OldRow
                rchargeval = itc_val

                rchargeval = rchargeval & "|PMS|" & dt1.Rows(newtodka)("itc")

                If itc_val <> "" Then
                    ' Field 5 picks the bucket: 0 to column 16, 1 to 14, 2 to 15 and 4 to 17. The
                    ' 0 bucket also requires a non-empty field, since Val("") is 0. Field 2 is the
                    ' amount summed into that bucket for the current output row.
                    Dim strarrITC() As String = Split(itc_val, "|PMS|")
                    For newchk As Integer = 0 To strarrITC.Length - 1

                        strTax = Split(strarrITC(newchk), ";")

                        Dim partyname_search As String = ""

                        ' Field 3 of each segment is passed to asFilterParty together with the
                        ' party table.
                        partyname_search = asFilterParty(dtParty, Val(strTax(3)))

                        Diff1_itcSTR += Val(strTax(1))
                        ' Only the first non-zero field 0 seen for the line is kept; it later
                        ' becomes the line's contribution to the taxable value.
                        If GST_rateNONITC = 0 Then
                            GST_rateNONITC = Val(strTax(0))
                        End If


                        If Val(strTax(5)) = 0 And strTax(5) <> "" Then  ' if product wise value  then 
                            invItc0 += Val(strTax(2))
                            dtMain.Rows(OldRow)(16) = Format(invItc0, "#######0.00")
                        ElseIf Val(strTax(5)) = 1 Then
                            invItc1 += Val(strTax(2))
                            dtMain.Rows(OldRow)(14) = Format(invItc1, "#######0.00")
                        ElseIf Val(strTax(5)) = 2 Then
                            invItc2 += Val(strTax(2))
                            dtMain.Rows(OldRow)(15) = Format(invItc2, "#######0.00")
                        End If

                        If strTax(5) <> "" Then
                            If Val(strTax(5)) = 4 Then
                                invItc4 += Val(strTax(2))
                                dtMain.Rows(OldRow)(17) = Format(invItc4, "#######0.00")
                                invItc4Sum += Val(strTax(2))
                            End If
                        End If

                    Next
                End If
            End If

            ' Tax columns are filled for every line, eligible or not, from the same segments.
            If itc_val <> "" Then
                Dim strarrITCFinal() As String = Split(itc_val, "|PMS|")
                For newchk As Integer = 0 To strarrITCFinal.Length - 1

                    strTax = Split(strarrITCFinal(newchk), ";")

                    Dim partyname_search As String = ""

                    partyname_search = asFilterParty(dtParty, Val(strTax(3)))

                    Diff1_itcSTR += Val(strTax(1))
                    If GST_rateNONITC = 0 Then
                        GST_rateNONITC = Val(strTax(0))
                    End If

                    ' For the rate column, types 0 and 2 add their field 1 together while type 1
                    ' is written directly. Segments of type 0 at 9 and type 2 at 9 show 18, and a
                    ' single type 1 segment at 18 also shows 18. Amounts go to columns 10, 8 and 9
                    ' respectively.
                    If Val(strTax(5)) = 0 And strTax(5) <> "" Then  ' if product wise value  then 
                        rowRate += Val(strTax(1))
                        dtMain.Rows(OldRow)(6) = Format(rowRate, "#######0.00")
                        invTax0 += Val(strTax(2))
                        dtMain.Rows(OldRow)(10) = Format(invTax0, "#######0.00")
                    ElseIf Val(strTax(5)) = 1 Then
                        dtMain.Rows(OldRow)(6) = Format(Val(strTax(1)), "#######0.00")
                        invTax1 += Val(strTax(2))
                        dtMain.Rows(OldRow)(8) = Format(invTax1, "#######0.00")
                    ElseIf Val(strTax(5)) = 2 Then
                        rowRate += Val(strTax(1))
                        dtMain.Rows(OldRow)(6) = Format(rowRate, "#######0.00")
                        invTax2 += Val(strTax(2))
                        dtMain.Rows(OldRow)(9) = Format(invTax2, "#######0.00")
                    End If

                    ' Type 4 amounts go to column 11 and straight into the grand total
                    ' dblTotalTax4 as they are read, so invTax4 is not folded in at key changes.
                    If strTax(5) <> "" Then
                        If Val(strTax(5)) = 4 Then
                            invTax4 += Val(strTax(2))
                            dtMain.Rows(OldRow)(11) = Format(invTax4, "#######0.00")
                            dblTotalTax4 += Val(strTax(2))
                        End If
                    End If

                Next
            End If


            ' The line's field 0 value is summed per output row into column 7 and into the
            ' report's taxable total. A line whose segments all carry a zero field 0 adds nothing.
            invTaxable += Val(GST_rateNONITC)
            dtMain.Rows(OldRow)(7) = Format(invTaxable, "#######0.00")

            dblToTaxableValue += Val(GST_rateNONITC)

            ' Every data row is marked Add in column 12.
            dtMain.Rows(OldRow)(12) = "Add"
        Next

        itcCount = 0
        itcCount2 = 0

        ' Folds in the last output row's accumulators, because inside the loop they are folded
        ' only when the key changes.
        dblTotalTax0 += invTax0
        dblTotalTax2 += invTax2
        dblTotalTax1 += invTax1
        dblTotalItc0 += invItc0
        dblTotalItc2 += invItc2
        dblTotalItc1 += invItc1
        dblTotalItc4 += invItc4Sum

        Dim datccount As DataTable
        Dim datccount2 As DataTable

        ' Counts distinct values in the named column and in A1 over all rows, then subtracts 3 for
        ' the three leading rows. For example, three leading rows plus data rows for 5 distinct
        ' values give 8 - 3 = 5, provided the leading rows hold three values that do not recur.
        datccount = dtMain.DefaultView.ToTable(True, "Summary Of Supplies From Unregistered Suppliers B2BUR(4B)")
        itcCount = datccount.Rows.Count
        datccount2 = dtMain.DefaultView.ToTable(True, "A1")
        itcCount2 = datccount2.Rows.Count

        dtMain.Rows(1)(0) = itcCount - 3
        dtMain.Rows(1)(1) = itcCount2 - 3

        ' Row 1 receives the report totals in the same columns that the data rows use for their
        ' per-row values.
        dtMain.Rows(1)(3) = Format(dbltotalvalue, "#######0.00")    'invoice value
        dtMain.Rows(1)(7) = Format(dblToTaxableValue, "#######0.00")
        dtMain.Rows(1)(8) = Format(dblTotalTax1, "#######0.00")
        dtMain.Rows(1)(9) = Format(dblTotalTax2, "#######0.00")
        dtMain.Rows(1)(10) = Format(dblTotalTax0, "#######0.00")
        dtMain.Rows(1)(11) = Format(dblTotalTax4, "#######0.00")
        dtMain.Rows(1)(14) = Format(dblTotalItc1, "#######0.00")
        dtMain.Rows(1)(15) = Format(dblTotalItc2, "#######0.00")
        dtMain.Rows(1)(16) = Format(dblTotalItc0, "#######0.00")
        dtMain.Rows(1)(17) = Format(dblTotalItc4, "#######0.00")

        Dim ITC_Rows As Integer
        intI = 0
        ITC_Rows = 0
        ' Reapplies the recorded labels to column 13. Each recorded row then shows the label of
        ' its first itc 1 line, even if a later line on that row wrote Ineligible. itc_per is
        ' dimensioned only when some line had itc 1.
        Do Until intI > UBound(itc_per)

            Per = Split(itc_per(intI), ",")
            ITC_Rows = Per(0)

            dtMain.Rows(ITC_Rows)(13) = Per(1)

            intI = intI + 1
        Loop

        ' dtmain2 receives a copy of the finished dtMain's structure and rows. Being ByRef, the
        ' caller's variable now refers to this new table rather than the one cleared at the start.
        If flag Then
            dtmain2 = dtMain.Copy
        End If

    End Sub

End Module
